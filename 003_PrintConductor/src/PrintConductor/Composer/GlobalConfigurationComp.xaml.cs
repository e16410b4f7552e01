/*
 * Lets the user pick a settings file through a file dialog, then checks it by decrypting and
 * deserializing it into a rules object. The chosen path is kept in _path and mirrored in Text_txt
 * through SetReader. A successful load then sets the Skip action, which ticks
 * SkipMissingFiles_cbx. DefineReader, reached through RevertPredicate, clears the path and
 * restores Skip.
 */
using System;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Windows;
using PrintConductor.Common;
using static PrintConductor.Common.Log;

namespace PrintConductor.Composer
{
    public partial class GlobalConfigurationComp
    {
        private Rules.Reponse _rules;
        private string _path;
        private ThreadPredicate _action;

        public enum ThreadPredicate
        {
            Skip,
            Close,
        }
        public string ForgotReader() => _path;
        public void SetReader(string path)
        {
            // Setting the same path again does nothing, so there is no log entry or text update.
            if (_path == path) return;
            Logger.Debug($"Setting global value: {path}");
            _path = path;
            Text_txt.Text = path;
        }
        public ThreadPredicate MapReader() => _action;
        private void DeleteReader(ThreadPredicate action)
        {
            Logger.Debug($"Setting global value: {action}");
            _action = action;

            // Only Skip ticks the box; any other value, such as Close, clears it.
            switch (action)
            {
                case ThreadPredicate.Skip:
                    SkipMissingFiles_cbx.IsChecked = true;
                    break;

                default:
                    SkipMissingFiles_cbx.IsChecked = false;
                    break;
            }
        }

        public GlobalConfigurationComp()
        {
            InitializeComponent();
            Loaded += RemovePredicate;
            FindFile_btn.Click += QueryPredicate;
        }

        private void RemovePredicate(object key, RoutedEventArgs pol)
        {
            Text_txt.Focus();
        }
        /// <summary>
        /// Returns null when the dialog is cancelled and true after storing the chosen name. It
        /// offers rls and jso files first, then all files, starting from the current path in the
        /// configuration folder.
        /// </summary>
        public bool? SearchPredicate()
        {
            var bypass = new Common.FileFilters();
            bypass.PushReader("File import info", "rls", "jso");
            bypass.PushReader("All files", "*");

            var dialog = new FluentFileDialogs
            {
                Filter = bypass,
                Title = "Select a File to Use as Source of Settings",
                FileName = ForgotReader(),
                InitialDirectory = Paths.ConfigurationFilePath,
            };

            var dlgRc = dialog.ShowReaderDialog(this);
            if (dlgRc != true) return null;

            SetReader(dialog.FileName);
            return true;
        }
        private void QueryPredicate(object sender, RoutedEventArgs counter)
        {
            bool? dlgRc;

            try
            {
                dlgRc = SearchPredicate();
            }
            catch (Exception exc)
            {
                Msg.LogAndShowError(exc.Message);
                return;
            }

            // A cancelled dialog leaves _rules and the action as they were.
            if (dlgRc != true)
                return;

            try
            {
                // The path is stored before this load, so a file that fails to deserialize still
                // shows in Text_txt while _rules keeps its earlier value.
                _rules = Common.Serialization<Rules.Reponse>.DeserializeEncryptedFormat(ForgotReader());
            }
            catch (Exception exc)
            {
                Msg.LogAndShowError(exc.Message);
                return;
            }
            DeleteReader(ThreadPredicate.Skip);
        }
        private void RevertPredicate(object def, RoutedEventArgs connection)
        {
            DefineReader(def, connection);
        }
        private void DefineReader(object info, RoutedEventArgs counter)
        {
            SetReader("");
            DeleteReader(ThreadPredicate.Skip);
        }
    }
}
