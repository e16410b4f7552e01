using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Threading;
using System.ComponentModel;

using WinFormsKeys = System.Windows.Forms.Keys;

namespace PrintConductor.Readers {
public partial class Info : System.Windows.Window, System.ComponentModel.INotifyPropertyChanged, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector {

public class VisitorImporterDic : Utils.MacrosExpander {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public string CalculateParam () { return null; }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public void PopParam (string res) { }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public string SearchParam () { return null; }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public void ListParam (string last) { }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            public  VisitorImporterDic() { }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            private string SetupParam (string item, string[] cust) { return null; }
        /// <summary>
        /// The static constructor calls RunProperty once, before the first instance is created or a
        /// static member is used.
        /// </summary>
        static VisitorImporterDic() {
            Utils.Records.IssuerHelperRecord.RunProperty();
        }
    }
}
}
