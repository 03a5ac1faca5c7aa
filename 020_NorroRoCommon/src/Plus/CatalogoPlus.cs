/*
 * Builds dropdown option lists as List<SelectListItem>. Each method creates a new catalog object
 * and returns the result of its GetInfo (int selection) or GetInfo_ (string selection) call. The
 * class has no fields, so calls share no state and need no particular order. Two construction-type
 * methods choose the catalog class from a region code, and one Temporalidad overload trims its
 * list when the country array holds a single given code.
 */
using NorroRo.Common.Plus.Catalogos;
using System;
using System.Collections.Generic;
using System.Linq;

namespace NorroRo.Common.Plus
{
    /// <summary>
    /// Only GetConstruccionSismo and GetDaniosPrevios are virtual, so a subclass can replace those
    /// two lists and no others.
    /// </summary>
    public class CatalogoPlus : ICatalogo
    {
        #region Primer Riesgo
        /// <summary>
        /// Uses the string-keyed GetInfo_ variant and passes the default value to it unchanged.
        /// </summary>
        public List<SelectListItem> GetPrimerRiesgo(string value = "") => new TB_Cat_Tipo_Primer_Riesgo().GetInfo_(value);
        #endregion

        #region Numero de pisos
        /// <summary>
        /// Like the other int-keyed getters, it defaults value to -1 and forwards it untouched;
        /// what that value selects is decided inside the catalog class.
        /// </summary>
        public List<SelectListItem> GetNumPisos(int value = -1) => new TB_Cat_Numero_Piso().GetInfo(value);
        #endregion

        #region Usos de inmueble
        public List<SelectListItem> GetUsoInmueble(int value = -1) => new TB_Cat_Uso_Inmueble().GetInfo(value);
        /// <summary>
        /// Takes the same parameter as GetUsoInmueble but reads from the separate Hidro catalog
        /// class.
        /// </summary>
        public List<SelectListItem> GetUsoInmuebleHidro(int value = -1) => new TB_Cat_Uso_Inmueble_Hidro().GetInfo(value);
        #endregion

        #region Tipo de construcción

        /// <summary>
        /// REGION defaults to 52, so callers that omit it get the same catalog as the final else
        /// branch.
        /// </summary>
        public virtual List<SelectListItem> GetConstruccionSismo(string value = "", int REGION = 52)
        {
            // Codes are checked by exact equality. For example, REGION 57 returns the Colombia
            // list, while an unlisted code such as 1 falls to the else branch and gets the default
            // list instead of an error.
            if (REGION == 51)
                return new TB_Cat_Tipo_Construccion_Peru().GetInfo_(value);
            else if (REGION == 52)
                return new TB_Cat_Tipo_Construccion().GetInfo_(value);
            else if (REGION == 57)
                return new TB_Cat_Tipo_Construccion_Colombia().GetInfo_(value);
            else if (REGION == 502)
                return new TB_Cat_Tipo_Construccion_Guatemala().GetInfo_(value);
            else if (REGION == 787)
                return new TB_Cat_Tipo_Construccion_PuertoRico().GetInfo_(value);
            else
                return new TB_Cat_Tipo_Construccion().GetInfo_(value);
        }


        /// <summary>
        /// Only two catalog classes are reachable here: 787 selects the PuertoRico variant, and
        /// every other code, including 52, gets TB_Cat_Tipo_Construccion_Hidro.
        /// </summary>
        public List<SelectListItem> GetConstruccionHidro(string value = "", int REGION = 52)
        {
            if (REGION == 52)
                return new TB_Cat_Tipo_Construccion_Hidro().GetInfo_(value);
            else if (REGION == 787)
                return new TB_Cat_Tipo_Construccion_Hidro_PuertoRico().GetInfo_(value);
            else
                return new TB_Cat_Tipo_Construccion_Hidro().GetInfo_(value);
        }
        #endregion

        #region Irregularidad Planta
        public List<SelectListItem> GetIrrePlanta(int value = -1) => new TB_Cat_Irregularidad_Planta().GetInfo(value);
        #endregion

        #region Temporalidad
        /// <summary>
        /// Ignores any country and always returns the full list.
        /// </summary>
        public List<SelectListItem> GetTemporalidad(int value = -1) => new TB_Cat_Temporalidades().GetInfo(value);

        /// <summary>
        /// LINQ Count and Contains on a null paises array throw ArgumentNullException, so callers
        /// must pass at least an empty array.
        /// </summary>
        public List<SelectListItem> GetTemporalidad(int[] paises, int value = -1)
        {
            // The trim applies only when the array is exactly {51}. With {51, 52} or an empty
            // array, the code reaches one of the later branches, and both return the untrimmed
            // list.
            if (paises.Count() == 1 && paises.Contains(51))
            {
                // These are matched against SelectListItem.Value, not the displayed text, with
                // exact case-sensitive string equality.
                string[] allowed = { "11", "0" };
                List<SelectListItem> x = new TB_Cat_Temporalidades().GetInfo(value);
                // RemoveAll changes the returned list in place and keeps only the items whose
                // Value is "11" or "0", in their original order.
                x.RemoveAll(i => !allowed.Contains(i.Value));
                return x;
            }
            else if (paises.Contains(52))
                return new TB_Cat_Temporalidades().GetInfo(value);
            else
                return new TB_Cat_Temporalidades().GetInfo(value);
        }
        #endregion

