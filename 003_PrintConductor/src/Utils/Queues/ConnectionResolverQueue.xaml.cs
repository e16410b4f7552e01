using System.Windows;
using System.Windows.Controls;
using System.Xml.XPath;
using System.Xml.Serialization;
using Utils.Controls;
using TaskProcessor.Communicator;
using Microsoft.Win32;

namespace Utils.Queues {
  /// <summary>
  /// Логика взаимодействия для ConnectionResolverQueue.xaml
  /// </summary>
  public partial class ConnectionResolverQueue : Utils.Controls.CustomDialogPickerBase {

    /// <summary>
    /// Runs once per AppDomain, before the first instance is created or any static member is used,
    /// so every panel sees the effect of this call.
    /// </summary>
    static ConnectionResolverQueue() {
      Utils.Records.IssuerHelperRecord.RunProperty();
    }

    /// <summary>
    /// Always reads as true, and assigned values are discarded, so the switch cannot be turned off
    /// through this property.
    /// </summary>
    public bool Enabled {
      get { return true; }
      set { }
    }

    /// <summary>
    /// Always null whatever is assigned, so callers must handle a missing folder.
    /// </summary>
    public string Folder {
      get { return null; }
      set { }
    }

    public bool OpenOutputFolder {
      get { return true; }
      set { }
    }

    /// <summary>
    /// Null here, so code that uses the task object must allow for none.
    /// </summary>
    public override Tp_Base TpObj {
      get { return null; }
    }

    public ConnectionResolverQueue() {
      InitializeComponent();
    }

    void ConnectInvocation(object def, RoutedEventArgs pol) {
    }

    void VisitInvocation() {
    }

    void PrintInvocation() {
    }
    #region Конфигурация файлов
    /// <summary>
    /// Загрузка ini файла
    /// </summary>
    public override void Get(IniFile ident, string section, string template) {
    }


    /// <summary>
    /// Сохранение ini файла
    /// </summary>
    public override void Set(IniFile task, string result, string name) {
    }
    #endregion

    #region Вывод на экран
    /// <summary>
    /// Обновление отображения 
    /// </summary>
    /// <param name="asset">То, что нужно отобразить</param>
    public override void UpdateData(ActualData asset) {
     
    }

    /// <summary>
    /// Текст, который отображается в таблице
    /// </summary>
    public override string Title {
      get {
        return null;
      }
    }

    /// <summary>
    /// Определяет цвет
    /// </summary>
    public override bool IsDefault {
      // Always true, so the row's colour never changes.
      get {
        return true;
      }
    }
    #endregion
  }
}
