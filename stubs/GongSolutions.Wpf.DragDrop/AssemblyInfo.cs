// Stand-in for GongSolutions.Wpf.DragDrop, written from the project's own calls: 003's XAML names
// DragDrop under the dd XML namespace.
using System.Windows.Markup;

[assembly: XmlnsDefinition("urn:gong-wpf-dragdrop", "GongSolutions.Wpf.DragDrop")]
