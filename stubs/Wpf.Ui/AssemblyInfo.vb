' Stand-in for the WPF-UI package, written for this project; holds only what the program uses.
' Maps the WPF-UI XAML namespace to this assembly and points WPF at Themes/Generic.xaml.
Imports System.Windows
Imports System.Windows.Markup

<Assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)>
<Assembly: XmlnsDefinition("http://schemas.lepo.co/wpfui/2022/xaml", "Wpf.Ui.Controls")>
<Assembly: XmlnsDefinition("http://schemas.lepo.co/wpfui/2022/xaml", "Wpf.Ui.Markup")>
<Assembly: XmlnsPrefix("http://schemas.lepo.co/wpfui/2022/xaml", "ui")>
