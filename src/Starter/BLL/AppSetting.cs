namespace Barcode.BLL
{
    /// <summary>
    /// Settings read from AppSetting.json next to the launcher.
    /// </summary>
    public class AppSetting
    {
        public string Cnn { get; set; }
        /// <summary>
        /// The connection string encrypted by Security.Encrypt; when set it replaces Cnn.
        /// </summary>
        public string CnnHash { get; set; }
        public OperatingSystemType Os { get; set; }
        public CpuPlatformTargetType Platform { get; set; }
        /// <summary>
        /// A client reads its licence from Configuration row 1349, a server from 1348.
        /// </summary>
        public bool IsClient { get; set; }
    }

    public enum OperatingSystemType
    {
        Windows_8
    }

    public enum CpuPlatformTargetType
    {
        X_64
    }
}
