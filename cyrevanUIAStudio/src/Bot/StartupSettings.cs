namespace cyrevan.UIAStudio.Bot
{
    /// <summary>
    /// What the start hands to the licence code: the folder the licence files live under.
    /// </summary>
    public class StartupSettings
    {
        public StartupSettings(string configDirectory)
        {
            ConfigDirectory = configDirectory;
        }

        public string ConfigDirectory { get; }
    }
}
