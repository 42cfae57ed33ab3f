using System;

namespace TFTDisplayEditor_7_inches.DisplayRects
{
    /// <summary>
    /// Marks a property whose value is the platform setting stored under Key.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public sealed class UpdatePlatformSettingValueAttribute : Attribute
    {
        public UpdatePlatformSettingValueAttribute(string key)
        {
            Key = key;
        }

        public string Key { get; private set; }
    }
}
