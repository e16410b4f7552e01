namespace Utils
{
    public static partial class Const
    {
        // plain constant: the key suffix under which Tp_DataStructExtender writes a watermark's "enabled" flag and WatermarkPickerItem reads it
        public const string id_enabled = "enabled";
    }
}
