using Microsoft.EntityFrameworkCore;
using NorroRo.Common;
using NorroRo.Config;
using System;
using System.Collections.Generic;
using System.Linq;

namespace NorroRo.Core.Validator
{
    /// <summary>
    /// Validator for one business line. Findings accumulate in fields, and nothing is thrown.
    /// </summary>
    public class CValidador : Validador, IValidador 
    {
        protected Database.Models.ApplicationDbContext _applicationDbContext;

        public CValidador(Database.Models.ApplicationDbContext applicationDbContext)
        {
            fields = new List<FieldValidator>();
            _applicationDbContext = applicationDbContext;
        }


        public void ValidaPoliza(Database.Models.Entity.TB_Poliza poliza)
        {
            // Unlike AValidador, start and end dates are required for every policy type.
            if (poliza.FechaInicio.Equals(DateTime.MinValue))
            {
                fields.Add(new FieldValidator("FECHA_INICIO", "El campo es obligatorio", RVALIDACION.ERROR));
            }
            if (poliza.FechaFin.Equals(DateTime.MinValue))
            {
                fields.Add(new FieldValidator("FECHA_FIN", "El campo es obligatorio", RVALIDACION.ERROR));
            }
        }

        public void ValidaFinancieros(Database.Models.Entity.TB_Poliza poliza, Database.Models.Entity.TB_Inciso incisos)
        {
            // Only SEMIAGRUPADA policies get financial checks. Any other type records nothing here.
            if (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA)
            {
                ValidaPorcentaje("DEDUCIBLE", incisos.Id, incisos.COMB_DEDUCIBLE);
                ValidaPorcentaje("COASEGURO", incisos.Id, incisos.COMB_COASEGURO);
            }
        }

        public void ValidaLocalizacion(Database.Models.Entity.TB_Inciso incisos)
        {
            // Coordinates are resolved only when one of them is null. A missing code gives an
            // error named by business line.
            if (incisos.LONGITUD == null || incisos.LATITUD == null)
            {
                if (incisos.CODIGO_LOCALIZACION == null)
                {
                    if (incisos.RAMO == RAMO.SISMO)
                    {
                        fields.Add(new FieldValidator("CODIGO_LOCALIZACION", "El campo se encuentra vacío. Imposible de asingar coordendas.", incisos.Id, RVALIDACION.ERROR));
                    }
                    else
                    {
                        fields.Add(new FieldValidator("CODIGO_POSTAL", "El campo se encuentra vacío. Imposible de asingar coordendas.", incisos.Id, RVALIDACION.ERROR));
                    }
                }
                else
                {
                    // The country must be in the configured regions before the postal-code table
                    // is queried.
                    if (!ConfigManager.GetConfig().REGION.Contains(incisos.CLAVE_PAIS))
                    {
                        fields.Add(new FieldValidator("CLAVE_PAIS", "El campo no corresponde a ninguna de las regiones configuradas.", incisos.Id, RVALIDACION.ERROR));
                    }
                    else
                    {
                        double[] coordenadas = new double[2];
                        if (incisos.RAMO == RAMO.SISMO)
                        {
                            if (incisos.LATITUD == null || incisos.LONGITUD == null || incisos.LATITUD == 0 || incisos.LONGITUD == 0)
                            {
                                // This is a read-only lookup by postal code, and the first match
                                // is used. If nothing matches, no error is recorded.
                                Database.Models.Entity.TB_CodigoPostal tB_CodigoPostal = _applicationDbContext.TB_CodigoPostal.AsNoTracking().FirstOrDefault(i => i.CP == incisos.CODIGO_LOCALIZACION);
                                if (tB_CodigoPostal != null)
                                {
                                    coordenadas[1] = tB_CodigoPostal.LatitudFPL;
                                    coordenadas[0] = tB_CodigoPostal.LongitudFPL;
                                    incisos.LATITUD = coordenadas[1];
                                    incisos.LONGITUD = coordenadas[0];
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Each null field adds its own error, and the reported names are the ones shown, not the
        /// property names.
        /// </summary>
        public void ValidaEstructura(Database.Models.Entity.TB_Inciso incisos)
        {
            if(incisos.TIPO_INMUEBLE_AMIS == null)
            {
                fields.Add(new FieldValidator("NUM_CUMULO", "El campo es obligatorio", incisos.Id, RVALIDACION.ERROR));
            }

            if (incisos.TIPO_CONSTRUCCION == null)
            {
                fields.Add(new FieldValidator("GIRO", "El campo es obligatorio", incisos.Id, RVALIDACION.ERROR));
            }
        }
    }
}
