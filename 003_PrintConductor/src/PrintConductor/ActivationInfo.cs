namespace PrintConductor.Licensing
{
    /// <summary>
    /// The main window's activation state (MainWindow.activation, read by the activation wizard
    /// pages): the product's key store, ProductManager.
    /// </summary>
    internal class ActivationInfo : ProductManager
    {
        public ActivationInfo(string productName, int versionMajor, int versionMinor, bool forAllUsers)
            : base(productName, versionMajor, versionMinor, forAllUsers)
        {
        }
    }
}
