/*
 * Holds the data a PDF report is built from, and turns per-state or per-zone amounts into
 * colour-coded map settings with matching legends. Each Recupera_Configuracion* method sorts its
 * input by one amount and asks getScales for five bands that widen toward the largest value. It
 * then tags every non-negative row with the RGB triple of the band the row falls in. Each
 * GetEscalas* method builds the same bands again from the same field and renders them as currency
 * labels with the same triples, and a map agrees with its legend only if both receive the same
 * list. GetUso maps a use ID to catalogue text, choosing the catalogue by Ramo.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using NorroRo.Common;
using NorroRo.Common.PDF;
using NorroRo.Locale;
using Color = System.Drawing.Color;

namespace NorroRo.PDF.Reporte
{
    /// <summary>
    /// Mostly settable properties that the caller fills before rendering. The only logic is the use
    /// lookup and the banding methods, which read Ramo and their arguments and never write to any
    /// property.
    /// </summary>
    public class ReporteModel
    {
        public Compania Compania { get; set; }

        public Escenario_SISMO Escenario_SISMO { get; set; }
        public Escenario_HIDRO Escenario_HIDRO { get; set; }

        public List<Probabilidad_Ruina> probabilidad_Ruina { get; set; }

        public TIPO_MONEDA Moneda { get; set; }
        public string MonedaSuffix { get; set; }
        /// <summary>
        /// Picks the catalogue in GetUso: SISMO uses Uso_SISMO, and every other value falls through
        /// to Uso_HIDRO.
        /// </summary>
        public RAMO Ramo { get; set; }

        /// <summary>
        /// Use catalogue for the SISMO branch, looked up by ID rather than by position. IDs run
        /// from 1 to 30 with no gaps or repeats, and a new entry needs a fresh ID because the
        /// lookup returns the first match, so a repeated ID would hide the later entry.
        /// </summary>
        private readonly List<ItemCatalogo> Uso_SISMO = new()
        {
            new ItemCatalogo { ID = 1, Value = "Almacén" },
            new ItemCatalogo { ID = 2, Value = "Banco" },
            new ItemCatalogo { ID = 3, Value = "Biblioteca" },
            new ItemCatalogo { ID = 4, Value = "Central de Comunicaciones" },
            new ItemCatalogo { ID = 5, Value = "Central Eléctrica" },
            new ItemCatalogo { ID = 6, Value = "Centro Comercial" },
            new ItemCatalogo { ID = 7, Value = "Comercio" },
            new ItemCatalogo { ID = 8, Value = "Depósito de Sustancias Explosivas" },
            new ItemCatalogo { ID = 9, Value = "Depósito de Sustancias Inflamables" },
            new ItemCatalogo { ID = 10, Value = "Depósito de Sustancias Tóxicas" },
            new ItemCatalogo { ID = 11, Value = "Escuela" },
            new ItemCatalogo { ID = 12, Value = "Estacionamiento" },
            new ItemCatalogo { ID = 13, Value = "Fábrica" },
            new ItemCatalogo { ID = 14, Value = "Funeraria" },
            new ItemCatalogo { ID = 15, Value = "Hangar" },
            new ItemCatalogo { ID = 16, Value = "Hospital" },
            new ItemCatalogo { ID = 17, Value = "Hotel" },
            new ItemCatalogo { ID = 18, Value = "Industria" },
            new ItemCatalogo { ID = 19, Value = "Laboratorio" },
            new ItemCatalogo { ID = 20, Value = "Librería" },
            new ItemCatalogo { ID = 21, Value = "Museo" },
            new ItemCatalogo { ID = 22, Value = "Oficina Gubernamental" },
            new ItemCatalogo { ID = 23, Value = "Oficina Privada" },
            new ItemCatalogo { ID = 24, Value = "Restaurante" },
            new ItemCatalogo { ID = 25, Value = "Servicios de Emergencia" },
            new ItemCatalogo { ID = 26, Value = "Terminal de Transporte" },
            new ItemCatalogo { ID = 27, Value = "Tienda de Departamentos" },
            new ItemCatalogo { ID = 28, Value = "Vivienda (Casa habitación convencional)" },
            new ItemCatalogo { ID = 29, Value = "Otro" },
            new ItemCatalogo { ID = 30, Value = "Gasolineras" }
        };

        /// <summary>
        /// Use catalogue for every non-SISMO Ramo, with IDs 1 to 33. Several texts repeat under
        /// different IDs (10 and 16, 11 and 17, 12 to 15 and 18 to 21), so the ID, not the text,
        /// identifies an entry, and a printed report cannot tell those pairs apart.
        /// </summary>
        private readonly List<ItemCatalogo> Uso_HIDRO = new()
        {
            new ItemCatalogo { ID = 1, Value = "Casa habitación" },
            new ItemCatalogo { ID = 2, Value = "Casa habitación (lujo)" },
            new ItemCatalogo { ID = 3, Value = "Departamento" },
            new ItemCatalogo { ID = 4, Value = "Departamento (lujo)" },
            new ItemCatalogo { ID = 5, Value = "Vivienda (crédito hipotecario)*" },
            new ItemCatalogo { ID = 6, Value = "Oficina" },
            new ItemCatalogo { ID = 7, Value = "Hotel" },
            new ItemCatalogo { ID = 8, Value = "Escuela" },
            new ItemCatalogo { ID = 9, Value = "Hospital, clínica, sanatorio" },
            new ItemCatalogo { ID = 10, Value = "Tienda departamental, centro comercial, comercio y tienda en general" },
            new ItemCatalogo { ID = 11, Value = "Restaurante, Bar, Salón de Baile, Centro nocturno" },
            new ItemCatalogo { ID = 12, Value = "Bodega con contenidos no vulnerables al agua (plásticos, vidrio, llantas, entre otros)" },
            new ItemCatalogo { ID = 13, Value = "Bodega con contenidos mixtos, vulnerables y no al agua" },
            new ItemCatalogo { ID = 14, Value = "Bodega con contenidos vulnerables al agua (equipo eléctrico, electrónico, alimentos, cemento, papel, entre otros)" },
            new ItemCatalogo { ID = 15, Value = "Fábrica" },
            new ItemCatalogo { ID = 16, Value = "Tienda departamental, centro comercial, comercio y tienda en general" },
            new ItemCatalogo { ID = 17, Value = "Restaurante, Bar, Salón de Baile, Centro nocturno" },
            new ItemCatalogo { ID = 18, Value = "Bodega con contenidos no vulnerables al agua (plásticos, vidrio, llantas, entre otros)" },
            new ItemCatalogo { ID = 19, Value = "Bodega con contenidos mixtos, vulnerables y no al agua" },
            new ItemCatalogo { ID = 20, Value = "Bodega con contenidos vulnerables al agua (equipo eléctrico, electrónico, alimentos, cemento, papel, entre otros)" },
            new ItemCatalogo { ID = 21, Value = "Fábrica" },
            new ItemCatalogo { ID = 22, Value = "Gasolineras" },
            new ItemCatalogo { ID = 23, Value = "Antenas y torres de transmisión y recepción" },
            new ItemCatalogo { ID = 24, Value = "Albercas" },
            new ItemCatalogo { ID = 25, Value = "Anuncios y rótulos" },
            new ItemCatalogo { ID = 26, Value = "Caminos, andadores, calles, guarniciones y patios" },
            new ItemCatalogo { ID = 27, Value = "Tanques o silos" },
            new ItemCatalogo { ID = 28, Value = "Elementos decorativos de áreas exteriores" },
            new ItemCatalogo { ID = 29, Value = "Instalaciones y canchas deportivas" },
            new ItemCatalogo { ID = 30, Value = "Luminarias" },
            new ItemCatalogo { ID = 31, Value = "Muros de contención de concreto armado, bardas, rejas y mallas perimetrales (incluye puertas y portones)" },
            new ItemCatalogo { ID = 32, Value = "Palapas y pérgolas" },
            new ItemCatalogo { ID = 33, Value = "Sistemas de riego incluyendo tuberías" }
        };

        public string Nombre_Cartera { get; set; }
        public string Nombre_Empresa { get; set; }

        /// <summary>
        /// Kept as text, and nothing in this class parses or formats it, so the caller must supply
        /// it ready to print.
        /// </summary>
        public string Fecha_Corte { get; set; }


        /// <summary>
        /// Read-only text view of Registros_Valuables_Real, formatted with the N0 pattern, which
        /// adds the current culture's group separators and drops decimals. For example, 12345
        /// becomes 12,345 under an English culture. It has no setter, so assign the integer
        /// property instead.
        /// </summary>
        public string Registros_Valuables
        {
            get => Registros_Valuables_Real.ToString("N0");
        }


        /// <summary>
        /// Returns the catalogue text for a use ID from the list that Ramo selects. The lookup
        /// takes the first entry whose ID matches and reads its Value at once, with no fallback, so
        /// callers should pass only IDs in the selected list: 1 to 30 for SISMO, 1 to 33 otherwise.
        /// </summary>
        public string GetUso(int numero_uso)
        {
            if (Ramo == RAMO.SISMO) return Uso_SISMO.FirstOrDefault(i => i.ID == numero_uso).Value;
            else return Uso_HIDRO.FirstOrDefault(i => i.ID == numero_uso).Value;
        }

        /// <summary>
        /// Mutable public fields rather than properties, starting at 600 and 1000. Each instance
        /// has its own copy, and callers may change them before rendering.
        /// </summary>
        public int Heigth_Grafica = 600;
        public int Width_Grafica = 1000;

        /// <summary>
        /// Separate from the pair above, so changing one pair leaves the other at its own value.
        /// </summary>
        public int Heigth_GraficaEscenario = 600;
        public int Width_GraficaEscenario = 1000;


        /// <summary>
        /// The integer behind Registros_Valuables; this is the settable side of that pair.
        /// </summary>
        public int Registros_Valuables_Real { get; set; }

        /// <summary>
        /// These amounts are held as strings, so any currency or thousands formatting must happen
        /// before assignment. The banding methods below work from the numeric *_Real fields of
        /// their arguments, never from these strings.
        /// </summary>
        public string Suma_Asegurada_Total { get; set; }

        public string Suma_Asegurada { get; set; }

        public string Retencion { get; set; }

        public string Suma_Retencion { get; set; }

        /// <summary>
        /// Paired with Millar_Total_Prima. Both are plain strings with no link between them in this
        /// class, so the caller keeps them consistent.
        /// </summary>
        public string Total_Prima { get; set; }
        public string Millar_Total_Prima { get; set; }

        public string Retenida_Prima { get; set; }
        public string Millar_Retenida_Prima { get; set; }

        /// <summary>
        ///     Parámetro de errores a mostrar
        /// </summary>
        public Errores Errores { get; set; }


        /// <summary>
        /// A single Conceptos value, unlike OtrosConceptos, which holds a list.
        /// </summary>
        public Conceptos sumasAsegurables { get; set; }

        /// <summary>
        ///     Lista de otros conceptos a mostrar
        /// </summary>
        public List<Conceptos> OtrosConceptos { get; set; }

        /// <summary>
        ///     Grafica 1
        /// </summary>
        public Stream Grafica_1 { get; set; }

        /// <summary>
        ///     Grafica 2
        /// </summary>
        public Stream Grafica_2 { get; set; }

        /// <summary>
        ///     Grafica 3
        /// </summary>
        public Stream Grafica_3 { get; set; }

        /// <summary>
        /// Streams for chart images. The model only holds the references and never opens, rewinds
        /// or disposes them, so the caller owns their lifetime and read position.
        /// </summary>
        public Stream Grafica_EventoUbicaciones { get; set; }
        public Stream Grafica_EventoEstados { get; set; }

        /// <summary>
        /// Further chart streams, under the same ownership rule as those above.
        /// </summary>
        public Stream GraficaPML { get; set; }
        public Stream GraficaPML_P { get; set; }
        public Stream GraficaPML_PQ { get; set; }

        public List<PML_Globales> Pml { get; set; }
        public List<PML_Zona> Pml_zonas { get; set; }


        /// <summary>
        /// Splits the interval from min to max into equal-width bands labelled minRange to maxRange
        /// inclusive, and each band's max equals the next band's min. For minRange 1, maxRange 5,
        /// min 0 and max 100 it makes five bands of width 20: band 1 covers 0 to 20, band 2 covers
        /// 20 to 40, and so on up to band 5 covering 80 to 100. The banding methods in this class
        /// call getScales, not this one.
        /// </summary>
        List<Escalas> getScalesV1(int minRange, int maxRange, double min, double max)
        {
            var lstscales = new List<Escalas>();


            // Number of bands, counting both ends. If maxRange is below minRange this is zero or
            // negative, the loop below adds nothing, and the list comes back empty.
            var range = maxRange + 1 - minRange;


            // Width of each band, computed in double, so it is fractional when the span does not
            // divide evenly.
            var step = (max - min) / range;

            for (var i = 0; i < range; i++)
                lstscales.Add(new Escalas { range = i + minRange, min = min + step * i, max = min + step * (i + 1) });

            return lstscales;
        }


        /// <summary>
        /// Builds maxRange bands whose widths grow by 1, 2, 3 and so on units, so the upper bands
        /// cover more of the range. Index 0 holds a default Escalas so that band i sits at index i,
        /// and callers read indexes 1 to 5 only. minRange and min have no effect on the result: the
        /// first band starts at 1, and the last band ends exactly at max.
        /// </summary>
        List<Escalas> getScales(int minRange, int maxRange, double min, double max)
        {
            var lstscales = new List<Escalas> { new() };

            var range = 0;


            // Triangular number 1 + 2 + ... + maxRange, which is the total count of units the
            // bands share out; it is 15 when maxRange is 5.
            for (var i = 1; i <= maxRange; i++) range = range + i;

            // Size of one unit. With max 1500 and 15 units, step is 100, giving the bands 1 to
            // 100, 100 to 300, 300 to 600, 600 to 1000 and 1000 to 1500. If max is 0, every band
            // max is 0 and every min stays 1, so in the callers only the zero test matches any
            // row.
            var step = max / range;

            var prevmax = 0.0;

            // Reset so the loop can rebuild the running total band by band.
            range = 0;
            for (var i = 1; i <= maxRange; i++)
            {
                range = range + i;
                // The first band starts at 1 rather than 0 because prevmax is still 0. Each later
                // band starts at the previous band's max, so consecutive bands touch with no gap.
                lstscales.Add(new Escalas { range = i, min = prevmax == 0 ? 1 : prevmax, max = step * range });
                prevmax = step * range;
            }


            return lstscales;
        }

        /// <summary>
        /// Colours each state by SumaAsegurada_Real for the map. Rows equal to 0 get the first
        /// triple, and positive rows go into bands 1 to 5 from getScales. Band 1 is open at the
        /// bottom (any value above 0, including fractions below 1); bands 2 to 4 are half-open, min
        /// &lt;= value &lt; max; band 5 is open at the top. Each non-negative row lands in exactly
        /// one group, and a negative row matches no test and gets no entry.
        /// </summary>
        public List<Configuracion_Estado> Recupera_ConfiguracionSumaAsegurada(List<SumasAsegurables> sumas)
        {
            var lst_Configuracion_Estado = new List<Configuracion_Estado>();


            // Sorting into a new list leaves the caller's list untouched and puts the largest
            // amount last, where it sets the top of the scale. An empty list makes Last() throw
            // InvalidOperationException.
            sumas = sumas.OrderBy(i => i.SumaAsegurada_Real).ToList();
            // The two 0 arguments do not affect the bands; only 5 and the largest amount do.
            var escalas = getScales(0, 5, 0, sumas.Last().SumaAsegurada_Real);
            // Groups are appended in band order and each keeps the ascending sort, so the result
            // runs from the zero rows up to the largest amounts.
            var lstOrdenada = sumas.Where(i => i.SumaAsegurada_Real == 0).ToList();
            foreach (var estado in lstOrdenada)
                lst_Configuracion_Estado.Add(new Configuracion_Estado
                {
                    CLAVE = estado.Clave,
                    CVE_ENT = estado.CVE,
                    Color = new[] { 255, 255, 255 }
                });


            var escala = escalas[1];
            // Band 1 tests only value > 0, not its stored min of 1, so amounts between 0 and 1
            // still receive a colour.
            lstOrdenada = sumas.Where(i => i.SumaAsegurada_Real > 0 && i.SumaAsegurada_Real < escala.max).ToList();
            foreach (var estado in lstOrdenada)
                lst_Configuracion_Estado.Add(new Configuracion_Estado
                {
                    CLAVE = estado.Clave,
                    CVE_ENT = estado.CVE,
                    Color = new[] { 56, 167, 0 }
                });


            // The lower bound is inclusive and the upper exclusive, so a value on a boundary goes
            // to the higher band. With step 100, an amount of exactly 300 falls in band 3, not
            // band 2.
            escala = escalas[2];
            lstOrdenada = sumas.Where(i => i.SumaAsegurada_Real >= escala.min && i.SumaAsegurada_Real < escala.max)
                .ToList();
            foreach (var estado in lstOrdenada)
                lst_Configuracion_Estado.Add(new Configuracion_Estado
                {
                    CLAVE = estado.Clave,
                    CVE_ENT = estado.CVE,
                    Color = new[] { 182, 240, 95 }
                });

            escala = escalas[3];
            lstOrdenada = sumas.Where(i => i.SumaAsegurada_Real >= escala.min && i.SumaAsegurada_Real < escala.max)
                .ToList();
            foreach (var estado in lstOrdenada)
                lst_Configuracion_Estado.Add(new Configuracion_Estado
                {
                    CLAVE = estado.Clave,
                    CVE_ENT = estado.CVE,
                    Color = new[] { 250, 255, 11 }
                });


            escala = escalas[4];
            lstOrdenada = sumas.Where(i => i.SumaAsegurada_Real >= escala.min && i.SumaAsegurada_Real < escala.max)
                .ToList();
            foreach (var estado in lstOrdenada)
                lst_Configuracion_Estado.Add(new Configuracion_Estado
                {
                    CLAVE = estado.Clave,
                    CVE_ENT = estado.CVE,
                    Color = new[] { 255, 118, 0 }
                });


            escala = escalas[5];
            // Band 5 has no upper bound because the largest amount equals escalas[5].max, and a <
            // max test would drop it.
            lstOrdenada = sumas.Where(i => i.SumaAsegurada_Real >= escala.min).ToList();
            foreach (var estado in lstOrdenada)
                lst_Configuracion_Estado.Add(new Configuracion_Estado
                {
                    CLAVE = estado.Clave,
                    CVE_ENT = estado.CVE,
                    Color = new[] { 255, 0, 0 }
                });


            // The count equals the number of non-negative rows in the input.
            return lst_Configuracion_Estado;
        }

        /// <summary>
        /// Same banding as Recupera_ConfiguracionSumaAsegurada, but driven by SumaRetenida_Real.
        /// Its thresholds and triples must stay identical to GetEscalasSumaRenida for the map to
        /// match its legend.
        /// </summary>
        public List<Configuracion_Estado> Recupera_ConfiguracionSumaRetenida(List<SumasAsegurables> sumas)
        {
            var lst_Configuracion_Estado = new List<Configuracion_Estado>();


            // Sorted on SumaRetenida_Real, so this scale tops out at the largest value of that
            // field, independent of the SumaAsegurada_Real scale.
            sumas = sumas.OrderBy(i => i.SumaRetenida_Real).ToList();
            var escalas = getScales(0, 5, 0, sumas.Last().SumaRetenida_Real);
            var lstOrdenada = sumas.Where(i => i.SumaRetenida_Real == 0).ToList();
            foreach (var estado in lstOrdenada)
                lst_Configuracion_Estado.Add(new Configuracion_Estado
                {
                    CLAVE = estado.Clave,
                    CVE_ENT = estado.CVE,
                    Color = new[] { 255, 255, 255 }
                });

            var escala = escalas[1];
            lstOrdenada = sumas.Where(i => i.SumaRetenida_Real > 0 && i.SumaRetenida_Real < escala.max).ToList();
            foreach (var estado in lstOrdenada)
                lst_Configuracion_Estado.Add(new Configuracion_Estado
                {
                    CLAVE = estado.Clave,
                    CVE_ENT = estado.CVE,
                    Color = new[] { 56, 167, 0 }
                });

            escala = escalas[2];
            lstOrdenada = sumas.Where(i => i.SumaRetenida_Real >= escala.min && i.SumaRetenida_Real < escala.max)
                .ToList();
            foreach (var estado in lstOrdenada)
                lst_Configuracion_Estado.Add(new Configuracion_Estado
                {
                    CLAVE = estado.Clave,
                    CVE_ENT = estado.CVE,
                    Color = new[] { 182, 240, 95 }
                });

            escala = escalas[3];
            lstOrdenada = sumas.Where(i => i.SumaRetenida_Real >= escala.min && i.SumaRetenida_Real < escala.max)
                .ToList();
            foreach (var estado in lstOrdenada)
                lst_Configuracion_Estado.Add(new Configuracion_Estado
                {
                    CLAVE = estado.Clave,
                    CVE_ENT = estado.CVE,
                    Color = new[] { 250, 255, 11 }
                });


            escala = escalas[4];
            lstOrdenada = sumas.Where(i => i.SumaRetenida_Real >= escala.min && i.SumaRetenida_Real < escala.max)
                .ToList();
            foreach (var estado in lstOrdenada)
                lst_Configuracion_Estado.Add(new Configuracion_Estado
                {
                    CLAVE = estado.Clave,
                    CVE_ENT = estado.CVE,
                    Color = new[] { 255, 118, 0 }
                });


            escala = escalas[5];
            lstOrdenada = sumas.Where(i => i.SumaRetenida_Real >= escala.min).ToList();
            foreach (var estado in lstOrdenada)
                lst_Configuracion_Estado.Add(new Configuracion_Estado
                {
                    CLAVE = estado.Clave,
                    CVE_ENT = estado.CVE,
                    Color = new[] { 255, 0, 0 }
                });


            return lst_Configuracion_Estado;
        }

        /// <summary>
        /// Same banding again, keyed on PR_R_Real; its legend counterpart is
        /// GetEscalasPrimaRetenida.
        /// </summary>
        public List<Configuracion_Estado> Recupera_ConfiguracionPrimaRetenida(List<SumasAsegurables> sumas)
        {
            var lst_Configuracion_Estado = new List<Configuracion_Estado>();


            sumas = sumas.OrderBy(i => i.PR_R_Real).ToList();
            // If the largest PR_R_Real is 0, all band maxima are 0, so every zero row goes to the
            // first group and no other group gets any row.
            var escalas = getScales(0, 5, 0, sumas.Last().PR_R_Real);
            var lstOrdenada = sumas.Where(i => i.PR_R_Real == 0).ToList();
            foreach (var estado in lstOrdenada)
                lst_Configuracion_Estado.Add(new Configuracion_Estado
                {
                    CLAVE = estado.Clave,
                    CVE_ENT = estado.CVE,
                    Color = new[] { 255, 255, 255 }
                });

            var escala = escalas[1];
            lstOrdenada = sumas.Where(i => i.PR_R_Real > 0 && i.PR_R_Real < escala.max).ToList();
            foreach (var estado in lstOrdenada)
                lst_Configuracion_Estado.Add(new Configuracion_Estado
                {
                    CLAVE = estado.Clave,
                    CVE_ENT = estado.CVE,
                    Color = new[] { 56, 167, 0 }
                });


            escala = escalas[2];
            lstOrdenada = sumas.Where(i => i.PR_R_Real >= escala.min && i.PR_R_Real < escala.max).ToList();
            foreach (var estado in lstOrdenada)
                lst_Configuracion_Estado.Add(new Configuracion_Estado
                {
                    CLAVE = estado.Clave,
                    CVE_ENT = estado.CVE,
                    Color = new[] { 182, 240, 95 }
                });

            escala = escalas[3];
            lstOrdenada = sumas.Where(i => i.PR_R_Real >= escala.min && i.PR_R_Real < escala.max).ToList();
            foreach (var estado in lstOrdenada)
                lst_Configuracion_Estado.Add(new Configuracion_Estado
                {
                    CLAVE = estado.Clave,
                    CVE_ENT = estado.CVE,
                    Color = new[] { 250, 255, 11 }
                });


            escala = escalas[4];
            lstOrdenada = sumas.Where(i => i.PR_R_Real >= escala.min && i.PR_R_Real < escala.max).ToList();
            foreach (var estado in lstOrdenada)
                lst_Configuracion_Estado.Add(new Configuracion_Estado
                {
                    CLAVE = estado.Clave,
                    CVE_ENT = estado.CVE,
                    Color = new[] { 255, 118, 0 }
                });


            escala = escalas[5];
            lstOrdenada = sumas.Where(i => i.PR_R_Real >= escala.min).ToList();
            foreach (var estado in lstOrdenada)
                lst_Configuracion_Estado.Add(new Configuracion_Estado
                {
                    CLAVE = estado.Clave,
                    CVE_ENT = estado.CVE,
                    Color = new[] { 255, 0, 0 }
                });


            return lst_Configuracion_Estado;
        }

        /// <summary>
        /// Builds the legend for the SumaAsegurada_Real map. It adds one entry per band 1 to 5,
        /// each with a min - max label and the triple that Recupera_ConfiguracionSumaAsegurada uses
        /// for that band, and no entry for the zero group. The C0 format takes its symbol, grouping
        /// and whole-unit rounding from the current culture. With a largest amount of 1500 the
        /// labels read $1 - $100, $100 - $300 and so on up to $1,000 - $1,500 in a dollar culture.
        /// </summary>
        public List<Escalas> GetEscalasSumaAsegurada(List<SumasAsegurables> sumas)
        {
            var lst_Escalas = new List<Escalas>();


            sumas = sumas.OrderBy(i => i.SumaAsegurada_Real).ToList();
            var escalas = getScales(0, 5, 0, sumas.Last().SumaAsegurada_Real);

            // The first label is fixed to start at 1, matching the min that getScales gives band
            // 1, though the map also gives this triple to amounts between 0 and 1.
            lst_Escalas.Add(new Escalas
            {
                Leyenda = 1.ToString("C0") + " - " + escalas[1].max.ToString("C0"),
                Color = new[] { 56, 167, 0 }
            });

            // Adjacent labels share a boundary value because each band's min is the previous
            // band's max. C0 rounds both ends, so small ranges can print the same figure twice;
            // with a largest amount of 15, band 1 reads 1 - 1.
            lst_Escalas.Add(new Escalas
            {
                Leyenda = escalas[2].min.ToString("C0") + " - " + escalas[2].max.ToString("C0"),
                Color = new[] { 182, 240, 95 }
            });

            lst_Escalas.Add(new Escalas
            {
                Leyenda = escalas[3].min.ToString("C0") + " - " + escalas[3].max.ToString("C0"),
                Color = new[] { 250, 255, 11 }
            });

            lst_Escalas.Add(new Escalas
            {
                Leyenda = escalas[4].min.ToString("C0") + " - " + escalas[4].max.ToString("C0"),
                Color = new[] { 255, 118, 0 }
            });

            // Band 5's max is the largest amount itself, so the last label ends at the top value.
            lst_Escalas.Add(new Escalas
            {
                Leyenda = escalas[5].min.ToString("C0") + " - " + escalas[5].max.ToString("C0"),
                Color = new[] { 255, 0, 0 }
            });


            return lst_Escalas;
        }


        /// <summary>
        /// Legend for the SumaRetenida_Real map, built from the same field so that its bands match
        /// Recupera_ConfiguracionSumaRetenida.
        /// </summary>
        public List<Escalas> GetEscalasSumaRenida(List<SumasAsegurables> sumas)
        {
            var lst_Escalas = new List<Escalas>();


            sumas = sumas.OrderBy(i => i.SumaRetenida_Real).ToList();
            // An empty list throws at Last() before any entry is added, as in the map methods.
            var escalas = getScales(0, 5, 0, sumas.Last().SumaRetenida_Real);

            lst_Escalas.Add(new Escalas
            {
                Leyenda = 1.ToString("C0") + " - " + escalas[1].max.ToString("C0"),
                Color = new[] { 56, 167, 0 }
            });

            lst_Escalas.Add(new Escalas
            {
                Leyenda = escalas[2].min.ToString("C0") + " - " + escalas[2].max.ToString("C0"),
                Color = new[] { 182, 240, 95 }
            });

            lst_Escalas.Add(new Escalas
            {
                Leyenda = escalas[3].min.ToString("C0") + " - " + escalas[3].max.ToString("C0"),
                Color = new[] { 250, 255, 11 }
            });

            lst_Escalas.Add(new Escalas
            {
                Leyenda = escalas[4].min.ToString("C0") + " - " + escalas[4].max.ToString("C0"),
                Color = new[] { 255, 118, 0 }
            });

            lst_Escalas.Add(new Escalas
            {
                Leyenda = escalas[5].min.ToString("C0") + " - " + escalas[5].max.ToString("C0"),
                Color = new[] { 255, 0, 0 }
            });


            return lst_Escalas;
        }


        /// <summary>
        /// Legend for the PR_R_Real map, paired with Recupera_ConfiguracionPrimaRetenida.
        /// </summary>
        public List<Escalas> GetEscalasPrimaRetenida(List<SumasAsegurables> sumas)
        {
            var lst_Escalas = new List<Escalas>();


            sumas = sumas.OrderBy(i => i.PR_R_Real).ToList();
            var escalas = getScales(0, 5, 0, sumas.Last().PR_R_Real);

            lst_Escalas.Add(new Escalas
            {
                Leyenda = 1.ToString("C0") + " - " + escalas[1].max.ToString("C0"),
                Color = new[] { 56, 167, 0 }
            });

            lst_Escalas.Add(new Escalas
            {
                Leyenda = escalas[2].min.ToString("C0") + " - " + escalas[2].max.ToString("C0"),
                Color = new[] { 182, 240, 95 }
            });

            lst_Escalas.Add(new Escalas
            {
                Leyenda = escalas[3].min.ToString("C0") + " - " + escalas[3].max.ToString("C0"),
                Color = new[] { 250, 255, 11 }
            });

            lst_Escalas.Add(new Escalas
            {
                Leyenda = escalas[4].min.ToString("C0") + " - " + escalas[4].max.ToString("C0"),
                Color = new[] { 255, 118, 0 }
            });

            lst_Escalas.Add(new Escalas
            {
                Leyenda = escalas[5].min.ToString("C0") + " - " + escalas[5].max.ToString("C0"),
                Color = new[] { 255, 0, 0 }
            });


            return lst_Escalas;
        }


        /// <summary>
        /// Colours each ResultadoEstado by ValorPerdidaRetanidaReal, with the same five bands and
        /// triples as the other map methods. Unlike them, CLAVE is taken from ZAGR rather than
        /// Clave, while CVE_ENT still comes from CVE.
        /// </summary>
        public List<Configuracion_Estado> Recupera_ConfiguracionPerdidas(List<ResultadoEstado> sumas)
        {
            var lst_Configuracion_Estado = new List<Configuracion_Estado>();


            sumas = sumas.OrderBy(i => i.ValorPerdidaRetanidaReal).ToList();
            // The bands are scaled to the largest loss in this list only, so maps built from
            // different lists do not share a common scale.
            var escalas = getScales(0, 5, 0, sumas.Last().ValorPerdidaRetanidaReal);
            var lstOrdenada = sumas.Where(i => i.ValorPerdidaRetanidaReal == 0).ToList();
            foreach (var estado in lstOrdenada)
                lst_Configuracion_Estado.Add(new Configuracion_Estado
                {
                    CLAVE = estado.ZAGR,
                    CVE_ENT = estado.CVE,
                    Color = new[] { 255, 255, 255 }
                });

            var escala = escalas[1];
            lstOrdenada = sumas.Where(i => i.ValorPerdidaRetanidaReal > 0 && i.ValorPerdidaRetanidaReal < escala.max)
                .ToList();
            foreach (var estado in lstOrdenada)
                lst_Configuracion_Estado.Add(new Configuracion_Estado
                {
                    CLAVE = estado.ZAGR,
                    CVE_ENT = estado.CVE,
                    Color = new[] { 56, 167, 0 }
                });


            escala = escalas[2];
            lstOrdenada = sumas.Where(i => i.ValorPerdidaRetanidaReal >= escala.min &&
                                           i.ValorPerdidaRetanidaReal < escala.max).ToList();
            foreach (var estado in lstOrdenada)
                lst_Configuracion_Estado.Add(new Configuracion_Estado
                {
                    CLAVE = estado.ZAGR,
                    CVE_ENT = estado.CVE,
                    Color = new[] { 182, 240, 95 }
                });

            escala = escalas[3];
            lstOrdenada = sumas.Where(i => i.ValorPerdidaRetanidaReal >= escala.min &&
                                           i.ValorPerdidaRetanidaReal < escala.max).ToList();
            foreach (var estado in lstOrdenada)
                lst_Configuracion_Estado.Add(new Configuracion_Estado
                {
                    CLAVE = estado.ZAGR,
                    CVE_ENT = estado.CVE,
                    Color = new[] { 250, 255, 11 }
                });


            escala = escalas[4];
            lstOrdenada = sumas.Where(i => i.ValorPerdidaRetanidaReal >= escala.min &&
                                           i.ValorPerdidaRetanidaReal < escala.max).ToList();
            foreach (var estado in lstOrdenada)
                lst_Configuracion_Estado.Add(new Configuracion_Estado
                {
                    CLAVE = estado.ZAGR,
                    CVE_ENT = estado.CVE,
                    Color = new[] { 255, 118, 0 }
                });


            escala = escalas[5];
            lstOrdenada = sumas.Where(i => i.ValorPerdidaRetanidaReal >= escala.min).ToList();
            foreach (var estado in lstOrdenada)
                lst_Configuracion_Estado.Add(new Configuracion_Estado
                {
                    CLAVE = estado.ZAGR,
                    CVE_ENT = estado.CVE,
                    Color = new[] { 255, 0, 0 }
                });


            return lst_Configuracion_Estado;
        }


        /// <summary>
        /// Legend for Recupera_ConfiguracionPerdidas, rebuilt from the same field so that both
        /// compute identical bands when given the same list.
        /// </summary>
        public List<Escalas> GetEscalasPerdida(List<ResultadoEstado> sumas)
        {
            var lst_Escalas = new List<Escalas>();


            sumas = sumas.OrderBy(i => i.ValorPerdidaRetanidaReal).ToList();
            var escalas = getScales(0, 5, 0, sumas.Last().ValorPerdidaRetanidaReal);

            lst_Escalas.Add(new Escalas
            {
                Leyenda = 1.ToString("C0") + " - " + escalas[1].max.ToString("C0"),
                Color = new[] { 56, 167, 0 }
            });

            lst_Escalas.Add(new Escalas
            {
                Leyenda = escalas[2].min.ToString("C0") + " - " + escalas[2].max.ToString("C0"),
                Color = new[] { 182, 240, 95 }
            });

            lst_Escalas.Add(new Escalas
            {
                Leyenda = escalas[3].min.ToString("C0") + " - " + escalas[3].max.ToString("C0"),
                Color = new[] { 250, 255, 11 }
            });

            lst_Escalas.Add(new Escalas
            {
                Leyenda = escalas[4].min.ToString("C0") + " - " + escalas[4].max.ToString("C0"),
                Color = new[] { 255, 118, 0 }
            });

            lst_Escalas.Add(new Escalas
            {
                Leyenda = escalas[5].min.ToString("C0") + " - " + escalas[5].max.ToString("C0"),
                Color = new[] { 255, 0, 0 }
            });


            return lst_Escalas;
        }


        /// <summary>
        /// Set by the caller; unlike the banded map data, no method in this class computes it.
        /// </summary>
        public DesviacionEstandard desviacion { get; set; }


        /// <summary>
        ///     Listado de los 10 estados con mayor desviacion estandard en la agregación 5 (A nivel estado)
        /// </summary>
        public Top top { get; set; }

        /// <summary>
        ///     Listado de los 10 estados con mayor desviacion estandard en la agregación 3 (A nivel municipio)
        /// </summary>
        public Top topIncisos { get; set; }
    }
}
