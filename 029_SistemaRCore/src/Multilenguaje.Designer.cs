namespace Sistema_R_Core
{
    /// <summary>
    /// Strongly typed access to Multilenguaje.resx (Spanish, with English in Multilenguaje.en.resx).
    /// </summary>
    internal class Multilenguaje
    {
        private static global::System.Resources.ResourceManager resourceMan;
        private static global::System.Globalization.CultureInfo resourceCulture;

        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                {
                    resourceMan = new global::System.Resources.ResourceManager("Sistema_R_Core.Multilenguaje", typeof(Multilenguaje).Assembly);
                }
                return resourceMan;
            }
        }

        internal static global::System.Globalization.CultureInfo Culture
        {
            get { return resourceCulture; }
            set { resourceCulture = value; }
        }

        /// <summary>
        /// Start of the general-results file name, followed by the model's name.
        /// </summary>
        internal static string ResultadosGenerales
        {
            get { return ResourceManager.GetString("ResultadosGenerales", resourceCulture); }
        }
    }
}
