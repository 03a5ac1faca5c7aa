namespace NorroRo.Common
{
    /// <summary>
    /// Marks a set of catalogues of one portfolio type (CatalogosFactory hands them out); the sets
    /// share no members.
    /// </summary>
    public interface ICatalogo
    {
    }
}
