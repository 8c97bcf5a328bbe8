namespace VisualCampi
{
    /// <summary>
    /// Settings read from SetupVC.ini [Generale] and shared by every window: language, folder of
    /// SetUpVisuaElvanix.ini, data folder, autostart of the boards and heading.
    /// </summary>
    public static class Global
    {
        public static string lingua;
        public static string path;
        public static string elvanix = "";
        public static bool autostart;
        public static string testata;
    }
}
