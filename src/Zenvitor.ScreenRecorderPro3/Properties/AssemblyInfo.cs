using System.Runtime.InteropServices;

// The Guid names the single-instance mutex (App and AppExtension.RunApp read it).
[assembly: ComVisible(false)]
[assembly: Guid("cfae0ffc-bbf0-41f2-8b60-dd320f7cf37b")]

// The templates of the program's controls are in Themes/Generic.xaml.
[assembly: System.Windows.ThemeInfo(System.Windows.ResourceDictionaryLocation.None, System.Windows.ResourceDictionaryLocation.SourceAssembly)]
