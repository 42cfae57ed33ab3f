using System;
using System.Configuration;

namespace TFTDisplayEditor_7_inches.Properties
{
    /// <summary>
    /// The user settings of the editor, kept between sessions (saved when the main window closes).
    /// An empty Language makes the first start ask for one.
    /// </summary>
    internal sealed class Settings : ApplicationSettingsBase
    {
        private static Settings defaultInstance = (Settings)Synchronized(new Settings());

        public static Settings Default
        {
            get { return defaultInstance; }
        }

        /// <summary>
        /// The target device: "TFT28P", "TFT43P" or "TFT70P".
        /// </summary>
        [UserScopedSetting]
        [DefaultSettingValue("TFT70P")]
        public string Resolution
        {
            get { return (string)this["Resolution"]; }
            set { this["Resolution"] = value; }
        }

        /// <summary>
        /// The language of the editor's texts ("EN", "IT", ...).
        /// </summary>
        [UserScopedSetting]
        [DefaultSettingValue("")]
        public string Language
        {
            get { return (string)this["Language"]; }
            set { this["Language"] = value; }
        }

        [UserScopedSetting]
        [DefaultSettingValue("False")]
        public bool ShowHiddenParams
        {
            get { return (bool)this["ShowHiddenParams"]; }
            set { this["ShowHiddenParams"] = value; }
        }

        [UserScopedSetting]
        [DefaultSettingValue("10")]
        public UInt16 MaxImageNameLength
        {
            get { return (UInt16)this["MaxImageNameLength"]; }
            set { this["MaxImageNameLength"] = value; }
        }

        /// <summary>
        /// The characters allowed in image names besides letters and digits.
        /// </summary>
        [UserScopedSetting]
        [DefaultSettingValue("._-")]
        public string AllowedCharsInImageName
        {
            get { return (string)this["AllowedCharsInImageName"]; }
            set { this["AllowedCharsInImageName"] = value; }
        }

        [UserScopedSetting]
        [DefaultSettingValue("10")]
        public uint FloorTextMaxLen
        {
            get { return (uint)this["FloorTextMaxLen"]; }
            set { this["FloorTextMaxLen"] = value; }
        }

        [UserScopedSetting]
        [DefaultSettingValue("False")]
        public bool TFT43LegacyMode
        {
            get { return (bool)this["TFT43LegacyMode"]; }
            set { this["TFT43LegacyMode"] = value; }
        }

        [UserScopedSetting]
        [DefaultSettingValue("False")]
        public bool UnlockFloorMessageLimits
        {
            get { return (bool)this["UnlockFloorMessageLimits"]; }
            set { this["UnlockFloorMessageLimits"] = value; }
        }
    }
}
