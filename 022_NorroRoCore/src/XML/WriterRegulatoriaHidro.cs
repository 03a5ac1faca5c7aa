/*
 * Writes policy data as XML records through a shared WriterXML: one TB_DatosGeneralesCartera item
 * per policy, one RRC1 item per inciso and TB_Capas items per layer. Each writing method opens an
 * item with WriteItem, adds elements, then calls CloseItem, so calls for different records must
 * not interleave. Which elements appear depends on the policy's TipoPoliza and Ramo and on the
 * inciso's RAMO. The database, spreadsheet and Close members of IWriterData throw
 * NotSupportedException, so only the overloads without a DbConnection produce output.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Core.CoreCommon;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;

namespace NorroRo.Core.XML
{
    /// <summary>
    /// Writer de Hidrología para Regulatorias
    /// </summary>
    public class WriterRegulatoriaHidro : IWriterData
    {
        private readonly ILogger logger;

        /// <summary>
        /// Every item and element goes through this one writer, so the order of calls on it is the
        /// order in the output.
        /// </summary>
        private readonly WriterXML writerXML;

        public WriterRegulatoriaHidro(WriterXML writerXML, ILogger _logger)
        {
            logger = _logger;
            this.writerXML = writerXML;
        }

        /// <summary>
        /// Writes one RRC1 item per inciso. numPoliza and numReg come from the caller rather than
        /// from poliza, so the caller controls the policy number and record number written on each
        /// record.
        /// </summary>
        public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza)
        {
            this.writerXML.WriteItem("RRC1");
            this.writerXML.WriteElement("NUM_POLIZA", numPoliza);
            this.writerXML.WriteElement("NUM_REGISTRO", numReg);

            // The start and end dates repeat inside the record only for INDEPENDIENTE. Other types
            // carry them only in TB_DatosGeneralesCartera.
            if (poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                // The custom format gives a literal "T" between date and time, with no fractional
                // seconds or offset. TB_DatosGeneralesCartera uses the same pattern.
                this.writerXML.WriteElement("FECHA_INICIO", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
                this.writerXML.WriteElement("FECHA_FIN", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
            }

            // The four insurable values are written for every policy type, with no HasValue test
            // in this method.
            this.writerXML.WriteElement("INM_VALOR_ASEGURABLE", inciso.INM_VALOR_ASEGURABLE);
            this.writerXML.WriteElement("CONT_VALOR_ASEGURABLE", inciso.CONT_VALOR_ASEGURABLE);
            this.writerXML.WriteElement("CONSEC_VALOR_ASEGURABLE", inciso.CONSEC_VALOR_ASEGURABLE);
            this.writerXML.WriteElement("CONVENIO_VALOR_ASEGURABLE", inciso.CONVENIO_VALOR_ASEGURABLE);

            if (poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                // PORCENTAJE_RETENCION is read without a null check, so every INDEPENDIENTE inciso must
                // have it set.
                this.writerXML.WriteElement("PORCENTAJE_RETENCION", inciso.PORCENTAJE_RETENCION.Value);
                this.writerXML.WriteElement("TIPO_PRIMER_RIESGO", inciso.TIPO_PRIMER_RIESGO);

                // A missing combined limit is written as "0" instead of being left out, so every
                // INDEPENDIENTE record always has MONTO_PRIMER_RIESGO.
                if (!inciso.COMB_LIMITE_MAXIMO.HasValue)
                    this.writerXML.WriteElement("MONTO_PRIMER_RIESGO", "0");
                else
                    this.writerXML.WriteElement("MONTO_PRIMER_RIESGO", inciso.COMB_LIMITE_MAXIMO.Value);

                // The next three limits follow the same rule as MONTO_PRIMER_RIESGO: a null
                // becomes "0", so the element is always present for INDEPENDIENTE.
                if (!inciso.CONSEC_LIMITE_MAXIMO.HasValue) this.writerXML.WriteElement("CONSEC_LIMITE_MAXIMO", "0");
                else this.writerXML.WriteElement("CONSEC_LIMITE_MAXIMO", inciso.CONSEC_LIMITE_MAXIMO.Value);

                // The element CONSEC_PERIODO_COBERTURA takes its value from INM_LIMITE_MAXIMO.
                if (!inciso.INM_LIMITE_MAXIMO.HasValue) writerXML.WriteElement("CONSEC_PERIODO_COBERTURA", "0");
                else writerXML.WriteElement("CONSEC_PERIODO_COBERTURA", inciso.INM_LIMITE_MAXIMO.Value);

                if (!inciso.CONVENIO_LIMITE_MAXIMO.HasValue)
                    this.writerXML.WriteElement("CONVENIO_LIMITE_MAXIMO", "0");
                else
                    this.writerXML.WriteElement("CONVENIO_LIMITE_MAXIMO", inciso.CONVENIO_LIMITE_MAXIMO.Value);
            }

            // Deductibles and coinsurance are read with .Value, so for INDEPENDIENTE and SEMIAGRUPADA all
            // eight must be non-null or the write throws. Other policy types leave these elements
            // out.
            if (poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE || poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA)
            {
                this.writerXML.WriteElement("INM_DEDUCIBLE", inciso.INM_DEDUCIBLE.Value);
                this.writerXML.WriteElement("CONT_DEDUCIBLE", inciso.CONT_DEDUCIBLE.Value);
                this.writerXML.WriteElement("CONSEC_DEDUCIBLE", inciso.CONSEC_DEDUCIBLE.Value);
                this.writerXML.WriteElement("CONVENIO_DEDUCIBLE", inciso.CONVENIO_DEDUCIBLE.Value);
                this.writerXML.WriteElement("INM_COASEGURO", inciso.INM_COASEGURO.Value);
                this.writerXML.WriteElement("CONT_COASEGURO", inciso.CONT_COASEGURO.Value);
                this.writerXML.WriteElement("CONSEC_COASEGURO", inciso.CONSEC_COASEGURO.Value);
                this.writerXML.WriteElement("CONVENIO_COASEGURO", inciso.CONVENIO_COASEGURO.Value);
            }

            // A CLAVE_PAIS of 0 writes no CLAVE_ESTADO element. The value is written under the
            // element name CLAVE_ESTADO.
            if (inciso.CLAVE_PAIS != 0) this.writerXML.WriteElement("CLAVE_ESTADO", inciso.CLAVE_PAIS);
            // These three location fields are left out only when null. A stored 0 is still
            // written.
            if (inciso.CODIGO_LOCALIZACION.HasValue) this.writerXML.WriteElement("CODIGO_POSTAL", inciso.CODIGO_LOCALIZACION.Value);
            if (inciso.LONGITUD.HasValue) this.writerXML.WriteElement("LONGITUD", inciso.LONGITUD.Value);
            if (inciso.LATITUD.HasValue) this.writerXML.WriteElement("LATITUD", inciso.LATITUD.Value);

            // This test uses the inciso's own RAMO, not poliza.Ramo, so the extra elements depend
            // on each inciso.
            if (inciso.RAMO == RAMO.HIDRO)
            {
                if (inciso.PRIMERA_LINEA_MAR.HasValue) this.writerXML.WriteElement("PRIMERA_LINEA_MAR", inciso.PRIMERA_LINEA_MAR.Value);
                if (inciso.PRIMERA_LINEA_LAGO.HasValue) this.writerXML.WriteElement("PRIMERA_LINEA_LAGO", inciso.PRIMERA_LINEA_LAGO.Value);
                if (inciso.SOBREELEVACION_DESPLANTE.HasValue) this.writerXML.WriteElement("SOBREELEVACION_DESPLANTE", inciso.SOBREELEVACION_DESPLANTE.Value);
                if (inciso.RUGOSIDAD.HasValue) this.writerXML.WriteElement("RUGOSIDAD", inciso.RUGOSIDAD.Value);
            }

            // NUM_PISOS and USO_INMUEBLE are written for every ramo whenever they have a value,
            // including 0.
            if (inciso.NUM_PISOS.HasValue) this.writerXML.WriteElement("NUM_PISOS", inciso.NUM_PISOS.Value);
            if (inciso.USO_INMUEBLE.HasValue) this.writerXML.WriteElement("USO_INMUEBLE", inciso.USO_INMUEBLE.Value);

            if (inciso.RAMO == RAMO.HIDRO)
            {
                // In this HIDRO block a value of 0 is treated the same as a missing one and no
                // element is written. The nullable fields above this block still write a 0 when
                // one is stored.
                if (inciso.PISO.HasValue && inciso.PISO.Value != 0) this.writerXML.WriteElement("PISO", inciso.PISO.Value);
                if (inciso.TIPO_CUBIERTA.HasValue && inciso.TIPO_CUBIERTA.Value != 0) this.writerXML.WriteElement("TIPO_CUBIERTA", inciso.TIPO_CUBIERTA.Value);
                if (inciso.FORMA_CUBIERTA.HasValue && inciso.FORMA_CUBIERTA.Value != 0) this.writerXML.WriteElement("FORMA_CUBIERTA", inciso.FORMA_CUBIERTA.Value);
                if (inciso.IRRE_PLANTA.HasValue && inciso.IRRE_PLANTA.Value != 0) this.writerXML.WriteElement("IRRE_PLANTA", inciso.IRRE_PLANTA.Value);
                if (inciso.OBJETOS_CERCA.HasValue && inciso.OBJETOS_CERCA.Value != 0) this.writerXML.WriteElement("OBJETOS_CERCA", inciso.OBJETOS_CERCA.Value);
                if (inciso.AZOTEA.HasValue && inciso.AZOTEA.Value != 0) this.writerXML.WriteElement("AZOTEA", inciso.AZOTEA.Value);
                // The element name is spelled TAMAÑO_CRISTAL, while the property is
                // TAMANIO_CRISTAL. The output carries the element name.
                if (inciso.TAMANIO_CRISTAL.HasValue && inciso.TAMANIO_CRISTAL.Value != 0) this.writerXML.WriteElement("TAMAÑO_CRISTAL", inciso.TAMANIO_CRISTAL.Value);
                if (inciso.TIPO_VENTANAS.HasValue && inciso.TIPO_VENTANAS.Value != 0) this.writerXML.WriteElement("TIPO_VENTANAS", inciso.TIPO_VENTANAS.Value);
                if (inciso.TIPO_DOMOS.HasValue && inciso.TIPO_DOMOS.Value != 0) this.writerXML.WriteElement("TIPO_DOMOS", inciso.TIPO_DOMOS.Value);
                if (inciso.SOPORTE_VENTANA.HasValue && inciso.SOPORTE_VENTANA.Value != 0) this.writerXML.WriteElement("SOPORTE_VENTANA", inciso.SOPORTE_VENTANA.Value);
                if (inciso.PORCENTAJE_CRISTAL_FACHADAS.HasValue && inciso.PORCENTAJE_CRISTAL_FACHADAS.Value != 0) this.writerXML.WriteElement("PORCENTAJE_CRISTAL_FACHADAS", inciso.PORCENTAJE_CRISTAL_FACHADAS.Value);
                if (inciso.PORCENTAJE_DOMOS.HasValue && inciso.PORCENTAJE_DOMOS.Value != 0) this.writerXML.WriteElement("PORCENTAJE_DOMOS", inciso.PORCENTAJE_DOMOS.Value);
                // FACHADA is written under the element name OTROS_FACHADA.
                if (inciso.FACHADA.HasValue && inciso.FACHADA.Value != 0) this.writerXML.WriteElement("OTROS_FACHADA", inciso.FACHADA.Value);
                if (inciso.MUROS_CONTENCION.HasValue && inciso.MUROS_CONTENCION.Value != 0) this.writerXML.WriteElement("MUROS_CONTENCION", inciso.MUROS_CONTENCION.Value);
            }

            // Closes the RRC1 item opened at the top. If any .Value above throws, this call is not
            // reached.
            this.writerXML.CloseItem();
        }

        /// <summary>
        /// Writes the layers of one policy as TB_Capas items, sorted by limit. It builds the policy
        /// number, layer label and element set from poliza.Ramo and poliza.TipoPoliza.
        /// </summary>
        public void WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas)
        {
            // Sorting puts null limits first, and a null then throws at LimiteMaximo.Value. The
            // result is a List, so ElementAt below indexes it directly. Reassigning the parameter
            // leaves the caller's collection in its original order. Example: limits 300, 100, 200
            // are written in the order 100, 200, 300.
            capas = capas.OrderBy(i => i.LimiteMaximo).ToList();
            // For AMBOS every capa is written twice, once with the suffix "_S" and once with "_H"
            // on the policy number. Each copy has the same values, so a consumer sees two records
            // per layer. Other ramos write one record per capa under the bare policy number.
            if (poliza.Ramo == RAMO.AMBOS)
            {
                // The records interleave per layer: for each capa the "_S" copy comes first, then
                // the "_H" copy, before the loop moves to the next capa. With two capas the order
                // is capa 0 _S, capa 0 _H, capa 1 _S, capa 1 _H.
                for (int c = 0; c < capas.Count; c++)
                {
                    // For AGRUPADA the first capa after sorting (layer 0, the lowest limit)
                    // carries only its limit, with no Retencion or Coaseguro. The capas that
                    // follow keep their zero-based index, so an AGRUPADA policy with three capas
                    // writes Capa 0, Capa 1 and Capa 2.
                    if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && c == 0)
                    {
                        this.writerXML.WriteItem("TB_Capas");
                        this.writerXML.WriteElement("NumeroPoliza", poliza.NumPoliza + "_S");
                        this.writerXML.WriteElement("NumeroCapa", "Capa " + c.ToString());
                        // LimiteMaximo must be non-null here as well, or .Value throws.
                        this.writerXML.WriteElement("LimiteMaximo", capas.ElementAt(c).LimiteMaximo.Value);
                        this.writerXML.CloseItem();
                        this.writerXML.WriteItem("TB_Capas");
                        this.writerXML.WriteElement("NumeroPoliza", poliza.NumPoliza + "_H");
                        this.writerXML.WriteElement("NumeroCapa", "Capa " + c.ToString());
                        this.writerXML.WriteElement("LimiteMaximo", capas.ElementAt(c).LimiteMaximo.Value);
                        this.writerXML.CloseItem();
                    }
                    else
                    {
                        this.writerXML.WriteItem("TB_Capas");
                        this.writerXML.WriteElement("NumeroPoliza", poliza.NumPoliza + "_S");
                        // SEMIAGRUPADA numbering starts at 1: the capas at c = 0, 1 and 2 come out
                        // as Capa 1, Capa 2 and Capa 3. Any other policy type keeps the zero-based
                        // index.
                        this.writerXML.WriteElement("NumeroCapa", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? c + 1 : c));
                        // Retencion has to have a value for every capa except the AGRUPADA layer
                        // 0, or .Value throws.
                        this.writerXML.WriteElement("Retencion", capas.ElementAt(c).Retencion.Value);
                        this.writerXML.WriteElement("LimiteMaximo", capas.ElementAt(c).LimiteMaximo.Value);

                        // Coaseguro is written only for AGRUPADA. For those capas it must be
                        // non-null, or .Value throws.
                        if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA) this.writerXML.WriteElement("Coaseguro", capas.ElementAt(c).Coaseguro.Value);
                        this.writerXML.CloseItem();

                        this.writerXML.WriteItem("TB_Capas");
                        this.writerXML.WriteElement("NumeroPoliza", poliza.NumPoliza + "_H");
                        // The "_H" copy repeats the label, Retencion, LimiteMaximo and optional
                        // Coaseguro of the "_S" copy just written, so both copies of a layer carry
                        // the same values.
                        this.writerXML.WriteElement("NumeroCapa", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? c + 1 : c));
                        this.writerXML.WriteElement("Retencion", capas.ElementAt(c).Retencion.Value);
                        this.writerXML.WriteElement("LimiteMaximo", capas.ElementAt(c).LimiteMaximo.Value);

                        if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA) this.writerXML.WriteElement("Coaseguro", capas.ElementAt(c).Coaseguro.Value);

                        this.writerXML.CloseItem();

                    }
                }
            }
            else
            {
                // Same layer rules as the AMBOS branch, with one record per capa under the bare
                // policy number. Example: an AGRUPADA policy with limits 100, 200, 300 writes Capa
                // 0 with only LimiteMaximo 100, then Capa 1 and Capa 2, each with Retencion,
                // LimiteMaximo and Coaseguro. An empty collection writes nothing.
                for (int c = 0; c < capas.Count; c++)
                {
                    if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && c == 0)
                    {
                        this.writerXML.WriteItem("TB_Capas");
                        this.writerXML.WriteElement("NumeroPoliza", poliza.NumPoliza);
                        this.writerXML.WriteElement("NumeroCapa", "Capa " + c.ToString());
                        this.writerXML.WriteElement("LimiteMaximo", capas.ElementAt(c).LimiteMaximo.Value);
                        this.writerXML.CloseItem();
                    }
                    else
                    {
                        this.writerXML.WriteItem("TB_Capas");
                        this.writerXML.WriteElement("NumeroPoliza", poliza.NumPoliza);
                        // The same label rule as the AMBOS branch: a SEMIAGRUPADA policy's first
                        // record is Capa 1, and every other type starts at Capa 0.
                        this.writerXML.WriteElement("NumeroCapa", "Capa " + (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? c + 1 : c));
                        this.writerXML.WriteElement("Retencion", capas.ElementAt(c).Retencion.Value);
                        this.writerXML.WriteElement("LimiteMaximo", capas.ElementAt(c).LimiteMaximo.Value);

                        if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA) this.writerXML.WriteElement("Coaseguro", capas.ElementAt(c).Coaseguro.Value);

                        this.writerXML.CloseItem();
                    }
                }
            }
        }

        /// <summary>
        /// Writes one TB_DatosGeneralesCartera item with the policy number, type and period.
        /// </summary>
        public void WriteTB_DatosGenerales(TB_Poliza poliza)
        {
            this.writerXML.WriteItem("TB_DatosGeneralesCartera");
            this.writerXML.WriteElement("NumeroPoliza", poliza.NumPoliza);
            // TipoPoliza is written as the enum's integer value, so renumbering TIPO_POLIZA
            // members changes the numbers in the output.
            this.writerXML.WriteElement("TipoPoliza", (int)poliza.TipoPoliza);
            this.writerXML.WriteElement("FechaInicio", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
            this.writerXML.WriteElement("FechaFin", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
            this.writerXML.CloseItem();
        }

        /// <summary>
        /// Writes the same four elements as the overload above. The ramo argument does not change
        /// the output.
        /// </summary>
        public void WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo)
        {
            this.writerXML.WriteItem("TB_DatosGeneralesCartera");
            this.writerXML.WriteElement("NumeroPoliza", poliza.NumPoliza);
            this.writerXML.WriteElement("TipoPoliza", (int)poliza.TipoPoliza);
            this.writerXML.WriteElement("FechaInicio", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
            this.writerXML.WriteElement("FechaFin", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
            this.writerXML.CloseItem();
        }

        /// <summary>
        /// These members of IWriterData throw NotSupportedException. Callers of this writer must
        /// use the overloads without a DbConnection or SpreadsheetDocument.
        /// </summary>
        public void ConfiguraDataBase(bool colectiva)
        {
            throw new NotSupportedException();
        }

        public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza, DbConnection dbConnection)
        {
            throw new NotSupportedException();
        }

        public void WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas, DbConnection dbConnection)
        {
            throw new NotSupportedException();
        }

        public void WriteTB_DatosGenerales(TB_Poliza poliza, DbConnection dbConnection)
        {
            throw new NotSupportedException();
        }

        public void WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo, DbConnection dbConnection)
        {
            throw new NotSupportedException();
        }

        public void ConfiguraDataBase(bool colectiva, RAMO ramo)
        {
            throw new NotSupportedException();
        }

        public void ConfiguraDataBase(bool colectiva, SpreadsheetDocument document)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Close throws as well, so this writer cannot be closed through IWriterData.
        /// </summary>
        public void Close()
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Does nothing. Unlike the members above it does not throw, so it can be called on this
        /// writer without changing the output.
        /// </summary>
        public void ConfigureAdditionalFields(DbConnection dbConnection) { }
    }
}
