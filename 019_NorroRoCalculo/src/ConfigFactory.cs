/*
 * Chooses and pre-fills the configuration class for an engine run from the portfolio type, the
 * peril and, for regulatory runs, the evaluation core. One overload covers plain calculations, two
 * build JSON-driven configurations from a config path, and the last fills paths, dates, chunk and
 * return period data from RutasPATM and ArchivosProceso. Unhandled portfolio types or perils
 * return null. Handled cases throw when the core is neither PATM nor RCORE.
 */
using NorroRo.Common;

namespace NorroRo.Calculo
{
    /// <summary>
    /// Keeps no state; each call builds a new configuration object.
    /// </summary>
    public class ConfigFactory
    {
        //Para Cálculos normales
        public ConfigCalculo GetConfigCalculo(RAMO ramo, TIPO_CARTERA tipoCartera)
        {
            // Returns null for unsupported portfolio types and for a collective portfolio with a
            // peril other than SISMO or HIDRO.
            switch (tipoCartera)
            {
                // Only the portfolio type and peril are set. Paths stay empty and FechaCorte stays
                // today's date until the caller fills them, and Tipo_Calculo keeps the enum's
                // default value.
                case TIPO_CARTERA.ACTUALIZADA:
                    {
                        return new CustomCalculo.PlusConfig { TipoCartera_ = tipoCartera, Ramo_ = ramo }; 
                    }                    
                // SISMO runs the default "Sistema R.exe" through the base class. HIDRO switches
                // both executable and namespace directory to RH-Mex.
                case TIPO_CARTERA.REGULATORIA:
                    {
                        if (ramo == RAMO.SISMO)
                            return new ConfigCalculo { TipoCartera_ = tipoCartera, Ramo_ = ramo };
                        else if (ramo == RAMO.HIDRO)
                            return new CustomCalculo.RHMexConfig { TipoCartera_ = tipoCartera, Ramo_ = ramo, FileName = @"RH-Mex.exe", NameSpaceFileNameDirectory = "RH-Mex" };
                        else return null;
                    }   
                default:
                    return null;
            }
        }//Para Cálculos del core de evaluación
        /// <summary>
        /// Only the JSON path and executable are set, so LoadJsonFile has to fill configRCore
        /// before BuildArguments can be called.
        /// </summary>
        public ConfigCalculo GetConfigCalculoCore(string pathFileJson)
        {
            return new ConfigCalculoRCore { Path_Json_Config = pathFileJson, FileName = @"R_Core.exe" };
        }
        /// <summary>
        /// The class chosen decides which JSON model LoadJsonFile deserializes: the standard one
        /// for SISMO, the RHMEX one otherwise.
        /// </summary>
        public ConfigCalculo GetConfigCalculoCore(string pathFileJson, RAMO ramo)
        {
            // Any peril other than SISMO gets the RHMEX variant.
            if (ramo == RAMO.SISMO)
                return new ConfigCalculoRCore { Path_Json_Config = pathFileJson, FileName = @"R_Core.exe" };
            else
                return new ConfigCalculoRCore_RHMEX { Path_Json_Config = pathFileJson, FileName = @"SistemaR.exe" };
        }
        

