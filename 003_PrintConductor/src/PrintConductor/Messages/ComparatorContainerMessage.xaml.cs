/*
 * Shows the end-of-job message for a finished job, with the document count and time spent, and
 * lets the user open detailed statistics or choose whether printed items are removed. The caller
 * sets the count, time and lists, then calls RateProperty. The removal flag on the main window's
 * m_Facade is written back only through CheckProperty.
 */
using System;
using System.Windows;
using System.Collections.Generic;
using Utils;
using PrintConductor.Dictionaries;
using Utils.Localization;
using PrintConductor.Common;
using TaskProcessor.Communicator;
using PrintConductor.Visitors;
using Utils.Controls;
using Utils.Styles;

namespace PrintConductor.Messages
{
  /// <summary>
  /// Interaction logic for ComparatorContainerMessage.xaml
  /// </summary>
  public partial class ComparatorContainerMessage : Window
  {
    private TaskMessage m_PageComparator;

    public int structComparator;
    public TimeSpan m_RefComparator;
    internal List<StatisticPrnItem> _MappingComparator;
    internal List<StatisticPrnItem> m_PolicyComparator;

    public ComparatorContainerMessage()
    {
      (Application.Current as RequestModelVisitor).CancelUtils(this, WindowChrome_Style.WindowKind.Message);

      InitializeComponent();

      m_PageComparator = Application.Current.MainWindow as TaskMessage;
    }

    /// <summary>
    /// The time uses a custom TimeSpan format, so 1 h 2 min 3 s shows as 01:02:03.
    /// </summary>
    private void LoginProperty(object sender, RoutedEventArgs e)
    {
      // Set text
      Text_txt.Text = string.Format(T._("Job is finished.\n\n{0} document(s) sent to printer successfully.\nTime spent: {1}"),
        structComparator, string.Format("{0:" + @"hh\:mm\:ss" + "}", m_RefComparator));
    }

    public bool? RateProperty()
    {
      // Seeds the checkbox from the shared flag; closing any other way leaves the flag unchanged.
      RemovePrintedItems_cbx.IsChecked = m_PageComparator.m_Facade.m_ClassComparator;

      return ShowDialog();
    }

    private void CheckProperty(object sender, RoutedEventArgs e)
    {
      m_PageComparator.m_Facade.m_ClassComparator = RemovePrintedItems_cbx.IsChecked.GetValueOrDefault();

      DialogResult = true;
      Close();
    }

    private void StopProperty(object sender, RoutedEventArgs e)
    {
      Publisher lw = new Publisher() { Owner = this, mock = _MappingComparator, _Queue = m_PolicyComparator };
      lw.DestroyWatcher();
    }
  }
}
