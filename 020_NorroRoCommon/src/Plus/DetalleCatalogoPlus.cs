/*
 * Turns the stored codes of a property survey record into display text, one method per field. Each
 * method first checks the value against that field's "not assigned" markers: null, an empty
 * string, -1, or a field-specific code such as 0 or 3. A match returns the localized text for the
 * key Valor_No_Asignado from CultureHelper. Any other value goes to a catalog object for that
 * field, created anew on each call, and its GetInfoValue result is returned. Nullable short codes
 * are cast to int first, and some string codes are parsed with int.Parse. The class holds no
 * state, so its methods can be called in any order.
 */
using NorroRo.Common.Plus.Catalogos;
using NorroRo.Locale;

namespace NorroRo.Common.Plus
{
    /// <summary>
    /// Of all the lookups, only GetDaniosPrevios is virtual, so a subclass can replace that one
    /// alone.
    /// </summary>
    public class DetalleCatalogoPlus : ICatalogo
    {
        /// <summary>
        /// Devuelve la descripción del tipo de primer riesgo
        /// </summary>
        public string GetPrimerRiesgo(string value)
        {
            // Only null and "" count as unassigned here, so a whitespace string still goes to the
            // catalog lookup.
            if (value is null || value == "")
                return CultureHelper.GetValue("Valor_No_Asignado");

            return new TB_Cat_Tipo_Primer_Riesgo().GetInfoValue(value);
        }
        public string GetNumPisos(short? value)
        {
            // Only null is treated as unassigned for this field, so -1 and 0 are passed to the
            // catalog like any other code.
            if (value is null)
                return CultureHelper.GetValue("Valor_No_Asignado");

            // The cast is reached only after the null check, so value always holds a number at
            // this point.
            return new TB_Cat_Numero_Piso().GetInfoValue((int)value);
        }

        public string GetUsoInmueble(short? value)
        {
            // As in GetNumPisos, null is the only marker, and every numeric code, including -1, is
            // looked up.
            if (value is null)
                return CultureHelper.GetValue("Valor_No_Asignado");
            return new TB_Cat_Uso_Inmueble().GetInfoValue((int)value);
        }

        public string GetUsoInmuebleHidro(short? value)
        {
            // This uses the same null-only rule as GetUsoInmueble, but the code is looked up in
            // the water-hazard usage table.
            if (value is null)
                return CultureHelper.GetValue("Valor_No_Asignado");
            return new TB_Cat_Uso_Inmueble_Hidro().GetInfoValue((int)value);
        }

        /// <summary>
        /// REGION picks the construction-type catalog: 57, 502 and 51 each use their own table, and
        /// 52 (the default) or any other number uses the general one. For example, REGION 57 reads
        /// the Colombia table, while REGION 1 falls through to the general table.
        /// </summary>
        public string GetConstruccionSismo(string value = "", int REGION = 52)
        {
            // Unlike the other methods, this branch returns the key string itself rather than
            // passing it through CultureHelper, so callers receive untranslated text.
            if (value is null || value == "")
                return "Valor_No_Asignado";
            if (REGION == 52)
                return new TB_Cat_Tipo_Construccion().GetInfoValue(value);
            else
            {
                if (REGION == 57)
                {
                    return new TB_Cat_Tipo_Construccion_Colombia().GetInfoValue(value);
                }
                else if (REGION == 502)
                {
                    return new TB_Cat_Tipo_Construccion_Guatemala().GetInfoValue(value);
                }
                else if (REGION == 51)
                {
                    return new TB_Cat_Tipo_Construccion_Peru().GetInfoValue(value);
                }
                else
                {
                    // This fallback means an unknown region never fails; it silently uses the same
                    // table as region 52.
                    return new TB_Cat_Tipo_Construccion().GetInfoValue(value);
                }
            }
        }

        public string GetConstruccionHidro(string value = "")
        {
            // Only null is treated as unassigned, so the default "" is passed on to the catalog
            // lookup.
            if (value is null)
                return CultureHelper.GetValue("Valor_No_Asignado");

            return new TB_Cat_Tipo_Construccion_Hidro().GetInfoValue(value);
        }

        public string GetIrrePlanta(short? value)
        {
            // For this field, 0 is the unassigned code, alongside null and -1, so lookups start at
            // 1.
            if (value == null || value == -1 || (int)value == 0)
                return CultureHelper.GetValue("Valor_No_Asignado");

            return new TB_Cat_Irregularidad_Planta().GetInfoValue((int)value);
        }

        public string GetColumnasCortas(short? value)
        {
            // Here 3 is the unassigned code instead of 0, so 0, 1 and 2 reach the catalog. The
            // sentinel differs by field and must match how each field is stored.
            if (value == null || value == -1 || (int)value == 3)
                return CultureHelper.GetValue("Valor_No_Asignado");

            return new TB_Cat_Columnas_Cortas().GetInfoValue((int)value);
        }

        public string GetSobrepeso(short? value)
        {
            // This uses the same 3-as-unassigned rule as GetColumnasCortas.
            if (value == null || value == -1 || (int)value == 3)
                return CultureHelper.GetValue("Valor_No_Asignado");
            return new TB_Cat_Sobrepeso().GetInfoValue((int)value);
        }

        public string GetGolpeteo(short? value)
        {
            // In this method, 0 means unassigned, as in GetIrrePlanta.
            if (value == null || value == -1 || (int)value == 0)
                return CultureHelper.GetValue("Valor_No_Asignado");
            return new TB_Cat_Golpeteo().GetInfoValue((int)value);
        }

        public string GetEsquina(short? value)
        {
            if (value == null || value == -1 || (int)value == 3)
                return CultureHelper.GetValue("Valor_No_Asignado");
            return new TB_Cat_Esquina().GetInfoValue((int)value);
        }

