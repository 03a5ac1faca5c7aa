/*
 * A contract with one method that yields a sequence of CoordinateResult values.
 */
using System.Collections.Generic;

namespace NorroRo.Common.Interfaces
{
    public interface IResultadosUbicacionesHelper
	{
		public IEnumerable<CoordinateResult> GetResultsUbications();
	}
}
