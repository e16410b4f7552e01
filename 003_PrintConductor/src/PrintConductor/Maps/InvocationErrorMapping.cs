/*
 * Holds no members; its static constructor only calls StubCandidateLicense.ViewStrategy.
 */
namespace PrintConductor.Maps {
  internal static class InvocationErrorMapping {
    static InvocationErrorMapping() {
      PrintConductor.Licensing.StubCandidateLicense.ViewStrategy();
    }
  }
}
