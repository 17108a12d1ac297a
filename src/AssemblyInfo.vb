' Tells WPF that the default styles of this assembly's controls are in Themes/Generic.xaml.
<Assembly: System.Windows.ThemeInfo(System.Windows.ResourceDictionaryLocation.None, System.Windows.ResourceDictionaryLocation.SourceAssembly)>
