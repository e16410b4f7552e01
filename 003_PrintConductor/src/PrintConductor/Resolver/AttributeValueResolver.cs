namespace PrintConductor.Resolver {
/// <summary>
/// Replace takes a start index and a length within Text, plus the replacement string.
/// </summary>
public interface AttributeValueResolver {
        string Text { get; }
        int ComputeInterpreter();
        int ResolveInterpreter();
        void RunInterpreter(int mean_spec, int attr_Ptr);
        void Replace(int start, int length, string ReplaceWith);
        void SortInterpreter();
        void PublishInterpreter();
    }
}
