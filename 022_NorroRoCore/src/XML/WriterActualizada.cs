/*
 * Writes insurance policy data to XML as flat records: general policy data (TB_DatosGenerales),
 * layers (TB_Capas) and insured locations (TB_Incisos), all through one shared WriterXML instance.
 * Each write method opens a record with WriteItem, adds elements in a fixed order and closes it
 * with CloseItem, so calls on the shared writer must not interleave. Which elements appear depends
 * on the policy's TIPO_POLIZA and on the RAMO of the policy or location. A policy whose Ramo is
 * AMBOS is split into two records whose policy numbers end in "_S" and "_H". The members that take
 * a DbConnection or a spreadsheet document, ConfiguraDataBase and Close all throw
 * NotSupportedException, and ConfigureAdditionalFields does nothing.
 */
using NorroRo.Common;
using NorroRo.Core.CoreCommon;
using NorroRo.Database.Models.Entity;

using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;

namespace NorroRo.Core.XML
{
    /// <summary>
    /// Actualización de la Clase WriterXML - Insp_Ruptura_XML pero para el caso de escritura a archivo xml
    /// </summary>
    public class WriterActualizada : IWriterData
    {
        private readonly Microsoft.Extensions.Logging.ILogger logger;
        /// <summary>
        /// Shared writer that receives every record produced here; Close on this class throws, so
        /// finishing the XML output is not done through this class.
        /// </summary>
        private readonly WriterXML writerXML;

        /// <summary>
        /// Both dependencies are stored without null checks, so a null writerXML only shows up as a
        /// NullReferenceException on the first write call.
        /// </summary>
        public WriterActualizada(WriterXML writerXML, Microsoft.Extensions.Logging.ILogger _logger)
        {
            logger = _logger;
            this.writerXML = writerXML;
        }