        public string GetIrreElevacion(short? value)
        {
            if (value == null || value == -1 || (int)value == 0)
                return CultureHelper.GetValue("Valor_No_Asignado");
            return new TB_Cat_Irre_Elevacion().GetInfoValue((int)value);
        }

        public string GetHundimientos(short? value)
        {
            // Here 3 is the unassigned code, so a stored 0 is looked up as a real answer.
            if (value == null || value == -1 || (int)value == 3)
                return CultureHelper.GetValue("Valor_No_Asignado");
            return new TB_Cat_Hundimientos().GetInfoValue((int)value);
        }

        public virtual string GetDaniosPrevios(short? value)
        {
            // Code 3 means unassigned, so an override that keeps this convention must check for it
            // too.
            if (value == null || value == -1 || (int)value == 3)
                return CultureHelper.GetValue("Valor_No_Asignado");
            return new TB_Cat_Danios_Previos().GetInfoValue((int)value);
        }

        public string GetFueReparado(short? value)
        {
            if (value == null || value == -1 || (int)value == 3)
                return CultureHelper.GetValue("Valor_No_Asignado");
            return new TB_Cat_Fue_Reparado().GetInfoValue((int)value);
        }

        public string GetFueRoforzado(short? value)
        {
            if (value == null || value == -1 || (int)value == 3)
                return CultureHelper.GetValue("Valor_No_Asignado");
            return new TB_Cat_Fue_Reforzado().GetInfoValue((int)value);
        }

        public string GetTipoCubierta(short? value)
        {
            // In the roof-type field, 0 marks the value as unassigned.
            if (value == null || value == -1 || (int)value == 0)
                return CultureHelper.GetValue("Valor_No_Asignado");
            return new TB_Cat_Tipo_Cubierta().GetInfoValue((int)value);
        }

        public string GetAzotea(string value)
        {
            // The sentinel "3" is compared as text, so "03" fails that test and is parsed to 3
            // before the lookup.
            if (value is null || value == "" || value == "3")
                return CultureHelper.GetValue("Valor_No_Asignado");
            // int.Parse throws a FormatException for any non-numeric text that gets past the
            // checks above.
            return new TB_Cat_Azotea().GetInfoValue(int.Parse(value));
        }

        public string GetFachada(short? value)
        {
            if (value == null || value == -1 || (int)value == 0)
                return CultureHelper.GetValue("Valor_No_Asignado");
            return new TB_Cat_Fachadas().GetInfoValue((int)value);
        }

        public string GetFormaCubierta(short? value)
        {
            if (value == null || value == -1 || (int)value == 0)
                return CultureHelper.GetValue("Valor_No_Asignado");
            return new TB_Cat_Forma_Cubierta().GetInfoValue((int)value);
        }

        public string GetMurosContencion(short? value)
        {
            if (value == null || value == -1 || (int)value == 0)
                return CultureHelper.GetValue("Valor_No_Asignado");
            return new TB_Cat_Muros_Contencion().GetInfoValue((int)value);
        }

        public string GetObjetosCercas(short? value)
        {
            if (value == null || value == -1 || (int)value == 3)
                return CultureHelper.GetValue("Valor_No_Asignado");
            return new TB_Cat_Objetos_Cerca().GetInfoValue((int)value);
        }

        public string GetPiso(string value)
        {
            // Here "0" is the text sentinel, so "00" is not caught and reaches the catalog as 0
            // after parsing.
            if (value is null || value == "" || value == "0")
                return CultureHelper.GetValue("Valor_No_Asignado");

            return new TB_Cat_Piso().GetInfoValue(int.Parse(value));
        }

        public string GetPorcentajeCristal(short? value)
        {
            // The glass-percentage codes use 0 as the unassigned marker, like the other window and
            // dome fields below.
            if (value == null || value == -1 || (int)value == 0)
                return CultureHelper.GetValue("Valor_No_Asignado");
            return new TB_Cat_Porcentaje_Cristal_Fachada().GetInfoValue((int)value);
        }

        public string GetPorcentajeDomos(short? value)
        {
            if (value == null || value == -1 || (int)value == 0)
                return CultureHelper.GetValue("Valor_No_Asignado");
            return new TB_Cat_Porcentaje_Domos().GetInfoValue((int)value);
        }

        public string GetSoporteVentana(short? value)
        {
            if (value == null || value == -1 || (int)value == 0)
                return CultureHelper.GetValue("Valor_No_Asignado");
            return new TB_Cat_Soporte_Ventana().GetInfoValue((int)value);
        }

        public string GetTamanioCristal(short? value)
        {
            if (value == null || value == -1 || (int)value == 0)
                return CultureHelper.GetValue("Valor_No_Asignado");
            return new TB_Cat_Tamano_Cristal().GetInfoValue((int)value);
        }

        public string GetTiposDomos(short? value)
        {
            if (value == null || value == -1 || (int)value == 0)
                return CultureHelper.GetValue("Valor_No_Asignado");
            return new TB_Cat_Tipo_Domos().GetInfoValue((int)value);
        }

        public string GetTiposVentanas(short? value)
        {
            if (value == null || value == -1 || (int)value == 0)
                return CultureHelper.GetValue("Valor_No_Asignado");
            return new TB_Cat_Tipo_Ventanas().GetInfoValue((int)value);
        }
        public string GetTemporalidad(short? value)
        {
            // Only null and -1 mean unassigned here, so both 0 and 3 are valid codes that go to
            // the catalog lookup.
            if (value == null || value == -1)
                return CultureHelper.GetValue("Valor_No_Asignado");
            return new TB_Cat_Temporalidades().GetInfoValue((int)value);
        }
    }
}
