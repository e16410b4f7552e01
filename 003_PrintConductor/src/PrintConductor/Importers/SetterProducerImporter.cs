namespace PrintConductor.Importers
{
    public interface SetterProducerImporter
    {
        string Text
        {
            get;
        }

        int ListRef();
        int SelectRef();
        void PublishRef(int ID_setup, int min_b);
        void Replace(int start, int length, string ReplaceWith);
        void InterruptRef();
        void CalculateRef();
    }
}