        #region Métodos
        /// <summary>
        /// Writes one TB_Incisos record for a single location. numPoliza is written as given
        /// instead of poliza.NumPoliza, so the caller decides which policy number the location is
        /// linked to. Required nullable fields are read with .Value, which throws
        /// InvalidOperationException when they are null, while optional ones are skipped entirely
        /// when null. For example, a SEMIAGRUPADA HIDRO location gets no dates or limits, does get
        /// deductibles and coinsurance, gets the hydro fields and skips the SISMO block.
        /// </summary>
        public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza)
        {
            writerXML.WriteItem("TB_Incisos");
            writerXML.WriteElement("NUM_REGISTRO", numReg);
            writerXML.WriteElement("NUM_POLIZA", numPoliza);
            writerXML.WriteElement("RAMO", inciso.RAMO);

            // Dates appear on the location record only for INDEPENDIENTE. Other types carry them
            // only in TB_DatosGenerales.
            if (poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                // The format has no time zone or fractional seconds; it is the same pattern used
                // in both WriteTB_DatosGenerales overloads, so the dates in the two record types
                // stay consistent.
                writerXML.WriteElement("FECHA_INICIO", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
                writerXML.WriteElement("FECHA_FIN", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
            }
            writerXML.WriteElement("INM_VALOR_ASEGURABLE", inciso.INM_VALOR_ASEGURABLE);
            writerXML.WriteElement("CONT_VALOR_ASEGURABLE", inciso.CONT_VALOR_ASEGURABLE);
            writerXML.WriteElement("CONSEC_VALOR_ASEGURABLE", inciso.CONSEC_VALOR_ASEGURABLE);
            writerXML.WriteElement("CONVENIO_VALOR_ASEGURABLE", inciso.CONVENIO_VALOR_ASEGURABLE);

            if (poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                // Retention, first-risk type and per-coverage maximum limits exist only for
                // INDEPENDIENTE. Among these, only the combined limit may be missing.
                writerXML.WriteElement("PORCENTAJE_RETENCION", inciso.PORCENTAJE_RETENCION.Value);
                writerXML.WriteElement("TIPO_PRIMER_RIESGO", inciso.TIPO_PRIMER_RIESGO);
                if(inciso.COMB_LIMITE_MAXIMO.HasValue) writerXML.WriteElement("COMB_LIMITE_MAXIMO", inciso.COMB_LIMITE_MAXIMO.Value);
                writerXML.WriteElement("INM_LIMITE_MAXIMO", inciso.INM_LIMITE_MAXIMO.Value);
                writerXML.WriteElement("CONT_LIMITE_MAXIMO", inciso.CONT_LIMITE_MAXIMO.Value);
                writerXML.WriteElement("CONSEC_LIMITE_MAXIMO", inciso.CONSEC_LIMITE_MAXIMO.Value);
                writerXML.WriteElement("CONVENIO_LIMITE_MAXIMO", inciso.CONVENIO_LIMITE_MAXIMO.Value);
            }

            // Deductibles and coinsurance are written for INDEPENDIENTE and SEMIAGRUPADA but not for
            // AGRUPADA, whose retention and coinsurance live in TB_Capas. The combined values are
            // optional, the per-coverage ones are required.
            if (poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE
                || poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA)
            {
                if (inciso.COMB_DEDUCIBLE.HasValue) writerXML.WriteElement("COMB_DEDUCIBLE", inciso.COMB_DEDUCIBLE.Value);
                // For INDEPENDIENTE and SEMIAGRUPADA every per-coverage deductible and coinsurance
                // must be present. A null one throws InvalidOperationException partway through the
                // open record.
                writerXML.WriteElement("INM_DEDUCIBLE", inciso.INM_DEDUCIBLE.Value);
                writerXML.WriteElement("CONT_DEDUCIBLE", inciso.CONT_DEDUCIBLE.Value);
                writerXML.WriteElement("CONSEC_DEDUCIBLE", inciso.CONSEC_DEDUCIBLE.Value);
                writerXML.WriteElement("CONVENIO_DEDUCIBLE", inciso.CONVENIO_DEDUCIBLE.Value);
                if (inciso.COMB_COASEGURO.HasValue) writerXML.WriteElement("COMB_COASEGURO", inciso.COMB_COASEGURO.Value);
                writerXML.WriteElement("INM_COASEGURO", inciso.INM_COASEGURO.Value);
                writerXML.WriteElement("CONT_COASEGURO", inciso.CONT_COASEGURO.Value);
                writerXML.WriteElement("CONSEC_COASEGURO", inciso.CONSEC_COASEGURO.Value);
                writerXML.WriteElement("CONVENIO_COASEGURO", inciso.CONVENIO_COASEGURO.Value);
            }

            // CLAVE_PAIS and TIPO_CONSTRUCCION are written for every policy type and ramo without
            // a null check.
            writerXML.WriteElement("CLAVE_PAIS", inciso.CLAVE_PAIS);

            // Location code and coordinates are optional for every ramo. When one is null its
            // element is omitted, not written empty.
            if (inciso.CODIGO_LOCALIZACION.HasValue) writerXML.WriteElement("CODIGO_LOCALIZACION", inciso.CODIGO_LOCALIZACION.Value);
            if (inciso.LONGITUD.HasValue) writerXML.WriteElement("LONGITUD", inciso.LONGITUD.Value);
            if (inciso.LATITUD.HasValue) writerXML.WriteElement("LATITUD", inciso.LATITUD.Value);

            //* RAMO HIDRO

            if (inciso.RAMO == RAMO.HIDRO)
            {
                // These hydro flags are written only when the location's RAMO is HIDRO. For any
                // other RAMO they are dropped even if the entity holds values.
                if (inciso.PRIMERA_LINEA_MAR.HasValue) writerXML.WriteElement("PRIMERA_LINEA_MAR", inciso.PRIMERA_LINEA_MAR.Value);
                if (inciso.PRIMERA_LINEA_LAGO.HasValue) writerXML.WriteElement("PRIMERA_LINEA_LAGO", inciso.PRIMERA_LINEA_LAGO.Value);
                if (inciso.SOBREELEVACION_DESPLANTE.HasValue) writerXML.WriteElement("SOBREELEVACION_DESPLANTE", inciso.SOBREELEVACION_DESPLANTE.Value);
            }

            // Floor count and building use are optional and are not tied to a ramo.
            if (inciso.NUM_PISOS.HasValue) writerXML.WriteElement("NUM_PISOS", inciso.NUM_PISOS.Value);
            writerXML.WriteElement("TIPO_CONSTRUCCION", inciso.TIPO_CONSTRUCCION);

            if (inciso.USO_INMUEBLE.HasValue) writerXML.WriteElement("USO_INMUEBLE", inciso.USO_INMUEBLE.Value);

            //* RAMO HIDRO
            if (inciso.RAMO == RAMO.HIDRO)
            {
                // IRRE_PLANTA appears in both the HIDRO block and the SISMO block. A location has
                // one RAMO, so it is written at most once, but its position in the record depends
                // on the ramo.
                if (inciso.IRRE_PLANTA.HasValue) writerXML.WriteElement("IRRE_PLANTA", inciso.IRRE_PLANTA.Value);
                if (inciso.PISO.HasValue) writerXML.WriteElement("PISO", inciso.PISO.Value);
                if (inciso.TIPO_CUBIERTA.HasValue) writerXML.WriteElement("TIPO_CUBIERTA", inciso.TIPO_CUBIERTA.Value);
                if (inciso.FORMA_CUBIERTA.HasValue) writerXML.WriteElement("FORMA_CUBIERTA", inciso.FORMA_CUBIERTA.Value);
                if (inciso.OBJETOS_CERCA.HasValue) writerXML.WriteElement("OBJETOS_CERCA", inciso.OBJETOS_CERCA.Value);
                if (inciso.AZOTEA.HasValue) writerXML.WriteElement("AZOTEA", inciso.AZOTEA.Value);
                if (inciso.TAMANIO_CRISTAL.HasValue) writerXML.WriteElement("TAMANIO_CRISTAL", inciso.TAMANIO_CRISTAL.Value);
                if (inciso.TIPO_VENTANAS.HasValue) writerXML.WriteElement("TIPO_VENTANAS", inciso.TIPO_VENTANAS.Value);
                if (inciso.TIPO_DOMOS.HasValue) writerXML.WriteElement("TIPO_DOMOS", inciso.TIPO_DOMOS.Value);
                if (inciso.SOPORTE_VENTANA.HasValue) writerXML.WriteElement("SOPORTE_VENTANA", inciso.SOPORTE_VENTANA.Value);
                if (inciso.PORCENTAJE_CRISTAL_FACHADAS.HasValue) writerXML.WriteElement("PORCENTAJE_CRISTAL_FACHADAS", inciso.PORCENTAJE_CRISTAL_FACHADAS.Value);
                if (inciso.PORCENTAJE_DOMOS.HasValue) writerXML.WriteElement("PORCENTAJE_DOMOS", inciso.PORCENTAJE_DOMOS.Value);
                if (inciso.FACHADA.HasValue) writerXML.WriteElement("FACHADA", inciso.FACHADA.Value);
                if (inciso.MUROS_CONTENCION.HasValue) writerXML.WriteElement("MUROS_CONTENCION", inciso.MUROS_CONTENCION.Value);
            }


            //* RAMO SISMO
            if (inciso.RAMO == RAMO.SISMO)
            {
                // These SISMO-only fields are all optional. Each is written only when it has a
                // value.
                if (inciso.ANIO_CONSTRUCCION.HasValue) writerXML.WriteElement("ANIO_CONSTRUCCION", inciso.ANIO_CONSTRUCCION.Value);
                if (inciso.COLUMNAS_CORTAS.HasValue) writerXML.WriteElement("COLUMNAS_CORTAS", inciso.COLUMNAS_CORTAS.Value);
                if (inciso.SOBREPESO.HasValue) writerXML.WriteElement("SOBREPESO", inciso.SOBREPESO.Value);
                if (inciso.GOLPETEO.HasValue) writerXML.WriteElement("GOLPETEO", inciso.GOLPETEO.Value);
                if (inciso.ESQUINA.HasValue) writerXML.WriteElement("ESQUINA", inciso.ESQUINA.Value);
                if (inciso.IRRE_ELEVACION.HasValue) writerXML.WriteElement("IRRE_ELEVACION", inciso.IRRE_ELEVACION.Value);
                if (inciso.IRRE_PLANTA.HasValue) writerXML.WriteElement("IRRE_PLANTA", inciso.IRRE_PLANTA.Value);
                if (inciso.HUNDIMIENTOS.HasValue) writerXML.WriteElement("HUNDIMIENTOS", inciso.HUNDIMIENTOS.Value);
                if (inciso.DANIOS_PREVIOS.HasValue) writerXML.WriteElement("DANIOS_PREVIOS", inciso.DANIOS_PREVIOS.Value);
                if (inciso.FUE_REPARADO.HasValue) writerXML.WriteElement("FUE_REPARADO", inciso.FUE_REPARADO.Value);
                if (inciso.FUE_REFORZADO.HasValue) writerXML.WriteElement("FUE_REFORZADO", inciso.FUE_REFORZADO.Value);
                if (inciso.ANIO_REFUERZO.HasValue) writerXML.WriteElement("ANIO_REFUERZO", inciso.ANIO_REFUERZO.Value);
            }

            // Closes the TB_Incisos record opened at the start. The early .Value throws above
            // leave it open.
            writerXML.CloseItem();
        }

        /// <summary>
        /// Writes one TB_Capas record per layer, or two per layer for AMBOS, with layers taken in
        /// ascending LimiteMaximo order. For example, with limits 300, 100 and 200: AGRUPADA writes
        /// Capa 0 (limit 100 only), then Capa 1 and Capa 2, each with Retencion and Coaseguro.
        /// SEMIAGRUPADA writes Capa 1, 2 and 3 with Retencion and no Coaseguro. INDEPENDIENTE
        /// writes Capa 0, 1 and 2 with Retencion and no Coaseguro. An empty collection writes
        /// nothing.
        /// </summary>
        public void WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas)
        {
            // The sorted result is assigned only to the local parameter, so the caller's
            // collection keeps its order. OrderBy is stable, so layers with equal limits keep
            // their input order. A null LimiteMaximo sorts first and then throws at the .Value
            // read below.
            capas = capas.OrderBy(i => i.LimiteMaximo).ToList();
            // For AMBOS every layer is written twice, with identical content and only the policy
            // number suffix changed.
            if (poliza.Ramo == RAMO.AMBOS)
            {
                for (int i = 0; i < capas.Count; i++)
                {
                    // On an AGRUPADA policy the lowest layer (i == 0) is written as "Capa 0" with only
                    // its limit, no Retencion or Coaseguro.
                    if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && i == 0)
                    {
                        writerXML.WriteItem("TB_Capas");
                        // A combined AMBOS policy is split into two records that share the
                        // same layer data: "_S" for the earthquake side and "_H" for the hydro
                        // side. The suffixes must match the ones used in WriteTB_DatosGenerales.
                        writerXML.WriteElement("NumeroPoliza", $"{poliza.NumPoliza}_S");
                        // This first-layer record carries no Retencion or Coaseguro, so those may
                        // be null on the lowest AGRUPADA layer. LimiteMaximo must still have a
                        // value.
                        writerXML.WriteElement("NumeroCapa", "Capa " + i.ToString());
                        writerXML.WriteElement("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);
                        writerXML.CloseItem();

                        writerXML.WriteItem("TB_Capas");
                        writerXML.WriteElement("NumeroPoliza", $"{poliza.NumPoliza}_H");
                        writerXML.WriteElement("NumeroCapa", "Capa " + i.ToString());
                        writerXML.WriteElement("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);
                        writerXML.CloseItem();
                    }
                    else
                    {
                        writerXML.WriteItem("TB_Capas");
                        writerXML.WriteElement("NumeroPoliza", $"{poliza.NumPoliza}_S");
                        // SEMIAGRUPADA numbers its layers from "Capa 1", while AGRUPADA keeps the index
                        // because "Capa 0" is already taken by the first-layer record.
                        writerXML.WriteElement("NumeroCapa", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? i + 1 : i).ToString());
                        // These reads run for every layer except the lowest AGRUPADA one,
                        // including INDEPENDIENTE layers.
                        writerXML.WriteElement("Retencion", capas.ElementAt(i).Retencion.Value);
                        writerXML.WriteElement("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);
                        // Coaseguro is only emitted for AGRUPADA, so on SEMIAGRUPADA a null Coaseguro is
                        // tolerated but Retencion and LimiteMaximo must have values.
                        if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA) writerXML.WriteElement("Coaseguro", capas.ElementAt(i).Coaseguro.Value);
                        writerXML.CloseItem();

                        // The "_H" record repeats the "_S" record field for field. Any element
                        // added or changed in one must be mirrored in the other.
                        writerXML.WriteItem("TB_Capas");
                        writerXML.WriteElement("NumeroPoliza", $"{poliza.NumPoliza}_H");
                        writerXML.WriteElement("NumeroCapa", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? i + 1 : i).ToString());
                        writerXML.WriteElement("Retencion", capas.ElementAt(i).Retencion.Value);
                        writerXML.WriteElement("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);
                        if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA) writerXML.WriteElement("Coaseguro", capas.ElementAt(i).Coaseguro.Value);
                        writerXML.CloseItem();
                    }
                }
            }
            else
            {
                // Non-AMBOS policies follow the same numbering and field rules, but write a single
                // record per layer with the unsuffixed NumPoliza.
                for (int i = 0; i < capas.Count; i++)
                {
                    if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && i == 0)
                    {
                        writerXML.WriteItem("TB_Capas");
                        writerXML.WriteElement("NumeroPoliza", poliza.NumPoliza);
                        writerXML.WriteElement("NumeroCapa", "Capa " + i.ToString());
                        writerXML.WriteElement("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);
                        writerXML.CloseItem();
                    }
                    else
                    {
                        writerXML.WriteItem("TB_Capas");
                        writerXML.WriteElement("NumeroPoliza", poliza.NumPoliza);
                        writerXML.WriteElement("NumeroCapa", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? i + 1 : i).ToString());
                        writerXML.WriteElement("Retencion", capas.ElementAt(i).Retencion.Value);
                        writerXML.WriteElement("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);
                        if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA) writerXML.WriteElement("Coaseguro", capas.ElementAt(i).Coaseguro.Value);
                        writerXML.CloseItem();
                    }
                }
            }
        }

        /// <summary>
        /// Writes the general policy record. For AMBOS it writes two records, "_S" with Ramo SISMO
        /// and "_H" with Ramo HIDRO, matching the suffixes used by WriteTB_Capas. Otherwise it
        /// writes one record with the policy's own number and Ramo. TipoPoliza is cast to int while
        /// Ramo is passed as the enum value itself, so how each appears in the XML depends on the
        /// WriteElement overload that handles it.
        /// </summary>
        public void WriteTB_DatosGenerales(TB_Poliza poliza)
        {
            if(poliza.Ramo == RAMO.AMBOS)
            {
                writerXML.WriteItem("TB_DatosGenerales");
                writerXML.WriteElement("NumeroPoliza", poliza.NumPoliza + "_S");
                writerXML.WriteElement("TipoPoliza", (int)poliza.TipoPoliza);
                writerXML.WriteElement("FechaInicio", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
                writerXML.WriteElement("FechaFin", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
                writerXML.WriteElement("Ramo", RAMO.SISMO);
                writerXML.CloseItem();

                writerXML.WriteItem("TB_DatosGenerales");
                writerXML.WriteElement("NumeroPoliza", poliza.NumPoliza + "_H");
                writerXML.WriteElement("TipoPoliza", (int)poliza.TipoPoliza);
                writerXML.WriteElement("FechaInicio", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
                writerXML.WriteElement("FechaFin", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
                writerXML.WriteElement("Ramo", RAMO.HIDRO);
                writerXML.CloseItem();
            }
            else
            {
                writerXML.WriteItem("TB_DatosGenerales");
                writerXML.WriteElement("NumeroPoliza", poliza.NumPoliza);
                writerXML.WriteElement("TipoPoliza", (int)poliza.TipoPoliza);
                writerXML.WriteElement("FechaInicio", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
                writerXML.WriteElement("FechaFin", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
                writerXML.WriteElement("Ramo", poliza.Ramo);
                writerXML.CloseItem();
            }
        }

        /// <summary>
        /// Writes a single general record in which the given ramo replaces poliza.Ramo. Unlike the
        /// single-argument overload, it never splits AMBOS and never adds a suffix to NumPoliza.
        /// </summary>
        public void WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo)
        {
            writerXML.WriteItem("TB_DatosGenerales");
            writerXML.WriteElement("NumeroPoliza", poliza.NumPoliza);
            writerXML.WriteElement("TipoPoliza", (int)poliza.TipoPoliza);
            writerXML.WriteElement("FechaInicio", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
            writerXML.WriteElement("FechaFin", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
            writerXML.WriteElement("Ramo", ramo);
            writerXML.CloseItem();
        }


        /// <summary>
        /// The database-oriented members of IWriterData are not supported by this XML writer.
        /// Calling any of them throws immediately, and nothing is written.
        /// </summary>
        public void ConfiguraDataBase(bool colectiva)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Only the overload without a DbConnection writes locations.
        /// </summary>
        public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza, DbConnection dbConnection)
        {
            throw new NotSupportedException();
        }
        /// <summary>
        /// Only the overload without a DbConnection writes layers.
        /// </summary>
        public void WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas, DbConnection dbConnection)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Only the overloads without a DbConnection write general data.
        /// </summary>
        public void WriteTB_DatosGenerales(TB_Poliza poliza, DbConnection dbConnection)
        {
            throw new NotSupportedException();
        }

        public void WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo, DbConnection dbConnection)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Spreadsheet configuration is not supported here either and throws.
        /// </summary>
        public void ConfiguraDataBase(bool colectiva, DocumentFormat.OpenXml.Packaging.SpreadsheetDocument document)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Throws on every call, so code that works through IWriterData must not call Close on this
        /// implementation.
        /// </summary>
        public void Close()
        {
            throw new NotSupportedException();
        }
        #endregion

        /// <summary>
        /// Unlike the other members that take a DbConnection, this returns without throwing and
        /// ignores its argument, even when it is null.
        /// </summary>
        public void ConfigureAdditionalFields(DbConnection dbConnection)
        {
            // Nothing to do here, no additional fields for XML
        }
    }
}
