namespace GarvoVel;

/// <summary>
/// The SDK generates ApplicationConfiguration only for .NET 6 and later; this is its net48 form.
/// </summary>
internal static class ApplicationConfiguration
{
    public static void Initialize()
    {
        Application.EnableVisualStyles();
        Application.SetCompatibleTextRenderingDefault(false);
    }
}
