/*
 * Lists the storage kinds a PATM database can use, numbered from one.
 */
using NorroRo.Common.Evaluacion;

namespace NorroRo.Common.Config
{
    public enum TypeDataBasePATM
    {
        XML = 1,
        ACCESS = 2,
        SQLITE = 3,
        ORACLE = 4
    }
}
