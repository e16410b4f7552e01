namespace PrintConductor.Exporters {
/// <summary>
/// ShowAsWizardPage returns a PolicyResolver, so calls can be chained.
/// </summary>
public interface PolicyResolver {
        PolicyResolver ShowAsWizardPage();
    }
}
