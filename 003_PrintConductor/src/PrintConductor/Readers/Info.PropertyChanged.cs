using System.ComponentModel;
using System.Windows;

namespace PrintConductor.Readers
{
	public partial class Info : Window, INotifyPropertyChanged
	{
        /// <summary>
        /// Raised to notify WPF bindings on the Info window that a property has changed.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
	}
}
