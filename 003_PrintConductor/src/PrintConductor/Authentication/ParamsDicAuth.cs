namespace PrintConductor.Authentication
{
   /// <summary>
   /// Contract for a wizard page; the shown method returns another instance of the same contract.
   /// </summary>
   public interface ParamsDicAuth
   {
      ParamsDicAuth ShowAsWizardPage();
   }
}
