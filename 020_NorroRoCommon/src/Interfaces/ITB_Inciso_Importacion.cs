namespace NorroRo.Common.Interfaces
{
    /// <summary>
    /// Marks the import row of a location, one class per portfolio type; the rows share no members.
    /// </summary>
    public interface ITB_Inciso_Importacion
    {
    }
}
