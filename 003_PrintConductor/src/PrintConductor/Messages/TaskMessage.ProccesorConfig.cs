/*
 * Holds two entry points of the main window for a processing run. ProcessFiles raises
 * m_ItemComparator when DefineAuthentication fails and then awaits ExcludeComparator. SignalHook,
 * a routed-event handler that logs a "Start Printing" click, checks the printers, the file list
 * and the printer name before awaiting ConnectComparator.
 */
using Microsoft.Win32;
using PrintConductor.Common;
using PrintConductor.Consumers;
using PrintConductor.Visitors;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using Utils;
using TaskProcessor.Communicator;
using Utils.Controls;
using Utils.Localization;

namespace PrintConductor.Messages
{
    public partial class TaskMessage : Window
    {
        #region Comparator-related
        public async Task ProcessFiles(bool onlySelected)
        {
            ((IXLogger)config).Trace("->ProcessFiles()");

            if (!activation.DefineAuthentication())
            {
                // The about dialog reads this flag to show its not-activated warning; processing
                // still goes on to ExcludeComparator.
                m_Object.m_ItemComparator = true;
            }

            await ExcludeComparator(onlySelected);
        }

        private async void SignalHook(object sender, RoutedEventArgs e)
        {
            // With no installed printers, UpdateComparator is called and no run starts.
            if (PrinterWrapper.HasInstalledPrinters() == false)
            {
                UpdateComparator();
                return;
            }

            // An empty file list shows an information box and stops here.
            if (FileList_view.Items.Count == 0)
            {
                RichMsgBox.Show(
                    "<Bold>" + T._("List of files is empty.") + "</Bold>\n\n" +
                    T._("Please drag and drop your files to the list.\nOr, use the \"Add Documents\" or \"Add Folder\" menu option."),
                    "Information",
                    RichMsgBox.ButtonKind.OK,
                    MessageBoxImage.Information);
                return;
            }

            // Selected printer validation
            if (SelectPrinter_cbx.Text != m_Object.ps.PrinterName)
            {
                // If the printer value doesn't match - change it
                config.DebugWithDetails("Different printer names!", $"Selected in ComboBox: \"{SelectPrinter_cbx.Text}\"\nPC current Settings: \"{m_Object.ps.PrinterName}\"");
                // The combo box text overrides the stored setting, so the run uses the printer
                // shown in the UI.
                m_Object.ps.PrinterName = SelectPrinter_cbx.Text;
                ((IXLogger)config).Debug($"Printer name was reset to \"{m_Object.ps.PrinterName}\"");
            }
            config.ExcludeProperty("\"Start Printing\" button clicked", true);
            // The argument is true only when issuerModel equals
            // HelperComparator.AdapterModelVisitor.prefixModel.
            await ConnectComparator(m_Facade.issuerModel == HelperComparator.AdapterModelVisitor.prefixModel);
        }
        #endregion
    }
}
