namespace PrintConductor
{
    public partial class MainWindow
    {
        /// <summary>
        /// Page counts exact but slow (the engine opens each document) rather than estimated: read
        /// by the list's page counting (FileEntry) and the print estimation. No setting of this
        /// version changes it, so counts are estimated.
        /// </summary>
        internal bool processOptions;
    }
}
