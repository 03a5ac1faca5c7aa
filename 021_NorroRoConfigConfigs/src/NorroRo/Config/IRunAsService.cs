namespace NorroRo.Config
{
    /// <summary>
    /// Marks an installation whose web platform runs as a service.
    /// </summary>
    public interface IRunAsService
    {
    }
}
