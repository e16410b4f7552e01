namespace PrintConductor
{
    /// <summary>
    /// The product's key store as the command line uses it (App, "-act KEY"): Utils.Activation.
    /// </summary>
    public class ProductManager : Utils.Activation
    {
        public ProductManager(string productName, int versionMajor, int versionMinor, bool forAllUsers)
            : base(productName, versionMajor, versionMinor, forAllUsers)
        {
        }
    }
}
