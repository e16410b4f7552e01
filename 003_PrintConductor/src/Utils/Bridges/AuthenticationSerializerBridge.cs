/*
 * A partial WPF Window whose constructor, which takes a StubParamReader, has an empty body. Its
 * two-argument methods have the routed-event and navigation handler shapes, and LoginSchema
 * returns true; the remaining bodies are empty. The static constructor only calls
 * IssuerHelperRecord.RunProperty.
 */
using System.Windows;
using PrintConductor.Readers;
using Utils.Records;

namespace Utils.Bridges
{
    public partial class AuthenticationSerializerBridge : Window
    {
        private readonly MapSerializerBridge _DicVisitor;
        private readonly Info _ContextVisitor;
        private readonly StubParamReader _CreatorVisitor;
        private string writerVisitor;
        private bool connectionVisitor;

        static AuthenticationSerializerBridge()
        {
            IssuerHelperRecord.RunProperty();
        }

        public AuthenticationSerializerBridge(StubParamReader res)
        {
        }

        private void NewSchema(object res, RoutedEventArgs caller)
        {
        }

        private void CalcSchema()
        {
        }

        private bool LoginSchema()
        {
            return true;
        }

        private void AwakeSchema(object reference, RoutedEventArgs attr)
        {
        }

        private void PatchSchema(object item, RoutedEventArgs counter)
        {
        }

        private void RemoveSchema()
        {
        }

        /// <summary>
        /// Has the shape of a navigation event handler, taking NavigationEventArgs rather than
        /// RoutedEventArgs.
        /// </summary>
        private void ConnectSchema(object asset, System.Windows.Navigation.NavigationEventArgs second)
        {
        }
    }
}
