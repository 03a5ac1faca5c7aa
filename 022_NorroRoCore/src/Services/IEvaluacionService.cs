/*
 * Declares the asynchronous evaluation operations, keyed mostly by evaluacionId, carteraId and
 * polizaId. The Ejecuta methods that take an evaluacionId also take an AppUser together with
 * either an EvaluacionViewModel or, for a scenario, an ItemAmenaza and a file path.
 * EjecutaCalculoRCore, EjecutaIntegracionRCore and ExistenArchivosAnalisis work from a TB_Queue
 * entry. The query methods return DataBaseResponse, DataTableData or a TB_Evaluacion, and
 * SetEvaluacion, UpdateEvaluacion and ProcesaEvaluacion take a TB_Evaluacion.
 */
using WELTEZO.WebAuth.Models.Entities;
using NorroRo.Common;
using NorroRo.Common.ViewsModels;
using NorroRo.Common.Evaluacion;
using NorroRo.Database.Models.Entity;
using System;
using System.Threading.Tasks;

namespace NorroRo.Core.Services;

public interface IEvaluacionService
{
    Task<ESTATUS_CHECK_EVALUACION> CheckStatusEvaluation(int carteraId, Guid appUserId);
    Task<GenericResponse> EjecutaCalculoRCore(TB_Queue queue);
    Task<GenericResponse> EjecutaEvaluacion(int evaluacionId, AppUser user, EvaluacionViewModel evaluacionViewModel);
    /// <summary>
    /// fileEventDirect defaults to false, as do escenarios in GetEvaluaciones and
    /// resultadoDetallado in GetEvaluacionResultados.
    /// </summary>
    Task<GenericResponse> EjecutaEvaluacionEscenario(int evaluacionId, AppUser user, ItemAmenaza amenaza, string pathEscenario, bool fileEventDirect = false);
    Task<GenericResponse> EjecutaEvaluacionPoliza(int evaluacionId, AppUser user, EvaluacionViewModel evaluacionViewModel);
    Task<GenericResponse> EjecutaIntegracionRCore(TB_Queue queue);
    Task<DataBaseResponse> ExisteEvaluacionPoliza(int carteraId, int polizaId);
    Task<bool> ExistenArchivosAnalisis(TB_Queue queue);
    Task<DataBaseResponse> GetEvaluacion(int evaluacionId);
    Task<DataBaseResponse> GetEvaluacion(int evaluacionId, int carteraId);
    Task<DataTableData> GetEvaluaciones(DataTableModel dataTable, int carteraId, bool escenarios = false);
    Task<DataBaseResponse> GetEvaluaciones(int carteraId);
    Task<DataBaseResponse> GetEvaluacionPoliza(int polizaId);
    Task<DataBaseResponse> GetEvaluacionResultados(int evaluacionId, int carteraId, bool resultadoDetallado = false);
    Task<DataBaseResponse> GetEvaluacionResultadosEscenario(int evaluacionId, int carteraId);
    Task<TB_Evaluacion> GetLastEvaluacion(int carteraId);
    Task<DataBaseResponse> GetLastSimpleResultados(int carteraId);
    /// <summary>
    /// LiberaPATM is the only synchronous member; it takes a path and returns nothing.
    /// </summary>
    void LiberaPATM(string pathPATM);
    /// <summary>
    /// ramoEscenario defaults to RAMO.NA when the caller omits it.
    /// </summary>
    Task<DataBaseResponse> ProcesaEvaluacion(TB_Evaluacion evaluacion, int carteraId, Guid appUserId, RAMO ramoEscenario = RAMO.NA);
    Task<DataBaseResponse> RevisaEscenario(int carteraId, string escenario);
    Task<DataBaseResponse> SetEvaluacion(TB_Evaluacion evaluacion);
    Task<DataBaseResponse> UpdateEvaluacion(TB_Evaluacion evaluacion);
}
