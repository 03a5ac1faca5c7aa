/*
 * Maps integer codes to fixed Spanish display labels for the answers on an inspection form. Each
 * code list is held in its own private static dictionary, and each dictionary has one public
 * static method that returns the label for a code. Every method works the same way: it scans its
 * own table with LINQ FirstOrDefault for the pair whose key equals the argument and returns that
 * pair's Value. When no key matches, FirstOrDefault yields the default KeyValuePair, whose Value
 * is null, so an unknown code comes back as null instead of throwing. The tables share no state,
 * and no code in the class changes them after static initialization.
 */
using System.Collections.Generic;
using System.Linq;
namespace NorroRo.Common
{
    /// <summary>
    /// Every member is static and there is no instance state, so callers use the class only through
    /// its static methods. All the dictionaries are built by static field initializers the first
    /// time any member is touched. Each initializer calls Add once per entry, so a key written
    /// twice in any table would throw ArgumentException at that point. That would surface as a
    /// TypeInitializationException on the first call to any method, not only the one whose table
    /// holds the repeated key.
    /// </summary>
    public class Catalogos_Inspeccion
    {
        /// <summary>
        /// Only codes 1 and 2 exist here. Unlike most tables in the class there is no 0 entry, so a
        /// caller passing 0 gets null, not the "---" placeholder.
        /// </summary>
        private static Dictionary<int, string> _C3 = new Dictionary<int, string>
        {
            { 1, "Habitado" },
            { 2, "Abandonado" }
        };

        /// <summary>
        /// FirstOrDefault walks the pairs one at a time instead of using the dictionary's hash
        /// lookup, so the cost grows with the size of the table. Trace: GetC3(2) matches the second
        /// pair and returns its label; GetC3(3) matches nothing and returns null.
        /// </summary>
        public static string GetC3(int value)
        {
            return _C3.FirstOrDefault(i => i.Key == value).Value;
        }


        /// <summary>
        /// Ten codes, 1 to 10, each stored as a label and a gradient range joined by " | " in one
        /// string. The class never splits that string, so a caller that wants only the label has to
        /// split it. There is no code 0 here either.
        /// </summary>
        private static Dictionary<int, string> _C4 = new Dictionary<int, string>
        {
            { 1, "Plano | 0% a 0.2% Gradiente" },
            { 2, "Nivel | 0.2% a 0.5% Gradiente" },
            { 3, "Cercano al nivel | 0.5% a 1% Gradiente" },
            { 4, "Muy ligeramente inclinado | 1% a 2% Gradiente" },
            { 5, "Ligeramente inclinado | 2% a 5% Gradiente" },
            { 6, "Inclinado | 5% a 10% Gradiente" },
            { 7, "Fuertemente inclinado | 10% a 15% Gradiente" },
            { 8, "Moderadamente escarpado | 15% a 30% Gradiente" },
            { 9, "Escarpado | 30% a 60% Gradiente" },
            { 10, "Muy escarpado | >60% Gradiente" }
        };

        /// <summary>
        /// Example: GetC4(5) returns the whole string for the 2% to 5% band, separator included.
        /// GetC4(0) and GetC4(11) both fall outside the keys and return null.
        /// </summary>
        public static string GetC4(int value)
        {
            return _C4.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Code 0 maps to the "---" placeholder that most tables here share, so a zero argument
        /// yields a visible string rather than null. Codes 1 to 5 are the firmness grades in rising
        /// order.
        /// </summary>
        private static Dictionary<int, string> _C5 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Muy blando" },
            { 2, "Blando" },
            { 3, "Blando-firme" },
            { 4, "Firme" },
            { 5, "Muy firme" }
        };
        /// <summary>
        /// Negative codes have no entry and return null, and so does any code above 5.
        /// </summary>
        public static string GetC5(int value)
        {
            return _C5.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Each shape label carries its short letter in parentheses inside the string. No other
        /// field holds that letter, so it exists only as part of the text.
        /// </summary>
        private static Dictionary<int, string> _C6 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Plano (S)" },
            { 2, "Convexo (V)" },
            { 3, "Cóncavo (C)" },
            { 4, "Complejo (Irregular)" },
            { 5, "Otro" }
        };

        /// <summary>
        /// Example: GetC6(3) returns the concave label with "(C)" attached; GetC6(6) is past the
        /// last key and returns null.
        /// </summary>
        public static string GetC6(int value)
        {
            return _C6.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Codes 1 and 2 pack a label and a list of examples after " | ". Code 3's text ends with a
        /// prompt word, but nothing in this class stores an answer typed in response to it.
        /// </summary>
        private static Dictionary<int, string> _C7 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Superficial  | Zapatas aisladas, corridas, losa o cajón de cimentación, otro." },
            { 2, "Profunda | Pilas, pilotes, otro." },
            { 3, "Mixta | Especifique" }
        };

