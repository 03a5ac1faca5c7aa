using NorroRo.Common.ViewsModels;

namespace NorroRo.Core.Services;

/// <summary>
/// Servicio propuesto para integrar las simulaciones
/// con el esquema del XL:
/// 1. Se recibe la indicación para llevar a cabo la simulación
/// 2. Se ejecutan las simulaciones
/// 3. Se envía la respuesta de la Simulación
/// </summary>
public interface IXLService
{
    /// <summary>
    /// 1.- Iniciar la evaluación
    /// </summary>
    /// <param name="xlViewModel">Modelo de entrada que contiene la cartera con datos a evaluar</param>
    /// <returns></returns>
    XLResponseViewModel InitXLService(XLViewModel xlViewModel);

    /// <summary>
    /// 2.-Procesar y Calcular la evaluación solicitada
    /// </summary>
    /// <param name="xlViewModel">Modelo de entrada que contiene la cartera con datos a evaluar</param>
    /// <returns></returns>
    XLResponseViewModel ProcessService(XLViewModel xlViewModel);
}