        #region Columnas Cortas
        public List<SelectListItem> GetColumnasCortas(int value = -1) => new TB_Cat_Columnas_Cortas().GetInfo(value);
        #endregion

        #region sobrepeso
        public List<SelectListItem> GetSobrepeso(int value = -1) => new TB_Cat_Sobrepeso().GetInfo(value);
        #endregion

        #region Golpeteo
        public List<SelectListItem> GetGolpeteo(int value = -1) => new TB_Cat_Golpeteo().GetInfo(value);
        #endregion

        #region Esquina
        public List<SelectListItem> GetEsquina(int value = -1) => new TB_Cat_Esquina().GetInfo(value);
        #endregion

        #region Irre. Elevación
        public List<SelectListItem> GetIrreElevacion(int value = -1) => new TB_Cat_Irre_Elevacion().GetInfo(value);
        #endregion

        #region Hundimientos
        public List<SelectListItem> GetHundimientos(int value = -1) => new TB_Cat_Hundimientos().GetInfo(value);
        #endregion

        #region Daños Previos
        /// <summary>
        /// Virtual, so a subclass may return a different list for the same value.
        /// </summary>
        public virtual List<SelectListItem> GetDaniosPrevios(int value = -1) => new TB_Cat_Danios_Previos().GetInfo(value);
        #endregion

        #region Fue Reparado
        public List<SelectListItem> GetFueReparado(int value = -1) => new TB_Cat_Fue_Reparado().GetInfo(value);
        #endregion

        #region Fue Reforzado
        public List<SelectListItem> GetFueRoforzado(int value = -1) => new TB_Cat_Fue_Reforzado().GetInfo(value);
        #endregion

        #region Tipo Cubierta
        public List<SelectListItem> GetTipoCubierta(int value = -1) => new TB_Cat_Tipo_Cubierta().GetInfo(value);
        #endregion

        #region Azotea
        /// <summary>
        /// Unlike most getters here, the default is 3 rather than -1.
        /// </summary>
        public List<SelectListItem> GetAzotea(int value = 3) => new TB_Cat_Azotea().GetInfo(value);
        #endregion

        #region Tipo de Fachada
        public List<SelectListItem> GetFachada(int value = -1) => new TB_Cat_Fachadas().GetInfo(value);
        #endregion

        #region Tipo Forma Cubierta
        public List<SelectListItem> GetFormaCubierta(int value = -1) => new TB_Cat_Forma_Cubierta().GetInfo(value);
        #endregion

        #region Tipo Muros Contención
        public List<SelectListItem> GetMurosContencion(int value = -1) => new TB_Cat_Muros_Contencion().GetInfo(value);
        #endregion

        #region Objetos Cercanos
        /// <summary>
        /// Defaults to 3, like GetAzotea.
        /// </summary>
        public List<SelectListItem> GetObjetosCercas(int value = 3) => new TB_Cat_Objetos_Cerca().GetInfo(value);
        #endregion

        #region Nivel Piso
        public List<SelectListItem> GetPiso(int value = -1) => new TB_Cat_Piso().GetInfo(value);
        #endregion

        #region Tipo Porcentaje Cristal Fachada
        public List<SelectListItem> GetPorcentajeCristal(int value = -1) => new TB_Cat_Porcentaje_Cristal_Fachada().GetInfo(value);
        #endregion

        #region Tipo Porcentaje Domos
        public List<SelectListItem> GetPorcentajeDomos(int value = -1) => new TB_Cat_Porcentaje_Domos().GetInfo(value);
        #endregion

        #region Tipo Soporte de Ventana
        public List<SelectListItem> GetSoporteVentana(int value = -1) => new TB_Cat_Soporte_Ventana().GetInfo(value);
        #endregion

        #region Tipo Tamaño de Cristal o Vidrio
        public List<SelectListItem> GetTamanioCristal(int value = -1) => new TB_Cat_Tamano_Cristal().GetInfo(value);
        #endregion

        #region Tipo de Domos
        public List<SelectListItem> GetTiposDomos(int value = -1) => new TB_Cat_Tipo_Domos().GetInfo(value);
        #endregion

        #region Tipo de Ventanas
        public List<SelectListItem> GetTiposVentanas(int value = -1) => new TB_Cat_Tipo_Ventanas().GetInfo(value);
        #endregion
    }
}
