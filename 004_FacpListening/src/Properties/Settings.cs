using System.Configuration;

namespace FacpListening.Properties
{
    /// <summary>
    /// The user's settings: the sounds played for an alarm and for a trouble, each a
    /// "SystemSounds." name or the path of a .wav file.
    /// </summary>
    public sealed class Settings : ApplicationSettingsBase
    {
        private static readonly Settings defaultInstance = (Settings)Synchronized(new Settings());

        public static Settings Default
        {
            get { return defaultInstance; }
        }

        [UserScopedSetting]
        [DefaultSettingValue("SystemSounds.Exclamation")]
        public string AlarmSound
        {
            get { return (string)this["AlarmSound"]; }
            set { this["AlarmSound"] = value; }
        }

        [UserScopedSetting]
        [DefaultSettingValue("SystemSounds.Asterisk")]
        public string TroubleSound
        {
            get { return (string)this["TroubleSound"]; }
            set { this["TroubleSound"] = value; }
        }
    }
}
