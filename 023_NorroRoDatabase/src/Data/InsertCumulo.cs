/*
 * Maps rows read through a DbDataReader into layer (TB_Capa) and accumulation-item (TB_Inciso)
 * entities for a portfolio import, as a specialisation of InsertFile. The constructor stores the
 * logger, portfolio, import type and optional services, and sets the column lists for each target
 * table. The two overrides are row converters: each reads named columns from the reader's current
 * row and returns a new entity, and the caller supplies the record number and RAMO.
 */
using NorroRo.Common;
using NorroRo.Common.Tarifas;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Data.Common;
namespace NorroRo.Database.Data
{
    public class InsertCumulo: InsertFile
    {
        public List<string> CamposEspeciales;        
        /// <summary>
        /// The hub and tariff services default to null, so the other members here must not rely on
        /// them being set.
        /// </summary>
        public InsertCumulo(ILogger logger,TB_Cartera cartera, TypeImportDB type, ApplicationDbContext applicationDbContext, IHubService noticationService = null,ITarifaService tarifaService =null):base(applicationDbContext)
        {
            _logger = logger;
            this.cartera = cartera;
            _type = type;
            this.noticationService = noticationService;
            this.tarifaService = tarifaService;
            //Campos para importar en TB_Capas
             FieldsTB_Capas     = new List<string>() { "NumeroPoliza", "NumeroCapa","Retencion","LimiteMaximo","Coaseguro"};
             FieldsTB_DatosGenerales     = new List<string>() { "NumeroPoliza","TipoPoliza","FechaInicio","FechaFin","Ramo"};
             FieldsTB_Incisos     = new List<string>() { "NUM_REGISTRO","NUM_POLIZA","RAMO","FECHA_INICIO","FECHA_FIN","INM_VALOR_ASEGURABLE","CONT_VALOR_ASEGURABLE","CONSEC_VALOR_ASEGURABLE","CONVENIO_VALOR_ASEGURABLE","PORCENTAJE_RETENCION","TIPO_PRIMER_RIESGO","COMB_LIMITE_MAXIMO","INM_LIMITE_MAXIMO","CONT_LIMITE_MAXIMO","CONSEC_LIMITE_MAXIMO","CONVENIO_LIMITE_MAXIMO","COMB_DEDUCIBLE","INM_DEDUCIBLE","CONT_DEDUCIBLE","CONSEC_DEDUCIBLE","CONVENIO_DEDUCIBLE","COMB_COASEGURO","INM_COASEGURO","CONT_COASEGURO","CONSEC_COASEGURO","CONVENIO_COASEGURO","CLAVE_PAIS","CODIGO_LOCALIZACION","LONGITUD","LATITUD","TIPO_CONSTRUCCION","USO_INMUEBLE","NUM_PISOS","IRRE_PLANTA"};

        }
        protected override TB_Capa InsertaCapas(DbDataReader data)
        {
            // A null LimiteMaximo becomes 0; otherwise its text is parsed, so "1500000" gives
            // 1500000.0 and non-numeric text throws.
            return new TB_Capa 
            {
                LimiteMaximo=new double?(data["LimiteMaximo"].Equals(DBNull.Value)? 0: double.Parse(data["LimiteMaximo"].ToString())),
                Coaseguro= GetDoubleValue(data["Coaseguro"],true),
                Retencion= GetDoubleValue(data["Retencion"],true),
                NumeroCapa= data["ID_Contrato"]?.ToString()
            };
        }
        /// <summary>
        /// Any failure while reading or converting a column is logged with numReg, and a new
        /// Exception is thrown in its place.
        /// </summary>
        public override TB_Inciso Inserta_TB_Cumulo(DbDataReader data, int numReg, RAMO ramo)
        {
            try
            {
                TB_Inciso obj = new TB_Inciso();

                obj.RAMO = ramo;
                obj.NUM_REGISTRO = numReg;
                // KeyPair always starts at 0 for a new item.
                obj.KeyPair = 0;

                // The IDENTIFICADOR column is read only when ExisteIdentificador is true; a DBNull
                // value becomes null.
                if (ExisteIdentificador)
                {
                    obj.IDENTIFICADOR = data["IDENTIFICADOR"].Equals(DBNull.Value) ? null : data["IDENTIFICADOR"].ToString();
                }

                // `.Value` requires GetDoubleValue to return a value for these four
                // insurable-value columns; when it returns null, the catch below handles the
                // failure.
                obj.INM_VALOR_ASEGURABLE     = GetDoubleValue(data["INM_VALOR_ASEGURABLE"],false).Value;
                obj.CONT_VALOR_ASEGURABLE    = GetDoubleValue(data["CONT_VALOR_ASEGURABLE"],false).Value;
                obj.CONSEC_VALOR_ASEGURABLE  = GetDoubleValue(data["CONSEC_VALOR_ASEGURABLE"],false).Value;
                obj.CONVENIO_VALOR_ASEGURABLE= GetDoubleValue(data["CONVENIO_VALOR_ASEGURABLE"],false).Value;
                // The source DEDUCIBLE and COASEGURO columns fill the COMB_ fields and are kept as
                // nullable values.
                obj.COMB_DEDUCIBLE           = GetDoubleValue(data["DEDUCIBLE"],true);
                obj.COMB_COASEGURO           = GetDoubleValue(data["COASEGURO"],true);
                // A null country key becomes 0, and text such as "52" is parsed to 52.
                obj.CLAVE_PAIS               = data["CLAVE_PAIS"].Equals(DBNull.Value) ? 0 : int.Parse(data["CLAVE_PAIS"].ToString());
                // GIRO is stored as TIPO_CONSTRUCCION and NUM_CUMULO as TIPO_INMUEBLE_AMIS,
                // converted with ToString.
                obj.TIPO_CONSTRUCCION        = data["GIRO"].ToString();
                obj.TIPO_INMUEBLE_AMIS       =data["NUM_CUMULO"].ToString();
                return obj;
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Problemas en el registro: " + numReg);
                throw new Exception();
            }
        }
    }
}
