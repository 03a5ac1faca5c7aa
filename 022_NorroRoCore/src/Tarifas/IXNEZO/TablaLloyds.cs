/*
 * Builds, in its constructor, a fixed in-memory table of 101 Lloyds rows whose LMRT_VT runs from 0
 * to 1 in hundredths, each pairing a primer with an exceso value. Rows are added in ascending
 * LMRT_VT order, so a row's list index equals its LMRT_VT times 100; for example, index 37 holds
 * 0.37. In every row, primer and exceso sum to 100. The list is exposed as a public field with no
 * lookup method, so callers read or search it themselves.
 */
using System.Collections.Generic;

namespace NorroRo.Core.Tarifas.IXNEZO
{
    /// <summary>
    /// Each instance builds and owns its own list, so editing rows in one table leaves tables from
    /// other constructions untouched.
    /// </summary>
    public class TablaLloyds
    {
        /// <summary>
        /// Public, writable field rather than a read-only property: a caller can replace the list
        /// or add, remove and edit rows, and nothing here restores the 101-row order that reading
        /// by index relies on.
        /// </summary>
        public List<Lloyds> IxnezoTablaLloyds;
        /// <summary>
        /// Scratch reference reused for every row. Each Add stores the object just created, so
        /// reassigning this field does not alter rows already in the list. After construction it
        /// still points at the last row (1, 100, 0).
        /// </summary>
        private Lloyds elementoLloyds;

