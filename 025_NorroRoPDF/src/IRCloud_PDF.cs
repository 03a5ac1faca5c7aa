using NorroRo.Common;
using NorroRo.Common.Resultados;
using NorroRo.Common.ViewsModels;
using NorroRo.PDF.Reporte;

namespace NorroRo.PDF {
  /// <summary>
  /// Top der R-Cloud PDF.
  /// </summary>
  public interface IRCloud_PDF {

    /// <summary>
    /// Reporte de evaluación.
    /// </summary>
    public void PDF_ReporteEvaluacion (ResultadosGenerales resultados_, ResultadosViewModel evaluacion);

    /// <summary>
    /// Reporte PML Curva de excedencia.
    /// </summary>
    public byte[] PDF ();

    /// <summary>
    /// Formato Currency
    /// </summary>
    public void SetCurrencyFormat (CurrencyFormat cf);
  }

  public enum TIPO_IMAGEN {
    /// <summary>
    /// First member is 0, so an unassigned TIPO_IMAGEN reads as NO_DEFINIDO, not as a real source.
    /// </summary>
    NO_DEFINIDO,
    STREAM,
    FILE,
  }

  namespace Reporte {
    /// <summary>
    /// Values start at 1, so default(Compania) is 0 and matches no client, which keeps an unset
    /// value apart from a real one.
    /// </summary>
    public enum Compania {
      TELTAVIO = 1, 
      
      CALVABEX = 2
    }

    /// <summary>
    /// Requeridos para el reporte PDF.
    /// </summary>
    public interface IReporteText {
      string Portada_Titulo { get; }
      string WELTEZO { get; }
      string Division { get; }
      string Portada_Nombre_Cartera { get; }
    }
  }
}
