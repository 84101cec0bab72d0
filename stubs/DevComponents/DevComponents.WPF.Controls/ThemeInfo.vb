' Stand-in for the DevComponents WPF control library, written for this project.
' Tells WPF that the default templates are in Themes/Generic.xaml of this assembly.

<Assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)>
