/*
 * Validates policies and items for another risk family, appending findings to the inherited fields
 * list. None of its checks depend on the policy type: policy dates, two amounts, a retention
 * factor and two structure fields are checked for every policy.
 */
using Microsoft.EntityFrameworkCore;
using NorroRo.Common;
using NorroRo.Config;
using System;
using System.Collections.Generic;

namespace NorroRo.Core.Validator
{
    public class RNVValidador : Validador, IValidador
    {
        protected Database.Models.ApplicationDbContext _applicationDbContext;

        public RNVValidador(Database.Models.ApplicationDbContext applicationDbContext)
        {
            fields = new List<FieldValidator>();
            _applicationDbContext = applicationDbContext;
        }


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
            // Findings are reported under this line's names rather than the property names:
            // INM_VALOR_ASEGURABLE as SUMA_ASEGURADA, CONT_VALOR_ASEGURABLE as PRIMA_EMITIDA, and
            // PORCENTAJE_RETENCION as FACTOR_RETENCION.
            ValidaValorAsegurable("SUMA_ASEGURADA", inciso.Id, inciso.INM_VALOR_ASEGURABLE);
            ValidaValorAsegurable("PRIMA_EMITIDA", inciso.Id, inciso.CONT_VALOR_ASEGURABLE);

            ValidaPorcentaje("FACTOR_RETENCION", inciso.Id, inciso.PORCENTAJE_RETENCION);
        }

        public void ValidaLocalizacion(Database.Models.Entity.TB_Inciso inciso)
        {
          
        }

        public void ValidaEstructura(Database.Models.Entity.TB_Inciso inciso)
        {
            // The names are mapped here too: a missing NUM_PISOS is reported as TIPO_RIESGO and a
            // missing USO_INMUEBLE as DESCRIPCION.
            if (inciso.NUM_PISOS == null)
            {
                fields.Add(new FieldValidator("TIPO_RIESGO", "El campo es obligatorio", inciso.Id, RVALIDACION.ERROR));
            }
            if (inciso.USO_INMUEBLE == null)
            {
                fields.Add(new FieldValidator("DESCRIPCION", "El campo es obligatorio", inciso.Id, RVALIDACION.ERROR));
            }
        }
    }
}
