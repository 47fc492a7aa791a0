using System.Configuration;

namespace VelviRo
{
    /// <summary>The program's settings; it has none of its own yet.</summary>
    internal sealed class Settings : ApplicationSettingsBase
    {
        public static Settings Default { get; } = (Settings)Synchronized(new Settings());
    }
}
