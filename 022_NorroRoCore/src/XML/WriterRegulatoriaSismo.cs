/*
 * Writes the policy header (TB_DatosGenerales), per-item records (TB_Incisos) and layer records
 * (TB_Capas) into the XML document held by a shared WriterXML. Each record is opened with
 * WriteItem, filled with child elements and closed with CloseItem. Which elements appear depends
 * on the policy type (TIPO_POLIZA) and line (RAMO). The members that take a DbConnection or
 * SpreadsheetDocument throw NotSupportedException, as do ConfiguraDataBase(bool) and Close.
 * ConfigureAdditionalFields is the one exception and does nothing. Ending the document is left to
 * WriterXML.CloseWriter.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Extensions.Logging;
using NorroRo.Core.CoreCommon;
using NorroRo.Database.Models.Entity;
using System.Data.Common;
using DocumentFormat.OpenXml.Packaging;
using NorroRo.Common;

namespace NorroRo.Core.XML
{
    /// <summary>
    /// Keeps no output state of its own, so records from several instances sharing one WriterXML
    /// land in the document in call order.
    /// </summary>
    public class WriterRegulatoriaSismo : IWriterData
    {
        private readonly ILogger logger;
        /// <summary>
        /// Created and owned by the caller, and never closed here; the caller must call CloseWriter
        /// after the last record.
        /// </summary>
        private readonly WriterXML writerXML;

        public WriterRegulatoriaSismo(WriterXML writerXML, ILogger _logger)
        {
            logger = _logger;
            this.writerXML = writerXML;
        }

        /// <summary>
        /// Element order in the record is the order of the calls below. numReg is an int and goes
        /// through the double overload of WriteElement by implicit conversion. numPoliza is written
        /// as given and is not read from poliza.
        /// </summary>
        public void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza)
        {
            writerXML.WriteItem("TB_Incisos");
            writerXML.WriteElement("NUM_REGISTRO", numReg);
            writerXML.WriteElement("NUM_POLIZA", numPoliza);
            writerXML.WriteElement("RAMO", inciso.RAMO);
            // Item-level dates are written only for INDEPENDIENTE policies; other types leave them
            // out of this record.
            if (poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                writerXML.WriteElement("FECHA_INICIO", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
                writerXML.WriteElement("FECHA_FIN", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
            }
            writerXML.WriteElement("INM_VALOR_ASEGURABLE", inciso.INM_VALOR_ASEGURABLE);
            writerXML.WriteElement("CONT_VALOR_ASEGURABLE", inciso.CONT_VALOR_ASEGURABLE);
            writerXML.WriteElement("CONSEC_VALOR_ASEGURABLE", inciso.CONSEC_VALOR_ASEGURABLE);
            writerXML.WriteElement("CONVENIO_VALOR_ASEGURABLE", inciso.CONVENIO_VALOR_ASEGURABLE);
            // Retention, first-risk type and limits are written only for INDEPENDIENTE. Apart from
            // the HasValue-guarded COMB_ limit, each .Value here throws InvalidOperationException
            // on null, so these fields must be set for independent items.
            if (poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE)
            {
                writerXML.WriteElement("PORCENTAJE_RETENCION", inciso.PORCENTAJE_RETENCION.Value);
                writerXML.WriteElement("TIPO_PRIMER_RIESGO", inciso.TIPO_PRIMER_RIESGO);
                if (inciso.COMB_LIMITE_MAXIMO.HasValue)
                    writerXML.WriteElement("COMB_LIMITE_MAXIMO", inciso.COMB_LIMITE_MAXIMO.Value);
                writerXML.WriteElement("INM_LIMITE_MAXIMO", inciso.INM_LIMITE_MAXIMO.Value);
                writerXML.WriteElement("CONT_LIMITE_MAXIMO", inciso.CONT_LIMITE_MAXIMO.Value);
                writerXML.WriteElement("CONSEC_LIMITE_MAXIMO", inciso.CONSEC_LIMITE_MAXIMO.Value);
                writerXML.WriteElement("CONVENIO_LIMITE_MAXIMO", inciso.CONVENIO_LIMITE_MAXIMO.Value);
            }
            // Deductible and coinsurance go out for INDEPENDIENTE and SEMIAGRUPADA, so an AGRUPADA
            // item gets neither these nor the limits above. The COMB_ values are optional, while
            // the INM, CONT, CONSEC and CONVENIO ones must be non-null.
            if (poliza.TipoPoliza == TIPO_POLIZA.INDEPENDIENTE || poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA)
            {
                if (inciso.COMB_DEDUCIBLE.HasValue)
                    writerXML.WriteElement("COMB_DEDUCIBLE", inciso.COMB_DEDUCIBLE.Value);
                writerXML.WriteElement("INM_DEDUCIBLE", inciso.INM_DEDUCIBLE.Value);
                writerXML.WriteElement("CONT_DEDUCIBLE", inciso.CONT_DEDUCIBLE.Value);
                writerXML.WriteElement("CONSEC_DEDUCIBLE", inciso.CONSEC_DEDUCIBLE.Value);
                writerXML.WriteElement("CONVENIO_DEDUCIBLE", inciso.CONVENIO_DEDUCIBLE.Value);
                if (inciso.COMB_COASEGURO.HasValue)
                    writerXML.WriteElement("COMB_COASEGURO", inciso.COMB_COASEGURO.Value);
                writerXML.WriteElement("INM_COASEGURO", inciso.INM_COASEGURO.Value);
                writerXML.WriteElement("CONT_COASEGURO", inciso.CONT_COASEGURO.Value);
                writerXML.WriteElement("CONSEC_COASEGURO", inciso.CONSEC_COASEGURO.Value);
                writerXML.WriteElement("CONVENIO_COASEGURO", inciso.CONVENIO_COASEGURO.Value);
            }
            // Location and construction fields follow for every policy type. CLAVE_PAIS and
            // TIPO_CONSTRUCCION are written unconditionally, and the nullable ones are skipped
            // when null.
            writerXML.WriteElement("CLAVE_PAIS", inciso.CLAVE_PAIS);
            if (inciso.CODIGO_LOCALIZACION.HasValue)
                writerXML.WriteElement("CODIGO_LOCALIZACION", inciso.CODIGO_LOCALIZACION.Value);
            if (inciso.LONGITUD.HasValue)
                writerXML.WriteElement("LONGITUD", inciso.LONGITUD.Value);
            if (inciso.LATITUD.HasValue)
                writerXML.WriteElement("LATITUD", inciso.LATITUD.Value);
            if (inciso.NUM_PISOS.HasValue)
                writerXML.WriteElement("NUM_PISOS", inciso.NUM_PISOS.Value);
            writerXML.WriteElement("TIPO_CONSTRUCCION", inciso.TIPO_CONSTRUCCION);
            if (inciso.USO_INMUEBLE.HasValue)
                writerXML.WriteElement("USO_INMUEBLE", inciso.USO_INMUEBLE.Value);
            // The building-vulnerability fields are written only for the SISMO line
            // of business, and each one is skipped when it is null.
            if (inciso.RAMO == RAMO.SISMO)
            {
                if (inciso.ANIO_CONSTRUCCION.HasValue)
                    writerXML.WriteElement("ANIO_CONSTRUCCION", inciso.ANIO_CONSTRUCCION.Value);
                if (inciso.COLUMNAS_CORTAS.HasValue)
                    writerXML.WriteElement("COLUMNAS_CORTAS", inciso.COLUMNAS_CORTAS.Value);
                if (inciso.SOBREPESO.HasValue)
                    writerXML.WriteElement("SOBREPESO", inciso.SOBREPESO.Value);
                if (inciso.GOLPETEO.HasValue)
                    writerXML.WriteElement("GOLPETEO", inciso.GOLPETEO.Value);
                if (inciso.ESQUINA.HasValue)
                    writerXML.WriteElement("ESQUINA", inciso.ESQUINA.Value);
                if (inciso.IRRE_ELEVACION.HasValue)
                    writerXML.WriteElement("IRRE_ELEVACION", inciso.IRRE_ELEVACION.Value);
                if (inciso.IRRE_PLANTA.HasValue)
                    writerXML.WriteElement("IRRE_PLANTA", inciso.IRRE_PLANTA.Value);
                // For these four answers the value 3 is treated like null and no element is
                // written. For example, HUNDIMIENTOS = 3 gives nothing, and HUNDIMIENTOS = 1
                // writes the element.
                if (inciso.HUNDIMIENTOS.HasValue && inciso.HUNDIMIENTOS.Value != 3)
                    writerXML.WriteElement("HUNDIMIENTOS", inciso.HUNDIMIENTOS.Value);
                if (inciso.DANIOS_PREVIOS.HasValue && inciso.DANIOS_PREVIOS.Value != 3)
                    writerXML.WriteElement("DANIOS_PREVIOS", inciso.DANIOS_PREVIOS.Value);
                if (inciso.FUE_REPARADO.HasValue && inciso.FUE_REPARADO.Value != 3)
                    writerXML.WriteElement("FUE_REPARADO", inciso.FUE_REPARADO.Value);
                if (inciso.FUE_REFORZADO.HasValue && inciso.FUE_REFORZADO.Value != 3)
                    writerXML.WriteElement("FUE_REFORZADO", inciso.FUE_REFORZADO.Value);
                if (inciso.ANIO_REFUERZO.HasValue)
                    writerXML.WriteElement("ANIO_REFUERZO", inciso.ANIO_REFUERZO.Value);
            }
            //End Item
            writerXML.CloseItem();
        }

        /// <summary>
        /// Writes one TB_Capas record per layer, ordered ascending by LimiteMaximo, which must be
        /// set on every layer because .Value is read. ToList builds a new list, so the caller's
        /// collection keeps its own order.
        /// </summary>
        public void WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas)
        {
            capas = capas.OrderBy(i => i.LimiteMaximo).ToList();
            // For AMBOS, each layer is written twice, under the policy number with the
            // suffix "_S" and then with "_H", with the same numbering and values.
            if (poliza.Ramo == RAMO.AMBOS)
            {
                for (int i = 0; i < capas.Count; i++)
                {
                    // In an AGRUPADA policy the lowest layer carries only its limit. For example,
                    // limits 300, 100, 500 sort to 100, 300, 500 and give Capa 0 (100 alone), then
                    // Capa 1 and Capa 2 with Retencion, LimiteMaximo and Coaseguro.
                    if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && i == 0)
                    {
                        writerXML.WriteItem("TB_Capas");
                        writerXML.WriteElement("NumeroPoliza", poliza.NumPoliza + "_S");
                        writerXML.WriteElement("NumeroCapa", "Capa " + i);
                        writerXML.WriteElement("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);
                        writerXML.CloseItem();
                        writerXML.WriteItem("TB_Capas");
                        writerXML.WriteElement("NumeroPoliza", poliza.NumPoliza + "_H");
                        writerXML.WriteElement("NumeroCapa", "Capa " + i);
                        writerXML.WriteElement("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);
                        writerXML.CloseItem();
                    }
                    else
                    {
                        writerXML.WriteItem("TB_Capas");
                        writerXML.WriteElement("NumeroPoliza", poliza.NumPoliza + "_S");
                        // SEMIAGRUPADA numbers layers from 1 (two layers give Capa 1 and Capa 2),
                        // and other types number from 0. Retencion must be non-null on these
                        // layers.
                        writerXML.WriteElement("NumeroCapa", "Capa " + ((poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? i + 1 : i)));
                        writerXML.WriteElement("Retencion", capas.ElementAt(i).Retencion.Value);
                        writerXML.WriteElement("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);
                        // Coaseguro is read only for AGRUPADA, so other types may leave it null.
                        if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA)
                            writerXML.WriteElement("Coaseguro", capas.ElementAt(i).Coaseguro.Value);
                        writerXML.CloseItem();
                        writerXML.WriteItem("TB_Capas");
                        writerXML.WriteElement("NumeroPoliza", poliza.NumPoliza + "_H");
                        writerXML.WriteElement("NumeroCapa", "Capa " + ((poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? i + 1 : i)));
                        writerXML.WriteElement("Retencion", capas.ElementAt(i).Retencion.Value);
                        writerXML.WriteElement("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);
                        if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA)
                            writerXML.WriteElement("Coaseguro", capas.ElementAt(i).Coaseguro.Value);
                        writerXML.CloseItem();
                    }
                }
            }
            else
            {
                // Applies the same numbering and field rules as the AMBOS branch, but writes one
                // record per layer under the unsuffixed policy number.
                for (int i = 0; i < capas.Count; i++)
                {
                    if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA && i == 0)
                    {
                        writerXML.WriteItem("TB_Capas");
                        writerXML.WriteElement("NumeroPoliza", poliza.NumPoliza);
                        writerXML.WriteElement("NumeroCapa", "Capa " + i);
                        writerXML.WriteElement("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);
                        writerXML.CloseItem();
                    }
                    else
                    {
                        writerXML.WriteItem("TB_Capas");
                        writerXML.WriteElement("NumeroPoliza", poliza.NumPoliza);
                        writerXML.WriteElement("NumeroCapa", "Capa " + ((poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA ? i + 1 : i)));
                        writerXML.WriteElement("Retencion", capas.ElementAt(i).Retencion.Value);
                        writerXML.WriteElement("LimiteMaximo", capas.ElementAt(i).LimiteMaximo.Value);
                        if (poliza.TipoPoliza == TIPO_POLIZA.AGRUPADA)
                            writerXML.WriteElement("Coaseguro", capas.ElementAt(i).Coaseguro.Value);
                        writerXML.CloseItem();
                    }
                }
            }
        }

        /// <summary>
        /// TipoPoliza is cast to int, so it is written as its number through the double overload.
        /// Ramo uses the RAMO overload and appears as the enum member name.
        /// </summary>
        public void WriteTB_DatosGenerales(TB_Poliza poliza)
        {
            writerXML.WriteItem("TB_DatosGenerales");
            writerXML.WriteElement("NumeroPoliza", poliza.NumPoliza);
            writerXML.WriteElement("TipoPoliza", (int)poliza.TipoPoliza);
            writerXML.WriteElement("FechaInicio", poliza.FechaInicio.ToString("yyyy-MM-ddTHH:mm:ss"));
            writerXML.WriteElement("FechaFin", poliza.FechaFin.ToString("yyyy-MM-ddTHH:mm:ss"));
            writerXML.WriteElement("Ramo", poliza.Ramo);
            writerXML.CloseItem();
        }

        /// <summary>
        /// Same header, but with the caller's RAMO in place of poliza.Ramo.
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

        public void ConfiguraDataBase(bool colectiva, SpreadsheetDocument document)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Throws instead of finishing output; the document is ended only by WriterXML.CloseWriter.
        /// </summary>
        public void Close()
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Unlike its neighbours it does not throw, so calling it on this writer has no effect.
        /// </summary>
        public void ConfigureAdditionalFields(DbConnection dbConnection)
        {
        }
    }
}
