/*
 * Holds one table row of three doubles, LMRT_VT, primer and exceso, set by the constructor and
 * changeable through public setters.
 */
namespace NorroRo.Core.Tarifas.IXNEZO
{
    public class Lloyds
    {
        public double LMRT_VT { get; set; }
        public double primer {  get; set; }
        public double exceso { get; set; }

        public Lloyds(double LMRT_VT, double primer, double exceso)
        {
            this.LMRT_VT = LMRT_VT;
            this.primer = primer;
            this.exceso = exceso;
        }
    }
}
