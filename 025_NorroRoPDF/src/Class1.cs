namespace NorroRo.PDF
{
    /// <summary>
    /// Holds no members and is used by nothing shown.
    /// </summary>
    public class Class1
    {
    }
}
