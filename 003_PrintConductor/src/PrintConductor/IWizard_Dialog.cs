namespace PrintConductor
{
    /// <summary>
    /// One page of the activation wizard: shows itself modally and returns the page to show next,
    /// or null when the wizard ends.
    /// </summary>
    public interface IWizard_Dialog
    {
        IWizard_Dialog ShowAsWizardPage();
    }
}
