namespace Starter
{
    /// <summary>
    /// The start-up settings that .NET's generator writes, for .NET Framework.
    /// </summary>
    public static class ApplicationConfiguration
    {
        public static void Initialize()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
        }
    }
}
