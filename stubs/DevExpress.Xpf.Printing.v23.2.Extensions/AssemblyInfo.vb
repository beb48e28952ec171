' Stand-in for the DevExpress WPF v23.2 printing extensions: maps the printing XAML namespace (the XAML declares it but uses no printing type).
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/printing", "DevExpress.Xpf.Printing")>