        //Para cálculos regulatorios
        public ConfigCalculo GetConfigCalculo(CORE_EVALUACION tipoCore, RAMO ramo, TIPO_CARTERA tipoCartera, TIPO_CALCULO tipoCalculo, RutasPATM rutas, ArchivosProceso archivos, TIPO_PROCESO tipoProceso = TIPO_PROCESO.L, int InitialChunk = 1)
        {
            // Every RCore case names its JSON file by chunk: FileConfig "cfg{0}.json" with
            // InitialChunk 3 gives "cfg_3.json", one file per chunk. Where ResultadosRegulatorios
            // is true, the calculation type becomes REGULATORIA.
            switch (tipoCartera)
            {
                
                // Always built for RCore without checking tipoCore. No scenario path is set, and
                // tipoCalculo is used unchanged even when ResultadosRegulatorios is set.
                case TIPO_CARTERA.INDIV_COLECT_ESC_EVAL:
                    {
                        return new ConfigCalculoRCore
                        {
                            FechaCorte = rutas.FechaCorte,
                            TipoCartera_ = tipoCartera,
                            Ramo_ = ramo,
                            RutaResultados = rutas.Resultados,
                            RutaBaseXML = archivos.Path_Independiente,
                            RutaBaseXML2 = archivos.Path_Colectiva,
                            Tipo_Calculo = tipoCalculo,
                            PathSystem = rutas.PathSystem,
                            InitialChunk = InitialChunk,
                            FileName = @"R_Core.exe",
                            TipoProceso = tipoProceso,
                            Path_Json_Config = string.Format(rutas.FileConfig, "_" + InitialChunk.ToString()),
                            Tr = rutas.Tr,
                            SubPerils = rutas.SubPerils
                        };
                    }
                // Both cores receive the scenario path. PlusConfig gets no system path, chunk or
                // JSON settings, since it is launched through the command-line arguments.
                case TIPO_CARTERA.INDIV_COLECT_ESC:
                    {
                        if(tipoCore == CORE_EVALUACION.PATM)
                        {
                            return new CustomCalculo.PlusConfig
                            {
                                TipoCartera_ = tipoCartera,
                                FechaCorte = rutas.FechaCorte,
                                Ramo_ = ramo,
                                RutaResultados = rutas.Resultados,
                                RutaBaseXML = archivos.Path_Independiente,
                                RutaBaseXML2 = archivos.Path_Colectiva,
                                RutaEscenario = archivos.Path_Escenario,
                                Tipo_Calculo = rutas.ResultadosRegulatorios ? TIPO_CALCULO.REGULATORIA : tipoCalculo                                
                            };
                        }
                        else if (tipoCore == CORE_EVALUACION.RCORE)
                        {
                            // RutaEscenario is set, but the RCore TipoCartera ignores it; the path
                            // reaches the engine through WriteConfig's Scenario field.
                            return new ConfigCalculoRCore
                            {
                                FechaCorte = rutas.FechaCorte,                                
                                TipoCartera_ = tipoCartera,
                                Ramo_ = ramo,
                                RutaResultados = rutas.Resultados,
                                RutaBaseXML = archivos.Path_Independiente,
                                RutaBaseXML2 = archivos.Path_Colectiva,
                                RutaEscenario = archivos.Path_Escenario,
                                Tipo_Calculo = rutas.ResultadosRegulatorios ? TIPO_CALCULO.REGULATORIA : tipoCalculo,
                                PathSystem = rutas.PathSystem,
                                InitialChunk = InitialChunk,
                                FileName = @"R_Core.exe",
                                TipoProceso = tipoProceso,
                                Path_Json_Config = string.Format(rutas.FileConfig, "_" + InitialChunk.ToString()),
                                Tr = rutas.Tr,
                                SubPerils = rutas.SubPerils
                            };
                        }

                        // Any core other than PATM or RCORE is rejected.
                        throw new System.Exception("No se configuro un Core de Evaluación");
                    }
                // Builds the same objects as the INDIV_COLECT_ESC case, differing only in the
                // TipoCartera_ value stored.
                case TIPO_CARTERA.ACTUALIZADA:
                    {
                        if(tipoCore == CORE_EVALUACION.PATM)
                        {
                            return new CustomCalculo.PlusConfig
                            {
                                TipoCartera_ = tipoCartera,
                                FechaCorte = rutas.FechaCorte,
                                Ramo_ = ramo,
                                RutaResultados = rutas.Resultados,
                                RutaBaseXML = archivos.Path_Independiente,
                                RutaBaseXML2 = archivos.Path_Colectiva,
                                RutaEscenario = archivos.Path_Escenario,
                                Tipo_Calculo = rutas.ResultadosRegulatorios ? TIPO_CALCULO.REGULATORIA : tipoCalculo
                            };
                        }
                        else if (tipoCore == CORE_EVALUACION.RCORE)
                        {
                            return new ConfigCalculoRCore
                            {
                                FechaCorte = rutas.FechaCorte,
                                TipoCartera_ = tipoCartera,
                                Ramo_ = ramo,
                                RutaResultados = rutas.Resultados,
                                RutaBaseXML = archivos.Path_Independiente,
                                RutaBaseXML2 = archivos.Path_Colectiva,
                                RutaEscenario = archivos.Path_Escenario,
                                Tipo_Calculo = rutas.ResultadosRegulatorios ? TIPO_CALCULO.REGULATORIA : tipoCalculo,
                                PathSystem = rutas.PathSystem,
                                InitialChunk = InitialChunk,
                                FileName = @"R_Core.exe",
                                TipoProceso = tipoProceso,
                                Path_Json_Config = string.Format(rutas.FileConfig, "_" + InitialChunk.ToString()),
                                Tr = rutas.Tr,
                                SubPerils = rutas.SubPerils
                            };
                        }
                        throw new System.Exception("No se configuro un Core de Evaluación");
                    }
                // Splits first by peril and then by core. Only SISMO and HIDRO are handled.
                case TIPO_CARTERA.REGULATORIA:
                    {
                        if (ramo == RAMO.SISMO)
                        {
                            if(tipoCore == CORE_EVALUACION.PATM)
                            {
                                
                                // The collective PATM core always uses the regulatory type
                                // whatever tipoCalculo says, and sets no scenario path.
                                return new ConfigCalculo
                                {
                                    FechaCorte = rutas.FechaCorte,
                                    TipoCartera_ = tipoCartera,
                                    Ramo_ = ramo,
                                    RutaResultados = rutas.Resultados,
                                    RutaBaseXML = archivos.Path_Independiente,
                                    RutaBaseXML2 = archivos.Path_Colectiva,
                                    Tipo_Calculo = TIPO_CALCULO.REGULATORIA
                                };
                            }
                            else if (tipoCore == CORE_EVALUACION.RCORE)
                            {
                                // No Tr or SubPerils are passed, so WriteConfig writes null for
                                // both.
                                return new ConfigCalculoRCore
                                {
                                    FechaCorte = rutas.FechaCorte,
                                    TipoCartera_ = tipoCartera,
                                    Ramo_ = ramo,
                                    RutaResultados = rutas.Resultados,
                                    RutaBaseXML = archivos.Path_Independiente,
                                    RutaBaseXML2 = archivos.Path_Colectiva,
                                    RutaEscenario = archivos.Path_Escenario,
                                    PathSystem = rutas.PathSystem,
                                    InitialChunk = InitialChunk,
                                    FileName = @"R_Core.exe",
                                    TipoProceso = tipoProceso,
                                    Tipo_Calculo = TIPO_CALCULO.REGULATORIA,
                                    Path_Json_Config = string.Format(rutas.FileConfig, "_" + InitialChunk.ToString())
                                };
                            }
                            
                            throw new System.Exception("No se configuro un Core de Evaluación");
                        }
                        else if (ramo == RAMO.HIDRO)
                        {
                            // The RCORE branch below passes no Tr, so
                            // ConfigCalculoRCore_RHMEX.WriteConfig falls back to its default
                            // return period list.
                            if(tipoCore == CORE_EVALUACION.PATM)
                            {
                                // Like the plain regulatory HIDRO case, this runs RH-Mex, and it
                                // adds the cut-off date, results and portfolio paths but no
                                // scenario.
                                return new CustomCalculo.RHMexConfig
                                {
                                    FechaCorte = rutas.FechaCorte,
                                    TipoCartera_ = tipoCartera,
                                    Tipo_Calculo = TIPO_CALCULO.REGULATORIA,
                                    Ramo_ = ramo,
                                    RutaResultados = rutas.Resultados,
                                    RutaBaseXML = archivos.Path_Independiente,
                                    RutaBaseXML2 = archivos.Path_Colectiva,
                                    FileName = @"RH-Mex.exe",
                                    NameSpaceFileNameDirectory = "RH-Mex"
                                };
                            }
                            else if (tipoCore == CORE_EVALUACION.RCORE)
                            {
                                // Unlike the other RCORE cases this one keeps the given
                                // tipoCalculo instead of forcing the regulatory type.
                                return new ConfigCalculoRCore_RHMEX
                                {
                                    FechaCorte = rutas.FechaCorte,
                                    TipoCartera_ = tipoCartera,
                                    Ramo_ = ramo,
                                    Tipo_Calculo = tipoCalculo,
                                    RutaResultados = rutas.Resultados,
                                    RutaBaseXML = archivos.Path_Independiente,
                                    RutaBaseXML2 = archivos.Path_Colectiva,
                                    RutaEscenario = archivos.Path_Escenario,
                                    PathSystem = rutas.PathSystem,
                                    InitialChunk = InitialChunk,
                                    FileName = @"SistemaR.exe",
                                    TipoProceso = tipoProceso,
                                    Path_Json_Config = string.Format(rutas.FileConfig, "_" + InitialChunk.ToString())
                                };
                            }                            
                            
                            throw new System.Exception("No se configuro un Core de Evaluación");
                        }
                            

                        // Any peril other than SISMO or HIDRO returns null without looking at
                        // tipoCore.
                        return null;   
                    }
                // Portfolio types with no case here get null, so callers must check the result
                // before use.
                default:
                    return null;
            }
        }

    }
}
