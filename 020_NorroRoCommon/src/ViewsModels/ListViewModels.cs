using System;

namespace NorroRo.Common.ViewsModels
{
    /// <summary>
    /// One row of the portfolio list.
    /// </summary>
    public class CarteraViewModel
    {
        public int CarteraId { get; set; }
        public string Cartera { get; set; }
        public string Propietario { get; set; }
        public ESTATUS Estatus { get; set; }
        public string FechaCreacion { get; set; }
        public TIPO_MONEDA Moneda { get; set; }
        public TIPO_CARTERA TipoCartera { get; set; }
    }

    /// <summary>
    /// One row of the policy list of a portfolio.
    /// </summary>
    public class PolizaViewModel
    {
        public int PolizaId { get; set; }
        public int CarteraId { get; set; }
        public string NumPoliza { get; set; }
        public string Propietario { get; set; }
        public TIPO_POLIZA TipoPoliza { get; set; }
        public RAMO Ramo { get; set; }
        public DateTime FechaInicio { get; set; }
        public DateTime FechaFin { get; set; }
        public bool IsValid { get; set; }
        public string ValidationResumen { get; set; }
        public double ValorAsegurable { get; set; }
    }

    /// <summary>
    /// One row of the location list of a policy; the fields filled depend on the portfolio type.
    /// </summary>
    public class IncisoViewModel
    {
        public int PolizaId { get; set; }
        public int Id { get; set; }
        public string Identificador { get; set; }
        public RAMO Ramo { get; set; }
        public int NumPisos { get; set; }
        public int UsoInmueble { get; set; }
        public string UsoInmuebleS { get; set; }
        public string Giro { get; set; }
        public string NumCumulo { get; set; }
        public string Descripcion { get; set; }
        public string TipoRiesgo { get; set; }
        public double PrimaEmitida { get; set; }
        public string PrimaEmitidaS { get; set; }
        public string DataExtra { get; set; }
        public double ValorAsegurable { get; set; }
        public string ValorAsegurableS { get; set; }
    }
}
