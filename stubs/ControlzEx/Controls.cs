// Stand-in for ControlzEx (WPF window helpers): the window caption buttons control that styles target.
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("urn:controlzex", "ControlzEx")]

namespace ControlzEx
{
    /// <summary>Minimise / maximise / close buttons of a window caption.</summary>
    public partial class WindowButtonCommands : ContentControl { }
}
