/*
 * Defines a dialog-picker specification with fixed settings: each property returns a constant and
 * each setter discards its value. Enabled, OpenOutputFolder and IsDefault always read true, while
 * Folder, Title and TpObj read null.
 */
using System.Windows;
using Utils;
using Utils.Controls;
using Tp_Base = TaskProcessor.Communicator.Tp_Base;
namespace PrintConductor.Specifications;

public class RegistryRulesSpec : CustomDialogPickerBase {
    public bool Enabled {
        get { return true; }
        set { }
    }

    public string Folder {
        get { return null; }
        set { }
    }

    public bool OpenOutputFolder {
        get { return true; }
        set { }
    }

    public override Tp_Base TpObj {
        get { return null; }
    }

    public RegistryRulesSpec () {
        }

    /// <summary>
    /// The runtime runs this once, before the first instance is built, so ConnectImporter has
    /// already been called by the time any constructor runs.
    /// </summary>
    static RegistryRulesSpec () {
        Utils.Consumers.TestThreadConsumer.ConnectImporter();
        }

    private void VerifyContext (object last, RoutedEventArgs connection) {
        }

    private void StopContext () {
        }

    private void StartContext () {
        }

    public override void Deserialize (IniFile asset, string section, string helper) {
        }

    public override void Serialize (IniFile reference, string visitor, string name) {
        }

    public override void UpdateData (ActualData asset) {
        }

    public override string Title {
        get { return null; }
    }

    public override bool IsDefault {
        get { return true; }
    }
}
