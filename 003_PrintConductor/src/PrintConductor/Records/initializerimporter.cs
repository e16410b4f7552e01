/*
 * Edits a text file in a rich text box. IncludeTag reads the file into Text_edt. FlushTag writes
 * the box's plain text back as UTF-8 and sets the flag that FillTag reports. A
 * ParamStrategySerializer is bound to this window and editor, and the constructor registers the
 * Find command along with the two bindings the serializer supplies. Whenever the window moves,
 * resizes or runs Find, CloneTag places the serializer's window at this window's right edge.
 */
using System;
using System.IO;
using System.Runtime.CompilerServices;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using PrintConductor.Classes;
using PrintConductor.Serialization;

namespace PrintConductor.Records
{
    /// <summary>
    /// Interaction logic for InitializerImporter.xaml
    /// </summary>
    public partial class InitializerImporter : Window
    {
        public bool FillTag()
        {
            return this.m_Saved;
        }

        public void PostTag(bool value)
        {
            this.m_Saved = value;
        }

        /// <summary>
        /// Public so callers can reach the serializer; its window position is kept in step by
        /// CloneTag.
        /// </summary>
        public ParamStrategySerializer m_FactoryImporter = new ParamStrategySerializer();

        public InitializerImporter(string filePath)
        {
            _filePath = filePath;
            if (this == Application.Current.MainWindow)
            {
                FontSize = 12.0;
                FontFamily = new FontFamily("Segoe UI");
            }
            InitializeComponent();
            // Configured after InitializeComponent, because Text_edt is created by that call and
            // would be null before it.
            m_FactoryImporter.ShowSearchIn = false;
            m_FactoryImporter.OwnerWindow = this;
            m_FactoryImporter.CurrentEditor = new QueueMethodClass(Text_edt);
            CommandBindings.Add(new CommandBinding(ApplicationCommands.Find, TestTag));
            CommandBindings.Add(m_FactoryImporter.PrintValue());
            CommandBindings.Add(m_FactoryImporter.SearchValue());
        }

        void IncludeTag(object sender, RoutedEventArgs e)
        {
            string text = "";
            try
            {
                // A missing file opens an empty editor. Any other read failure is reported and the
                // window closes, so OK cannot write an empty file over it.
                text = File.ReadAllText(_filePath);
            }
            catch (FileNotFoundException)
            {
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error);
                Close();
                return;
            }
            // AppendText adds to whatever the box already holds. For a missing file the text is
            // empty and nothing is added.
            Text_edt.AppendText(text);
        }

        void AwakeTag(object sender, SizeChangedEventArgs e)
        {
            CloneTag();
        }

        void RunTag(object sender, EventArgs e)
        {
            CloneTag();
        }

        void CloneTag()
        {
            // Example: Left 100 and Width 600 put the serializer's window at left 700, with its
            // top aligned to this window.
            m_FactoryImporter.WindowLeft = Left + Width;
            m_FactoryImporter.WindowTop = Top;
        }

        void FlushTag(object sender, RoutedEventArgs e)
        {
            try
            {
                // A TextRange spanning the whole document yields plain text, so any formatting in
                // the box is not saved.
                string contents = new TextRange(Text_edt.Document.ContentStart, Text_edt.Document.ContentEnd).Text;
                File.WriteAllText(_filePath, contents, Encoding.UTF8);
            }
            catch (Exception ex)
            {
                // On a write failure the window stays open with the text intact, and the saved
                // flag is unchanged.
                MessageBox.Show(this, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }

            if (this != Application.Current.MainWindow)
                DialogResult = true;

            // FillTag reports true only after OK, once the write has succeeded.
            PostTag(true);
            Close();
        }

        void UpdateTag(object sender, RoutedEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// False until an OK whose write succeeds. Closing through UpdateTag leaves it false.
        /// </summary>
        bool m_Saved;

        string _filePath;

        /// <summary>
        /// The window is repositioned before UpdateValue, so the serializer's window uses this
        /// window's current position.
        /// </summary>
        void TestTag(object sender, ExecutedRoutedEventArgs e)
        {
            CloneTag();
            m_FactoryImporter.UpdateValue();
        }
    }
}
