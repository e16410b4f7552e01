namespace PrintConductor.Dictionaries
{
    public interface ConnectionStatusDic
    {
        ConnectionStatusDic ShowAsWizardPage();
    }
}
