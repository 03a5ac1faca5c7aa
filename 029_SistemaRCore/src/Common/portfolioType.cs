/*
 * Numbers the portfolio kinds from 1 to 10, and Assessment casts raw ints into it.
 */
namespace Sistema_R_Core.Common
{
    enum portfolioType
    {
        ind =   1,
        col =   2,
        cluster =   3,
        rnv =   4,
        micro   =   5,
        negocio =   6,
        acc     =   7,
        loc     =   8,
        reinsInfo = 9,
        reinsScope = 10,
    }
}
