/*
 * Applies field checks to another family of risks, appending FieldValidator findings to the
 * inherited fields list. The database context is used only to fill missing coordinates from the
 * postal-code table. Unlike AValidador, policy dates are required for every policy type and the
 * financial checks use the combined deductible and coinsurance. Only SISMO items get coordinates
 * filled here.
 */
using Microsoft.EntityFrameworkCore;
using NorroRo.Common;
using NorroRo.Config;
using System;
using System.Collections.Generic;
using System.Linq;

namespace NorroRo.Core.Validator
{
    public class CValidador : Validador, IValidador 
    {
        protected Database.Models.ApplicationDbContext _applicationDbContext;

        public CValidador(Database.Models.ApplicationDbContext applicationDbContext)
        {
            fields = new List<FieldValidator>();
            _applicationDbContext = applicationDbContext;
        }


        /// <summary>
        /// Both dates are required whatever the policy type. A date equal to DateTime.MinValue
        /// counts as missing.
        /// </summary>
        public void ValidaPoliza(Database.Models.Entity.TB_Poliza poliza)
        {
            if (poliza.FechaInicio.Equals(DateTime.MinValue))
            {
                fields.Add(new FieldValidator("FECHA_INICIO", "El campo es obligatorio", RVALIDACION.ERROR));
            }
            if (poliza.FechaFin.Equals(DateTime.MinValue))
            {
                fields.Add(new FieldValidator("FECHA_FIN", "El campo es obligatorio", RVALIDACION.ERROR));
            }
        }

        public void ValidaFinancieros(Database.Models.Entity.TB_Poliza poliza, Database.Models.Entity.TB_Inciso inciso)
        {
            // Only SEMIAGRUPADA policies get financial checks. Any other type records nothing here.
            if (poliza.TipoPoliza == TIPO_POLIZA.SEMIAGRUPADA)
            {
                // The combined COMB_ values are reported under the plain names DEDUCIBLE and
                // COASEGURO.
                ValidaPorcentaje("DEDUCIBLE", inciso.Id, inciso.COMB_DEDUCIBLE);
                ValidaPorcentaje("COASEGURO", inciso.Id, inciso.COMB_COASEGURO);
            }
        }

        public void ValidaLocalizacion(Database.Models.Entity.TB_Inciso inciso)
        {
            // Coordinates are resolved only when one is null. For a line other than SISMO with a
            // valid region, nothing is filled and nothing is recorded.
            if (inciso.LONGITUD == null || inciso.LATITUD == null)
            {
                if (inciso.CODIGO_LOCALIZACION == null)
                {
                    if (inciso.RAMO == RAMO.SISMO)
                    {
                        fields.Add(new FieldValidator("CODIGO_LOCALIZACION", "El campo se encuentra vacío. Imposible de asingar coordendas.", inciso.Id, RVALIDACION.ERROR));
                    }
                    else
                    {
                        fields.Add(new FieldValidator("CODIGO_POSTAL", "El campo se encuentra vacío. Imposible de asingar coordendas.", inciso.Id, RVALIDACION.ERROR));
                    }
                }
                else
                {
                    if (!ConfigManager.GetConfig().REGION.Contains(inciso.CLAVE_PAIS))
                    {
                        fields.Add(new FieldValidator("CLAVE_PAIS", "El campo no corresponde a ninguna de las regiones configuradas.", inciso.Id, RVALIDACION.ERROR));
                    }
                    else
                    {
                        if (inciso.RAMO == RAMO.SISMO)
                        {
                            if (inciso.LATITUD == null || inciso.LONGITUD == null || inciso.LATITUD == 0 || inciso.LONGITUD == 0)
                            {
                                // A postal code with no matching row leaves the coordinates
                                // unchanged and records no finding. A found row overwrites both
                                // values on the item in place.
                                Database.Models.Entity.TB_CodigoPostal tB_CodigoPostal = _applicationDbContext.TB_CodigoPostal.AsNoTracking().FirstOrDefault(i => i.CP == inciso.CODIGO_LOCALIZACION);
                                if (tB_CodigoPostal != null)
                                {
                                    inciso.LATITUD = tB_CodigoPostal.LatitudFPL;
                                    inciso.LONGITUD = tB_CodigoPostal.LongitudFPL;
                                }
                            }
                        }
                    }
                }
            }
        }

        public void ValidaEstructura(Database.Models.Entity.TB_Inciso inciso)
        {
            // The reported names differ from the properties tested: a missing TIPO_INMUEBLE_AMIS
            // is reported as NUM_CUMULO and a missing TIPO_CONSTRUCCION as GIRO. Changing either
            // mapping changes what the caller sees.
            if(inciso.TIPO_INMUEBLE_AMIS == null)
            {
                fields.Add(new FieldValidator("NUM_CUMULO", "El campo es obligatorio", inciso.Id, RVALIDACION.ERROR));
            }

            if (inciso.TIPO_CONSTRUCCION == null)
            {
                fields.Add(new FieldValidator("GIRO", "El campo es obligatorio", inciso.Id, RVALIDACION.ERROR));
            }
        }
    }
}
