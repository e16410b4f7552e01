namespace Utils
{
    /// <summary>
    /// The setters the property-grid items call: with NullInclusion.Exclude a null string writes
    /// nothing, so an unset item leaves the file as it was; with Include it is written as "".
    /// Values of the other types are never null and are always written.
    /// </summary>
    public partial class IniFile
    {
        public enum NullInclusion
        {
            Include,
            Exclude
        }

        public void SetString(string section, string name, string value, NullInclusion nullInclusion)
        {
            if (value != null || nullInclusion == NullInclusion.Include)
                SetString(section, name, value);
        }

        public void SetInt(string section, string name, int value, NullInclusion nullInclusion)
        {
            SetInt(section, name, value);
        }

        public void SetLong(string section, string name, long value, NullInclusion nullInclusion)
        {
            SetLong(section, name, value);
        }

        public void SetBool(string section, string name, bool value, NullInclusion nullInclusion)
        {
            SetBool(section, name, value);
        }
    }
}
