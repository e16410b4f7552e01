using System.Windows;

// The default templates of the custom controls (DecimalUpDown, SearchTextEdit, PasswordEdit,
// IconButton) are in Themes/Generic.xaml of this assembly.
[assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)]
