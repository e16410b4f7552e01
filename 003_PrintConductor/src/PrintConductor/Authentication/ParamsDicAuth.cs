namespace PrintConductor
{
   /// <summary>
   /// Contract for a wizard page; the shown method returns another instance of the same contract.
   /// </summary>
   public interface IWizard_Dialog
   {
      IWizard_Dialog ShowAsWizardPage();
   }
}
