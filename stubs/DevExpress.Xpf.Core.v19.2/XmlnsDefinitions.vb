' Stand-in for DevExpress WPF (DevExpress.Xpf.Core.v19.2 and the DevExpress assemblies it stands for here):
' the XAML namespace URIs that src/*.xaml uses, mapped to the stand-in namespaces.
Imports System.Windows.Markup