        /// <summary>
        /// Returns the full stored string, including the separator and the examples; codes outside
        /// 0 to 3 give null.
        /// </summary>
        public static string GetC7(int value)
        {
            return _C7.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Codes 0 to 4. Code 4 is a catch-all label, and there is no free-text value linked to it
        /// anywhere in this class.
        /// </summary>
        private static Dictionary<int, string> _C8 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Concreto reforzado" },
            { 2, "Acero estructural" },
            { 3, "Piedra natural" },
            { 4, "Otro" }
        };

        /// <summary>
        /// Example: GetC8(2) returns the structural steel label, and GetC8(5) returns null.
        /// </summary>
        public static string GetC8(int value)
        {
            return _C8.FirstOrDefault(i => i.Key == value).Value;
        }


        /// <summary>
        /// The entries are listed with 2 before 1. That order does not affect lookup, because the
        /// keys are unique and matching is by key equality. Code 1 gives "SI" and code 2 gives
        /// "NO". There is no code 0.
        /// </summary>
        private static Dictionary<int, string> _C9 = new Dictionary<int, string>
        {
            { 2, "NO" },
            { 1, "SI" }
        };

        /// <summary>
        /// GetC9(0) returns null rather than "---", unlike most getters here, so a caller that
        /// formats the result for display has to handle null for an unset answer.
        /// </summary>
        public static string GetC9(int value)
        {
            return _C9.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Eleven entries, 0 to 10, with "---" at 0. Each label is returned exactly as written,
        /// including its capitalization.
        /// </summary>
        private static Dictionary<int, string> _C10 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Sistema estructural" },
            { 2, "Golpeteo" },
            { 3, "Separación entre edificios" },
            { 4, "Suceptible a golpeteo" },
            { 5, "No. Niveles sobre terreno" },
            { 6, "No. Niveles subterráneos" },
            { 7, "Irregularidad en planta" },
            { 8, "irregularidad en altura" },
            { 9, "Sistema de piso" },
            { 10, "Presenta daños" }
        };

        /// <summary>
        /// Example: GetC10(10) compares against all eleven pairs before it matches the last one,
        /// which is the worst case for this table.
        /// </summary>
        public static string GetC10(int value)
        {
            return _C10.FirstOrDefault(i => i.Key == value).Value;
        }


        /// <summary>
        /// Codes 1 to 3 run from no separation up to a separation at or above the required amount.
        /// </summary>
        private static Dictionary<int, string> _C11 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Sin separación" },
            { 2, "Menor a reglamentariol" },
            { 3, "Mayor o igual a reglamentario" }
        };

