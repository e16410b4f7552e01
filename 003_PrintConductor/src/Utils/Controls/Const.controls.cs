namespace Utils
{
    public static partial class Const
    {
        /// <summary>
        /// Key suffix of an "enabled" flag: Tp_DataStructExtender writes a watermark's flag under
        /// its key prefix plus this, where WatermarkPickerItem reads it back.
        /// </summary>
        public const string id_enabled = "enabled";
    }
}
