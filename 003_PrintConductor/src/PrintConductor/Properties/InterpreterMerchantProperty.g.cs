using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Markup;
using PrintConductor.Serialization;
using Utils;

namespace PrintConductor.Properties
{
    public partial class InterpreterMerchantProperty : Window, INotifyPropertyChanged, IComponentConnector, IStyleConnector
    {
        public class ServiceClientException : MacrosExpander
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            public string QueryException() => null;

            [MethodImpl(MethodImplOptions.NoInlining)]
            public void AssetException(string key)
            {
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            public string SetupException() => null;

            [MethodImpl(MethodImplOptions.NoInlining)]
            public void InsertException(string instance)
            {
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            public ServiceClientException()
            {
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            private string SearchException(string key, string second) => null;

            static ServiceClientException()
            {
                BroadcasterStruct.InterruptError();
            }
        }
    }
}
