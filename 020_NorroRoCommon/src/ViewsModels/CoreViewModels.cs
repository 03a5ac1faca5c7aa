using System;
using System.Collections.Generic;

namespace NorroRo.Common.ViewsModels
{
    /// <summary>
    /// The form that uploads a new portfolio.
    /// </summary>
    public class CarteraCreateViewModel
    {
        public string Cartera { get; set; }
        public string Cliente { get; set; }
        public TIPO_MONEDA Moneda { get; set; }
    }

    /// <summary>
    /// Portfolios to merge into a new one named NamePortfolio; GuidProcess names the progress
    /// channel.
    /// </summary>
    public class CombinePortfolioViewModel
    {
        public Guid GuidProcess { get; set; }
        public string NamePortfolio { get; set; }
        public List<int> PortfoliosId { get; set; } = new List<int>();
    }

    public class SimplePolizaViewModel
    {
        public int PolizaId { get; set; }
        public int CarteraId { get; set; }
        public string NumPoliza { get; set; }
    }

    /// <summary>
    /// The location columns the location list reads from TB_Inciso.
    /// </summary>
    public class IncisoViewModelQuery
    {
        public int Id { get; set; }
        public int PolizaId { get; set; }
        public int KeyPair { get; set; }
        public RAMO RAMO { get; set; }
        public string IDENTIFICADOR { get; set; }
        public int CLAVE_PAIS { get; set; }
        public double INM_VALOR_ASEGURABLE { get; set; }
        public double CONT_VALOR_ASEGURABLE { get; set; }
        public double CONSEC_VALOR_ASEGURABLE { get; set; }
        public double CONVENIO_VALOR_ASEGURABLE { get; set; }
        public short? NUM_PISOS { get; set; }
        public short? USO_INMUEBLE { get; set; }
        public string TIPO_CONSTRUCCION { get; set; }
        public string TIPO_INMUEBLE_AMIS { get; set; }
    }
}