        /// <summary>
        /// There are no parameters, so every table holds identical values. Rows are added strictly
        /// in step order with no sorting afterwards, so inserting a row out of place shifts every
        /// later index away from LMRT_VT times 100.
        /// </summary>
        public TablaLloyds() {
            IxnezoTablaLloyds = new List<Lloyds>();

            // Lower end: at LMRT_VT 0, primer is 0 and all 100 sits in exceso.
            elementoLloyds = new Lloyds(0, 0, 100);
            IxnezoTablaLloyds.Add(elementoLloyds);

            // The first hundredth carries the largest jump in primer, from 0 to 22.4. From here to
            // 0.05 the steps are 5.7, 2.9, 5.7 and 5.8.
            elementoLloyds = new Lloyds(0.01, 22.4, 77.6);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.02, 28.1, 71.9);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.03, 31.0, 69.0);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.04, 36.7, 63.3);
            IxnezoTablaLloyds.Add(elementoLloyds);

            // From 0.05 to 0.10, primer rises by 2.3 per hundredth, from 42.5 to 54.0, and exceso
            // falls by the same amount because each pair sums to 100.
            elementoLloyds = new Lloyds(0.05, 42.5, 57.5);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.06, 44.8, 55.2);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.07, 47.1, 52.9);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.08, 49.4, 50.6);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.09, 51.7, 48.3);
            IxnezoTablaLloyds.Add(elementoLloyds);

            // From 0.10 to 0.25 the steps in primer alternate between 1.1 and 1.2, for example
            // 54.0, 55.1, 56.3, 57.4.
            elementoLloyds = new Lloyds(0.10, 54.0, 46.0);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.11, 55.1, 44.9);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.12, 56.3, 43.7);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.13, 57.4, 42.6);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.14, 58.6, 41.4);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.15, 59.7, 40.3);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.16, 60.9, 39.1);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.17, 62.0, 38.0);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.18, 63.2, 36.8);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.19, 64.3, 35.7);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.20, 65.5, 34.5);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.21, 66.6, 33.4);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.22, 67.8, 32.2);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.23, 68.9, 31.1);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.24, 70.1, 29.9);
            IxnezoTablaLloyds.Add(elementoLloyds);

            // Worked row: at 0.25, primer 71.2 plus exceso 28.8 gives 100. The step to 0.26 adds
            // 0.8, and each of the next four hundredths adds 0.7, reaching 74.8 at 0.30.
            elementoLloyds = new Lloyds(0.25, 71.2, 28.8);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.26, 72.0, 28.0);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.27, 72.7, 27.3);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.28, 73.4, 26.6);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.29, 74.1, 25.9);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.30, 74.8, 25.2);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.31, 76.6, 23.4);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.32, 76.3, 23.7);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.33, 77.0, 23.0);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.34, 77.3, 22.7);
            IxnezoTablaLloyds.Add(elementoLloyds);

            // From 0.35 to 0.50, primer goes from 77.6 to 82.7 in steps between 0.2 and 0.4 per
            // hundredth.
            elementoLloyds = new Lloyds(0.35, 77.6, 22.4);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.36, 78.0, 22.0);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.37, 78.4, 21.6);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.38, 78.8, 21.2);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.39, 79.2, 20.8);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.40, 79.5, 20.5);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.41, 79.9, 20.1);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.42, 80.2, 19.8);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.43, 80.4, 19.6);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.44, 80.8, 19.2);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.45, 81.1, 18.9);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.46, 81.5, 18.5);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.47, 81.8, 18.2);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.48, 82.1, 17.9);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.49, 82.4, 17.6);
            IxnezoTablaLloyds.Add(elementoLloyds);

            // Between 0.50 and 0.75, primer grows by 0.2 or 0.3 per hundredth, from 82.7 to 88.5.
            elementoLloyds = new Lloyds(0.50, 82.7, 17.3);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.51, 83.0, 17.0);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.52, 83.2, 16.8);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.53, 83.4, 16.6);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.54, 83.7, 16.3);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.55, 83.9, 16.1);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.56, 84.1, 15.9);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.57, 84.4, 15.6);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.58, 84.6, 15.4);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.59, 84.8, 15.2);
            IxnezoTablaLloyds.Add(elementoLloyds);

            // LMRT_VT literals such as 0.60 are stored as the nearest binary double, so matching a
            // computed ratio against them with == can miss a row. Comparing after rounding to two
            // places, or going by the index, avoids that.
            elementoLloyds = new Lloyds(0.60, 85.0, 15.0);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.61, 85.3, 14.7);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.62, 85.5, 14.5);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.63, 85.7, 14.3);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.64, 86.0, 14.0);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.65, 86.2, 13.8);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.66, 86.4, 13.6);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.67, 86.7, 13.3);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.68, 86.9, 13.1);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.69, 87.1, 12.9);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.70, 87.3, 12.7);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.71, 87.6, 12.4);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.72, 87.8, 12.2);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.73, 88.0, 12.0);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.74, 88.3, 11.7);
            IxnezoTablaLloyds.Add(elementoLloyds);

            // From 0.75 up to 1, primer climbs by 0.4 or 0.5 per hundredth, from 88.5 to 100.
            elementoLloyds = new Lloyds(0.75, 88.5, 11.5);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.76, 89.0, 11.0);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.77, 89.4, 10.6);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.78, 89.9, 10.1);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.79, 90.3, 9.7);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.80, 90.8, 9.2);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.81, 91.3, 8.7);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.82, 91.7, 8.3);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.83, 92.2, 7.8);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.84, 92.6, 7.4);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.85, 93.1, 6.9);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.86, 93.6, 6.4);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.87, 94.0, 6.0);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.88, 94.5, 5.5);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.89, 94.9, 5.1);
            IxnezoTablaLloyds.Add(elementoLloyds);

            // The table has entries only at hundredths, and nothing here interpolates between
            // them, so a value such as 0.905 has no row of its own.
            elementoLloyds = new Lloyds(0.90, 95.4, 4.6);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.91, 95.9, 4.1);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.92, 96.3, 3.7);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.93, 96.8, 3.2);
            IxnezoTablaLloyds.Add(elementoLloyds);

            // 97.20 equals 97.2; with exceso 2.8 the pair still sums to 100.
            elementoLloyds = new Lloyds(0.94, 97.20, 2.8);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.95, 97.7, 2.3);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.96, 98.2, 1.8);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.97, 98.6, 1.4);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.98, 99.1, 0.9);
            IxnezoTablaLloyds.Add(elementoLloyds);

            elementoLloyds = new Lloyds(0.99, 99.5, 0.5);
            IxnezoTablaLloyds.Add(elementoLloyds);

            // Upper end and last of the 101 rows: at LMRT_VT 1, primer holds all 100 and exceso is
            // 0, the mirror of the first row.
            elementoLloyds = new Lloyds(1, 100, 0);
            IxnezoTablaLloyds.Add(elementoLloyds);
        }
    }
}
