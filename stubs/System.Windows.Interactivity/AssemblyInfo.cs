// Stand-in for System.Windows.Interactivity, written from the project's own calls: 007's XAML names
// these types under the interactivity XML namespace.
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.microsoft.com/expression/2010/interactivity", "System.Windows.Interactivity")]
