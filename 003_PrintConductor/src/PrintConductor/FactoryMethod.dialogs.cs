namespace PrintConductor.Common
{
    partial class FactoryMethod
    {
        /// <summary>
        /// The global hook Properties.Settings runs once before the settings are first used
        /// (AddGlobal): marks that it ran.
        /// </summary>
        static void UpdateMethod()
        {
            tokenMethod = true;
        }
    }
}
