/*
 * Shows an encrypted settings file picked from FileList as a decrypted hex preview and, on OK,
 * loads it into a rules object. Selecting a file runs FindPredicate, which resets both views,
 * refuses files that are too large or hold legacy data, and decrypts the bytes. It enables OK only
 * when all of that succeeds. OK runs FillPredicate, which deserializes the selected file and takes
 * its configuration list. _Writer is true only after a load succeeds and is cleared again on
 * Loaded.
 */
using FCEncryption;
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using Com = PrintConductor.Common;

namespace PrintConductor.Adapter
{
    /// <summary>
    /// Interaction logic for GetterReaderAdapter.xaml
    /// </summary>
    public partial class GetterReaderAdapter
    {
        /// <summary>
        /// _Context and account are set only by FillPredicate, from the last file it deserialized.
        /// </summary>
        private Rules.Reponse _Context;
        private List<Consumers.Registry> account;
        private bool _Writer;
        public bool ExportSettingsToo { get; set; } = true;

        public GetterReaderAdapter()
        {
            InitializeComponent();
            Loaded += LoginPredicate;
            Ok_btn.Click += RegisterPredicate;
            // OK starts disabled and is enabled only by a successful preview in FindPredicate.
            DisablePredicate();
            FileList.SelectionChanged += FindPredicate;
        }

        private void LoginPredicate(object key, RoutedEventArgs caller)
        {
            FileList.Focus();
            _Writer = false;
        }

        private void FillPredicate()
        {
            var selected = FileList.SelectedItem as FileInfo;
            string file = selected?.FullName;

            // File.Exists returns false for a null path, so an empty selection also ends here with
            // the error message.
            if (File.Exists(file) == false)
            {
                Com.Msg.ShowError(this, "File not found.");
                FileList.Focus();
                return;
            }

            try
            {
                _Context = Com.Serialization<Rules.Reponse>.DeserializeEncryptedFormat(file);
                account = _Context.ConfigRepository.ConfigData;
                _Writer = true;
            }
            catch (Exception exc)
            {
                Com.Msg.LogAndShowError(this, $"Cannot import settings.\r\n{exc.Message}", exc);
            }
        }

        private void ComparePredicate(object info, RoutedEventArgs cont)
        {
            _Writer = false;
        }

        private void RegisterPredicate(object item, RoutedEventArgs attr)
        {
            FillPredicate();
        }

        private void FindPredicate(object asset, SelectionChangedEventArgs pred)
        {
            // Ignores selections that are cleared or that aren't FileInfo items.
            if (FileList.SelectedItem is FileInfo == false || FileList.SelectedIndex == -1) return;
            var fi = (FileInfo)FileList.SelectedItem;

            try
            {
                LogContent_txt.Visibility = Visibility.Collapsed;
                LogContent_hex.Visibility = Visibility.Collapsed;
                LogContent_txt.Text = string.Empty;
                LogContent_hex.SetBytes(new byte[0]);

                // Files above 0xfffff bytes (1,048,575) are refused before reading; this also
                // keeps the later (int)fs.Length cast in range.
                if (fi.Length > 0xfffff)
                {
                    LogContent_txt.Text = $"File '{fi.Name}'\r\n" +
                        $"File size is too big: {Utils.FormatNiceFileSize(fi.Length)}.";
                    LogContent_txt.Visibility = Visibility.Visible;
                    DisablePredicate();
                    return;
                }

                // Legacy data blocks both the preview and OK, and the reason text from
                // ContainsLegacyRlsData is shown instead.
                if (Com.Serialization<Rules.Reponse>.ContainsLegacyRlsData(fi.FullName, out var reason))
                {
                    DisablePredicate();
                    LogContent_txt.Text = $"File '{fi.Name}'\r\n" +
                        $"File size {Utils.FormatNiceFileSize(fi.Length)}.\r\n{reason}";
                    LogContent_txt.Visibility = Visibility.Visible;
                    Ok_btn.IsEnabled = false;
                    return;
                }

                byte[] binaryData;

                using (var fs = new System.IO.FileStream(fi.FullName, FileMode.Open))
                {
                    var binaryReader = new System.IO.BinaryReader(fs);
                    binaryData = binaryReader.ReadBytes((int)fs.Length);
                    binaryReader.Close();
                }

                var encKey = new byte[] { /* ENCRYPTION_KEY_PLACEHOLDER */ };

                // The decrypted bytes feed both the hex control and the text view, which gets a
                // header line plus Utils.Hex output; only the hex control is made visible.
                var decryptedData = AesCrypt.DecryptToBytes(encKey, binaryData);

                var txt = Utils.Hex(decryptedData);

                LogContent_hex.SetBytes(decryptedData);
                LogContent_txt.Text = $"File '{fi.Name}' - {Utils.FormatNiceFileSize(fi.Length)}.\r\n\r\n" + txt;

                LogContent_hex.Visibility = Visibility.Visible;

                Ok_btn.IsEnabled = true;
            }
            catch (Exception exc)
            {
                LogContent_txt.Text = $"File '{fi.Name}'\r\n" +
                    $"File size {Utils.FormatNiceFileSize(fi.Length)}.\r\n\r\n" +
                    $"Error: {exc.Message}";
                LogContent_txt.Visibility = Visibility.Visible;
                DisablePredicate();
                Ok_btn.IsEnabled = false;
            }
        }

        private void DisablePredicate()
        {
            Ok_btn.IsEnabled = false;
        }
    }
}