        /// <summary>
        /// Example: GetC11(1) returns the no-separation label; GetC11(4) returns null.
        /// </summary>
        public static string GetC11(int value)
        {
            return _C11.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Codes 2 to 4 all begin with "Si." and differ only in how the neighbouring heights
        /// compare, so a caller can treat any code from 2 to 4 as a yes answer.
        /// </summary>
        private static Dictionary<int, string> _C12 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "No" },
            { 2, "Si. Con edificios de menor altura" },
            { 3, "Si. Con edificios igual o de mayor altura" },
            { 4, "Si. Con edificios de menor y mayor altura" }
        };
        /// <summary>
        /// Example: GetC12(4) returns the mixed-height label; GetC12(5) returns null.
        /// </summary>
        public static string GetC12(int value)
        {
            return _C12.FirstOrDefault(i => i.Key == value).Value;
        }


        /// <summary>
        /// Three answers follow 0: none present, present in a separate body, and present and built
        /// into the main structure.
        /// </summary>
        private static Dictionary<int, string> _C13 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "No hay." },
            { 2, "Si hay pero en un cuerpo independiente." },
            { 3, "Si hay y están integradas a la estructura principal." }
        };

        /// <summary>
        /// Example: GetC13(2) returns the separate-body label; a negative code returns null.
        /// </summary>
        public static string GetC13(int value)
        {
            return _C13.FirstOrDefault(i => i.Key == value).Value;
        }


        /// <summary>
        /// Codes 2 to 7 are single letters or a plus sign that stand for plan outlines. The string
        /// is the only output, so the caller receives those one-character labels exactly as stored.
        /// </summary>
        private static Dictionary<int, string> _C26 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Cuadrada" },
            { 2, "I" },
            { 3, "Y" },
            { 4, "T" },
            { 5, "L" },
            { 6, "X" },
            { 7, "+"  },
            { 8, "Otro" }
        };

        /// <summary>
        /// Example: GetC26(7) returns "+", and GetC26(9) returns null because 8 is the last key.
        /// </summary>
        public static string GetC26(int value)
        {
            return _C26.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Three grades follow 0. Codes 1 and 2 each pair a word with a percentage criterion after
        /// " | ".
        /// </summary>
        private static Dictionary<int, string> _C27 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Nula | Aberturas en planta > 20 % (área o longitud)" },
            { 2, "Poca | Longitud entrantes/salientes > 20 %" },
            { 3, "Mucha | Geometria irregular en planta" }
        };
        /// <summary>
        /// Example: GetC27(3) returns the irregular-geometry label with its separator.
        /// </summary>
        public static string GetC27(int value)
        {
            return _C27.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// This table is kept apart from _C27 and has its own getter. Codes 2 to 4 name asymmetry
        /// cases A, B and C, and the class does not define those letters further.
        /// </summary>
        private static Dictionary<int, string> _C27_5 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Centro de rigidez y masa coincidencia" },
            { 2, "Asimetría caso A" },
            { 3, "Asimetría caso B" },
            { 4, "Asimetría caso C" }
        };

        /// <summary>
        /// Example: GetC27_5(1) returns the coincidence label; GetC27_5(5) returns null.
        /// </summary>
        public static string GetC27_5(int value)
        {
            return _C27_5.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Eight condition labels follow 0. Some end with a period and others do not, and each is
        /// returned exactly as written.
        /// </summary>
        private static Dictionary<int, string> _C28 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Planta baja débil" },
            { 2, "Marcos o muros no llegan a la cimentación" },
            { 3, "Columnas cortas" },
            { 4, "Reducción de la planta en pisos superiores." },
            { 5, "Apoyos a diferente nivel de desplante (edificio en laderas)" },
            { 6, "Más del 50% de las losas son inclinadas (rampas)." },
            { 7, "Sobrepeso: Grandes masas en pisos superiores." },
            { 8, "Arreglo irregular de ventanas en fachada." }
        };
        /// <summary>
        /// Example: GetC28(5) returns the label about supports at different levels; GetC28(9)
        /// returns null.
        /// </summary>
        public static string GetC28(int value)
        {
            return _C28.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// The largest table, with codes 0 to 24. Codes 13 to 24 form a grid nested in this order:
        /// light or heavy cover, then small, medium or large spans, then not stiffened or
        /// stiffened. The code equals 13 + 6×cover + 2×span + stiffened, where cover is 0 or 1,
        /// span is 0 to 2 and stiffened is 0 or 1. Example: heavy cover, medium spans, stiffened
        /// gives 13 + 6 + 2 + 1 = 22.
        /// </summary>
        private static Dictionary<int, string> _C33 = new Dictionary<int, string>
        {
            {  0, "---"},
            {  1, "Muros de carga de mampostería" },
            {  2, "Marco de concreto" },
            {  3, "Marcos y muros de concreto" },
            {  4, "Marco de concreto contraventeado." },
            {  5, "Columnas y losas planas de concreto" },
            {  6, "Columnas y losas planas de concreto con muros." },
            {  7, "Columnas y losas planas de concreto con contraventeo." },
            {  8, "Muros y losas planas de concreto." },
            {  9, "Marcos de acero." },
            { 10, "Marcos de acero contraventeado." },
            { 11, "Marcos de acero con muros de concreto." },
            { 12, "Estructura prefabricada de concreto." },
            { 13, "Industrial con cubierta ligera con claros pequeños no rigidizada." },
            { 14, "Industrial con cubierta ligera con claros pequeños rigidizada." },
            { 15, "Industrial con cubierta ligera con claros medianos no rigidizada." },
            { 16, "Industrial con cubierta ligera con claros medianos rigidizada." },
            { 17, "Industrial con cubierta ligera con claros grandes no rigizada." },
            { 18, "Industrial con cubierta ligera con claros grande rigidizada." },
            { 19, "Industrial con cubierta pesada con claros pequeños no rigidizada." },
            { 20, "Industrial con cubierta pesada con claros pequeños rigidizada." },
            { 21, "Industrial con cubierta pesada con claros medianos no rigidizada." },
            { 22, "Industrial con cubierta pesada con claros medianos rigidizada." },
            { 23, "Industrial con cubierta pesada con claros grandes no rigidizada ." },
            { 24, "Industrial con cubierta pesada con claros grandes rigidizada." }
        };

        /// <summary>
        /// The scan is linear, so GetC33(24) compares against all 25 keys before it returns. No
        /// method here builds a code from the grid, so the formula above holds only while the
        /// entries stay in that order.
        /// </summary>
        public static string GetC33(int value)
        {
            return _C33.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Codes 1 to 4 move from heavy cover to light cover with engineered design, with
        /// increasing design rigour.
        /// </summary>
        private static Dictionary<int, string> _C34 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Cubierta pesada." },
            { 2, "Cubierta ligera sin diseño estructural o artesanal." },
            { 3, "Cubierta ligera con diseño genérico." },
            { 4, "Cubierta ligera con diseño de ingeniería. Hay memoria de cálculo basada en un código de construcción." }
        };
        /// <summary>
        /// Code 4 returns the longest string in this table, two sentences held in one value.
        /// </summary>
        public static string GetC34(int value)
        {
            return _C34.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Codes 2 and 3 split inclined roofs at about 30 degrees. That threshold exists only in
        /// the label text, and nothing here turns an angle into a code.
        /// </summary>
        private static Dictionary<int, string> _C35 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Horizontal." },
            { 2, "Inclinada con pendiente media, si es aproximadamente menor que 30 grados." },
            { 3, "Inclinada con pendiente alta, si es aproximadamente mayor que 30 grados." },
            { 4, "Forma de sierra." },
            { 5, "Forma curva." }
        };

        /// <summary>
        /// Example: GetC35(5) returns the curved-form label; GetC35(6) returns null.
        /// </summary>
        public static string GetC35(int value)
        {
            return _C35.FirstOrDefault(i => i.Key == value).Value;
        }


        /// <summary>
        /// Size bands split at 0.5 and 1.5 m2. As in _C35, the limits are text only, so a caller
        /// with a measured area picks the code itself; for example, 1.0 m2 falls in code 2.
        /// </summary>
        private static Dictionary<int, string> _C39 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Chicos, menores a 0.5 m2" },
            { 2, "Medianos, entre 0.5 y 1.5 m2." },
            { 3, "Grandes, mayores a 1.5 m2." }
        };
        /// <summary>
        /// Example: GetC39(3) returns the large-size label; GetC39(4) returns null.
        /// </summary>
        public static string GetC39(int value)
        {
            return _C39.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Three vulnerability grades, low to high, at codes 1 to 3.
        /// </summary>
        private static Dictionary<int, string> _C40 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Baja vulnerabilidad." },
            { 2, "Mediana vulnerabilidad." },
            { 3, "Alta vulnerabildiad." }
        };

        /// <summary>
        /// Example: GetC40(3) returns the high grade; GetC40(4) has no entry and returns null.
        /// </summary>
        public static string GetC40(int value)
        {
            return _C40.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Unlike _C40, code 1 here means none are present, which moves the low, medium and high
        /// grades to 2, 3 and 4. The same grade therefore has a different code in the two tables.
        /// </summary>
        private static Dictionary<int, string> _C41 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Sin Domos" },
            { 2, "Baja vulnerabilidad" },
            { 3, "Mediana vulnerabilidad" },
            { 4, "Alta vulnerabilidad" }
        };

        /// <summary>
        /// Example: GetC41(4) returns the high grade, which _C40 keeps at code 3.
        /// </summary>
        public static string GetC41(int value)
        {
            return _C41.FirstOrDefault(i => i.Key == value).Value;
        }


        /// <summary>
        /// Three support design levels follow 0, from artisanal to specific design.
        /// </summary>
        private static Dictionary<int, string> _C42 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Soporte artesanal sin diseño estructural." },
            { 2, "Soporte con diseño genérico." },
            { 3, "Soporte con diseño específico." }
        };

        /// <summary>
        /// Example: GetC42(1) returns the artisanal-support label; GetC42(4) returns null.
        /// </summary>
        public static string GetC42(int value)
        {
            return _C42.FirstOrDefault(i => i.Key == value).Value;
        }


        /// <summary>
        /// Percentage bands split at 30 and 60. Example: 45% maps to code 2.
        /// </summary>
        private static Dictionary<int, string> _C43 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Porcentaje Bajo, menor al 30%" },
            { 2, "Porcentaje Medio, entre 30 y 60%" },
            { 3, "Porcentaje Alto, mayor al 60%" }
        };

        /// <summary>
        /// Example: GetC43(3) returns the above-60% label.
        /// </summary>
        public static string GetC43(int value)
        {
            return _C43.FirstOrDefault(i => i.Key == value).Value;
        }



        /// <summary>
        /// Unlike _C43, code 1 is an explicit 0% band and the splits are at 10 and 25. So 45% is
        /// code 4 here but code 2 in _C43.
        /// </summary>
        private static Dictionary<int, string> _C44 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Porcentaje Nulo, 0%" },
            { 2, "Porcentaje Bajo, menor al 10%" },
            { 3, "Porcentaje Medio, entre 10 y 25%" },
            { 4, "Porcentaje Alto, mayor al 25%" }
        };
        /// <summary>
        /// Example: GetC44(1) returns the 0% label, not a placeholder.
        /// </summary>
        public static string GetC44(int value)
        {
            return _C44.FirstOrDefault(i => i.Key == value).Value;
        }


        /// <summary>
        /// Bands of exposed area on facades and roofs: 0%, under 20%, 20% to 50%, and over 50%, at
        /// codes 1 to 4.
        /// </summary>
        private static Dictionary<int, string> _C45 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "No tiene (0% del área expuesta en fachadas y techos)" },
            { 2, "Contiene estos materiales solo en algunas partes (menor al 20% del área expuesta en fachadas y techos)" },
            { 3, "Contiene estos materiales en muchas áreas (entre el 20% y 50% del área expuesta en fachadas y techos)" },
            { 4, "Presencia generalizada (mayor al 50% del área expuesta en fachadas y techos)" }
        };

        /// <summary>
        /// Example: GetC45(3) returns the 20% to 50% band; GetC45(5) returns null.
        /// </summary>
        public static string GetC45(int value)
        {
            return _C45.FirstOrDefault(i => i.Key == value).Value;
        }


        /// <summary>
        /// Four wall kinds follow 0. Code 4 means there is no wall.
        /// </summary>
        private static Dictionary<int, string> _C46 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Concreto reforzado con cimentación profunda" },
            { 2, "Concreto reforzado con cimentación superficial" },
            { 3, "Mampostería de piedra o tabique" },
            { 4, "Sin muro" }
        };
        /// <summary>
        /// Example: GetC46(2) returns the shallow-foundation concrete label.
        /// </summary>
        public static string GetC46(int value)
        {
            return _C46.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Eleven measures follow 0. The labels for codes 2 and 10 end with a space that is part of
        /// the returned value, so a caller comparing strings exactly must include it.
        /// </summary>
        private static Dictionary<int, string> _C47 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Reparacíon de daños" },
            { 2, "Recimentación " },
            { 3, "Reforzamiento de columnas: Encamisado concreto" },
            { 4, "Reforzamiento de columnas: Encamisado acero" },
            { 5, "Reforzamiento de Muros: malla y mortero" },
            { 6, "Contraventeo" },
            { 7, "Adición de muros concreto" },
            { 8, "Adición muros mampostería" },
            { 9, "Contrafuertes externos" },
            { 10, "Reforzamiento con Fibra carbono / sintéticos " },
            { 11, "Demolición de niveles superiores" }
        };

        /// <summary>
        /// Example: GetC47(11) scans all twelve pairs and returns the demolition label.
        /// </summary>
        public static string GetC47(int value)
        {
            return _C47.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// A three-step condition scale at codes 1 to 3.
        /// </summary>
        private static Dictionary<int, string> _C48 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Bueno" },
            { 2, "Regular" },
            { 3, "Malo" }
        };
        /// <summary>
        /// Example: GetC48(2) returns the middle grade.
        /// </summary>
        public static string GetC48(int value)
        {
            return _C48.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Four damage severities, from slight at 1 to total at 4.
        /// </summary>
        private static Dictionary<int, string> _C49 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Leve" },
            { 2, "Moderado" },
            { 3, "Grave" },
            { 4, "Total" }
        };
        /// <summary>
        /// Example: GetC49(4) returns the total-damage label; GetC49(5) returns null.
        /// </summary>
        public static string GetC49(int value)
        {
            return _C49.FirstOrDefault(i => i.Key == value).Value;
        }

        #region Sismos
        /// <summary>
        /// Material codes 0 to 6. _Sismo_07 and _Sismo_12 repeat the same content, but each getter
        /// reads only its own table, so editing one table does not change the others.
        /// </summary>
        private static Dictionary<int, string> _Sismo_01 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Concreto"                 },
            { 2, "Acero" },
            { 3, "Concreto" },
            { 4, "Prefabricado" },
            { 5, "Madera" },
            { 6, "Otro (Texto)" }
        };
        /// <summary>
        /// Uses the same lookup as the C getters: a linear scan by key, with null for any code
        /// outside 0 to 6.
        /// </summary>
        public static string Sismo_01(int value)
        {
            return _Sismo_01.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Section shape codes 0 to 8. _Sismo_08 and _Sismo_13 repeat this content as separate
        /// copies.
        /// </summary>
        private static Dictionary<int, string> _Sismo_02 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Rectangular" },
            { 2, "Circular" },
            { 3, "Tubo Circular" },
            { 4, "Sección H" },
            { 5, "Sección I" },
            { 6, "Cajón" },
            { 7, "Sección L" },
            { 8, "Armadura" }
        };
        /// <summary>
        /// Example: Sismo_02(6) returns the box-section label; Sismo_02(9) returns null.
        /// </summary>
        public static string Sismo_02(int value)
        {
            return _Sismo_02.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Damage types 0 to 12. _Sismo_09 and _Sismo_14 repeat this table, while _Sismo_19 shares
        /// codes 0 to 9 and differs from code 10 on.
        /// </summary>
        private static Dictionary<int, string> _Sismo_03 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Colapso / daño generalizado" },
            { 2, "Grietas inclinadas (por cortante)" },
            { 3, "Grietas normales al eje (por flexión)" },
            { 4, "Aplastamiento concr. y barras expuestas" },
            { 5, "Fractura refuerzo longitudinal" },
            { 6, "Fractura refuerzo transversal o estribos" },
            { 7, "Pandeo de barras a compresión" },
            { 8, "Pandeo de placas" },
            { 9, "Pandeo global o inestabilidad" },
            { 10, "Falla de soldadura" },
            { 11, "Falla de conectores (tornillos/remaches)" },
            { 12, "Corrosión del acero" }
        };
        /// <summary>
        /// Example: Sismo_03(12) returns the steel corrosion label, while Sismo_19(12) returns null
        /// because that table ends at 10.
        /// </summary>
        public static string Sismo_03(int value)
        {
            return _Sismo_03.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Four entries, matched by _Sismo_15. _Sismo_10 and _Sismo_20 insert an extra entry at 3,
        /// so this table's last label is code 3 here but code 4 in those two.
        /// </summary>
        private static Dictionary<int, string> _Sismo_04 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Arquitectónicas" },
            { 2, "Refuerzo estructural" },
            { 3, "Reestructuración" }
        };
        /// <summary>
        /// Example: Sismo_04(3) returns the restructuring label, which Sismo_10 returns for 4.
        /// </summary>
        public static string Sismo_04(int value)
        {
            return _Sismo_04.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Nine measures plus 0. Code 9 is a catch-all, and any free text that goes with it is not
        /// kept in this class. _Sismo_11, _Sismo_16 and _Sismo_21 hold the same entries.
        /// </summary>
        private static Dictionary<int, string> _Sismo_05 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Recimentación" },
            { 2, "Encamisado concreto" },
            { 3, "Encamisado acero" },
            { 4, "Muros: malla y mortero" },
            { 5, "Contraventeo" },
            { 6, "Adición de muros de concreto" },
            { 7, "Contrafuertes externos" },
            { 8, "Fibra carbono/Sintéticos" },
            { 9, "Otro (Texto)" }
        };
        /// <summary>
        /// Example: Sismo_05(5) returns the bracing label; Sismo_05(10) returns null.
        /// </summary>
        public static string Sismo_05(int value)
        {
            return _Sismo_05.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// The smallest table in this region: only two beam ranks follow 0.
        /// </summary>
        private static Dictionary<int, string> _Sismo_06 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Trabe Principal" },
            { 2, "Trabe Secundaria" }
        };
        /// <summary>
        /// Any code outside 0 to 2 returns null.
        /// </summary>
        public static string Sismo_06(int value)
        {
            return _Sismo_06.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// A separate copy of the _Sismo_01 entries.
        /// </summary>
        private static Dictionary<int, string> _Sismo_07 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Concreto"                 },
            { 2, "Acero" },
            { 3, "Concreto" },
            { 4, "Prefabricado" },
            { 5, "Madera" },
            { 6, "Otro (Texto)" }
        };
        /// <summary>
        /// Reads only _Sismo_07, so editing _Sismo_01 has no effect here.
        /// </summary>
        public static string Sismo_07(int value)
        {
            return _Sismo_07.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// A separate copy of the _Sismo_02 entries.
        /// </summary>
        private static Dictionary<int, string> _Sismo_08 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Rectangular" },
            { 2, "Circular" },
            { 3, "Tubo Circular" },
            { 4, "Sección H" },
            { 5, "Sección I" },
            { 6, "Cajón" },
            { 7, "Sección L" },
            { 8, "Armadura" }
        };
        /// <summary>
        /// Example: Sismo_08(8) returns the truss label.
        /// </summary>
        public static string Sismo_08(int value)
        {
            return _Sismo_08.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// A separate copy of the _Sismo_03 entries, 0 to 12.
        /// </summary>
        private static Dictionary<int, string> _Sismo_09 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Colapso / daño generalizado" },
            { 2, "Grietas inclinadas (por cortante)" },
            { 3, "Grietas normales al eje (por flexión)" },
            { 4, "Aplastamiento concr. y barras expuestas" },
            { 5, "Fractura refuerzo longitudinal" },
            { 6, "Fractura refuerzo transversal o estribos" },
            { 7, "Pandeo de barras a compresión" },
            { 8, "Pandeo de placas" },
            { 9, "Pandeo global o inestabilidad" },
            { 10, "Falla de soldadura" },
            { 11, "Falla de conectores (tornillos/remaches)" },
            { 12, "Corrosión del acero" }
        };
        /// <summary>
        /// Example: Sismo_09(10) returns the weld-failure label.
        /// </summary>
        public static string Sismo_09(int value)
        {
            return _Sismo_09.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// This table has five entries, with an extra entry at 3 compared with _Sismo_04. _Sismo_20
        /// holds the same five.
        /// </summary>
        private static Dictionary<int, string> _Sismo_10 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Arquitectónicas" },
            { 2, "Refuerzo estructural" },
            { 3, "Refuerzo" },
            { 4, "Reestructuración" }
        };
        /// <summary>
        /// Example: Sismo_10(4) returns the restructuring label, while Sismo_04(4) returns null.
        /// </summary>
        public static string Sismo_10(int value)
        {
            return _Sismo_10.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// A separate copy of the _Sismo_05 entries.
        /// </summary>
        private static Dictionary<int, string> _Sismo_11 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Recimentación" },
            { 2, "Encamisado concreto" },
            { 3, "Encamisado acero" },
            { 4, "Muros: malla y mortero" },
            { 5, "Contraventeo" },
            { 6, "Adición de muros de concreto" },
            { 7, "Contrafuertes externos" },
            { 8, "Fibra carbono/Sintéticos" },
            { 9, "Otro (Texto)" }
        };
        /// <summary>
        /// Reads only _Sismo_11 and returns null outside 0 to 9.
        /// </summary>
        public static string Sismo_11(int value)
        {
            return _Sismo_11.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// A third copy of the material codes from _Sismo_01.
        /// </summary>
        private static Dictionary<int, string> _Sismo_12 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Concreto"                 },
            { 2, "Acero" },
            { 3, "Concreto" },
            { 4, "Prefabricado" },
            { 5, "Madera" },
            { 6, "Otro (Texto)" }
        };
        /// <summary>
        /// Example: Sismo_12(5) returns the wood label.
        /// </summary>
        public static string Sismo_12(int value)
        {
            return _Sismo_12.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// A third copy of the section shapes from _Sismo_02.
        /// </summary>
        private static Dictionary<int, string> _Sismo_13 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Rectangular" },
            { 2, "Circular" },
            { 3, "Tubo Circular" },
            { 4, "Sección H" },
            { 5, "Sección I" },
            { 6, "Cajón" },
            { 7, "Sección L" },
            { 8, "Armadura" }
        };
        /// <summary>
        /// Example: Sismo_13(1) returns the rectangular label.
        /// </summary>
        public static string Sismo_13(int value)
        {
            return _Sismo_13.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// A third copy of the damage types from _Sismo_03.
        /// </summary>
        private static Dictionary<int, string> _Sismo_14 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Colapso / daño generalizado" },
            { 2, "Grietas inclinadas (por cortante)" },
            { 3, "Grietas normales al eje (por flexión)" },
            { 4, "Aplastamiento concr. y barras expuestas" },
            { 5, "Fractura refuerzo longitudinal" },
            { 6, "Fractura refuerzo transversal o estribos" },
            { 7, "Pandeo de barras a compresión" },
            { 8, "Pandeo de placas" },
            { 9, "Pandeo global o inestabilidad" },
            { 10, "Falla de soldadura" },
            { 11, "Falla de conectores (tornillos/remaches)" },
            { 12, "Corrosión del acero" }
        };
        /// <summary>
        /// Example: Sismo_14(11) returns the connector-failure label.
        /// </summary>
        public static string Sismo_14(int value)
        {
            return _Sismo_14.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// The same four entries as _Sismo_04.
        /// </summary>
        private static Dictionary<int, string> _Sismo_15 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Arquitectónicas" },
            { 2, "Refuerzo estructural" },
            { 3, "Reestructuración" }
        };
        /// <summary>
        /// Example: Sismo_15(4) returns null, unlike Sismo_10(4).
        /// </summary>
        public static string Sismo_15(int value)
        {
            return _Sismo_15.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Another copy of the measure list from _Sismo_05.
        /// </summary>
        private static Dictionary<int, string> _Sismo_16 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Recimentación" },
            { 2, "Encamisado concreto" },
            { 3, "Encamisado acero" },
            { 4, "Muros: malla y mortero" },
            { 5, "Contraventeo" },
            { 6, "Adición de muros de concreto" },
            { 7, "Contrafuertes externos" },
            { 8, "Fibra carbono/Sintéticos" },
            { 9, "Otro (Texto)" }
        };
        /// <summary>
        /// Example: Sismo_16(9) returns the catch-all label.
        /// </summary>
        public static string Sismo_16(int value)
        {
            return _Sismo_16.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Wall material codes 0 to 13, the longest table in this region. Code 13 is the catch-all.
        /// </summary>
        private static Dictionary<int, string> _Sismo_17 = new Dictionary<int, string> 
        {
            { 0, "---" },
            { 1, "Concreto Reforzado" },
            { 2, "Concreto prefabricado" },
            { 3, "Tabicón de concreto (macizo)" },
            { 4, "Bloque de concreto (20X40)" },
            { 5, "Ladrillo de barro macizo" },
            { 6, "Tabique de arcilla hueco" },
            { 7, "Paneles con capa de mortero" },
            { 8, "Madera" },
            { 9, "Piedra" },
            { 10, "Adobe" },
            { 11, "Bahareque (ramas/lodo)" },
            { 12, "Material precario (débil, lámina, cartón, desecho)" },
            { 13, "Otro (Texto)" }
        };
        /// <summary>
        /// Example: Sismo_17(10) returns the adobe label; Sismo_17(14) returns null.
        /// </summary>
        public static string Sismo_17(int value)
        {
            return _Sismo_17.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Reinforcement codes 0 to 5, with a catch-all at 5.
        /// </summary>
        private static Dictionary<int, string> _Sismo_18 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Sin refuerzo" },
            { 2, "Mampostería confinada" },
            { 3, "Mampostería mal confinada" },
            { 4, "Con refuerzo interior" },
            { 5, "Otro (Texto)" }
        };
        /// <summary>
        /// Example: Sismo_18(2) returns the confined masonry label.
        /// </summary>
        public static string Sismo_18(int value)
        {
            return _Sismo_18.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Codes 0 to 9 match _Sismo_03. Code 10 holds a corrosion label, and there are no codes 11
        /// or 12.
        /// </summary>
        private static Dictionary<int, string> _Sismo_19 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Colapso / daño generalizado" },
            { 2, "Grietas inclinadas (por cortante)" },
            { 3, "Grietas normales al eje (por flexión)" },
            { 4, "Aplastamiento concr. y barras expuestas" },
            { 5, "Fractura refuerzo longitudinal" },
            { 6, "Fractura refuerzo transversal o estribos" },
            { 7, "Pandeo de barras a compresión" },
            { 8, "Pandeo de placas" },
            { 9, "Pandeo global o inestabilidad" },
            { 10, "PCorrosión del acero" }
        };
        /// <summary>
        /// Example: Sismo_19(10) returns the stored corrosion string exactly as written.
        /// </summary>
        public static string Sismo_19(int value)
        {
            return _Sismo_19.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// The same five entries as _Sismo_10.
        /// </summary>
        private static Dictionary<int, string> _Sismo_20 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Arquitectónicas" },
            { 2, "Refuerzo estructural" },
            { 3, "Refuerzo" },
            { 4, "Reestructuración" }
        };
        /// <summary>
        /// Example: Sismo_20(3) returns the shorter reinforcement label.
        /// </summary>
        public static string Sismo_20(int value)
        {
            return _Sismo_20.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// The fourth copy of the measure list.
        /// </summary>
        private static Dictionary<int, string> _Sismo_21 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Recimentación" },
            { 2, "Encamisado concreto" },
            { 3, "Encamisado acero" },
            { 4, "Muros: malla y mortero" },
            { 5, "Contraventeo" },
            { 6, "Adición de muros de concreto" },
            { 7, "Contrafuertes externos" },
            { 8, "Fibra carbono/Sintéticos" },
            { 9, "Otro (Texto)" }
        };
        /// <summary>
        /// Example: Sismo_21(7) returns the external buttress label.
        /// </summary>
        public static string Sismo_21(int value)
        {
            return _Sismo_21.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Floor system codes 0 to 9, with a catch-all at 9.
        /// </summary>
        private static Dictionary<int, string> _Sismo_22 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Losa apoyada en trabes" },
            { 2, "Losa plana (sin trabes)" },
            { 3, "Vigas y piso de madera" },
            { 4, "Vigas y enladrillado da (bóveda catalana)" },
            { 5, "Vigas, largueros y cubierta" },
            { 6, "Armaduras y cubierta" },
            { 7, "Armaduras 3D" },
            { 8, "Arcos de mampostería" },
            { 9, "Otro (Texto)" }
        };
        /// <summary>
        /// Example: Sismo_22(2) returns the flat slab label.
        /// </summary>
        public static string Sismo_22(int value)
        {
            return _Sismo_22.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Slab type codes 0 to 6, with a catch-all at 6.
        /// </summary>
        private static Dictionary<int, string> _Sismo_23 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Maciza" },
            { 2, "Aligerada (reticular)" },
            { 3, "Prefabricada de concreto" },
            { 4, "Vigueta y bovedilla" },
            { 5, "Lámina acanalada con capa de concreto (Losa-acero)" },
            { 6, "Otra (Texto)" }
        };
        /// <summary>
        /// Example: Sismo_23(4) returns the joist-and-block label.
        /// </summary>
        public static string Sismo_23(int value)
        {
            return _Sismo_23.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Only two materials follow 0: steel and wood.
        /// </summary>
        private static Dictionary<int, string> _Sismo_24 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Acero" },
            { 2, "Madera" }
        };

        /// <summary>
        /// Any code above 2 returns null.
        /// </summary>
        public static string Sismo_24(int value)
        {
            return _Sismo_24.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Roof covering codes 0 to 9. Code 1 refers back to the floor system instead of naming a
        /// material.
        /// </summary>
        private static Dictionary<int, string> _Sismo_25 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Igual a sistema de piso" },
            { 2, "Lámmina metálica" },
            { 3, "Lámina de asbesto/plástico" },
            { 4, "Cartón o desecho" },
            { 5, "Paneles" },
            { 6, "Madera" },
            { 7, "Paja" },
            { 8, "Teja" },
            { 9, "Otro (Texto)" }
        };
        /// <summary>
        /// Example: Sismo_25(8) returns the tile label.
        /// </summary>
        public static string Sismo_25(int value)
        {
            return _Sismo_25.FirstOrDefault(i => i.Key == value).Value;
        }

        /// <summary>
        /// Crack location codes 0 to 5, with a catch-all at 5.
        /// </summary>
        private static Dictionary<int, string> _Sismo_26 = new Dictionary<int, string>
        {
            { 0, "---" },
            { 1, "Grietas alrededor de columnas" },
            { 2, "Grietas al centro del claro" },
            { 3, "Grietas sobre las trabes" },
            { 4, "Grietas en las esquinas del tablero" },
            { 5, "Otra (Texto)" }
        };
        /// <summary>
        /// The last getter in the class. As with the others, any code not listed, here anything
        /// outside 0 to 5, returns null.
        /// </summary>
        public static string Sismo_26(int value)
        {
            return _Sismo_26.FirstOrDefault(i => i.Key == value).Value;
        }
        #endregion
    }

}
