// Stand-in for CustomDialog.Wpf: DialogFrame, the titled frame a dialog window puts its content in.
using System.Windows;
using System.Windows.Controls;

namespace CustomDialog.Wpf
{
    public partial class DialogFrame : ContentControl
    {
        public static readonly DependencyProperty TitleProperty = DependencyProperty.Register("Title", typeof(string), typeof(DialogFrame), new PropertyMetadata(string.Empty));
        public string Title { get { return (string)GetValue(TitleProperty); } set { SetValue(TitleProperty, value); } }
    }
}
