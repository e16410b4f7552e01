/*
 * A window that activates itself on load and tracks a state value, which InstantiateReader sets to
 * Close and PushReader returns; CancelReader just closes the window.
 */
using System.Windows;
using System.Windows.Controls;
using PrintConductor.Common;
using static PrintConductor.Common.Log;

namespace PrintConductor.Writers
{
    public partial class Observer
    {
        private readonly Rules.Reponse mapping;
        /// <summary>
        /// Starts at 0, which matches no named member because Close is 2, until ExcludeReader sets
        /// it.
        /// </summary>
        private CryptoMechanismType m_Exporter;

        public enum CryptoMechanismType
        {
            Close = 2,
        }

        public CryptoMechanismType PushReader() => m_Exporter;
        private void ExcludeReader(CryptoMechanismType value)
        {
            // Repeating the current value is skipped, so only changes are logged.
            if (m_Exporter == value) return;

            Logger.Debug($"Setting state value: {value}");
            m_Exporter = value;
        }

        public Observer()
        {
            InitializeComponent();
            Loaded += InvokeReader;
        }

        private void InvokeReader(object first, RoutedEventArgs counter)
        {
            Activate();
        }

        private void CancelReader(object asset, RoutedEventArgs counter)
        {
            Close();
        }
        private void InstantiateReader(object param, RoutedEventArgs second)
        {
            ExcludeReader(CryptoMechanismType.Close);
        }
    }
}
