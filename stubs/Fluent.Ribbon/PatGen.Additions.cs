// Stand-in additions for Fluent.Ribbon that PatGen's main window sets on its split buttons.
using System.Windows;

namespace Fluent
{
    public partial class DropDownButton
    {
        public static readonly DependencyProperty MediumIconProperty = DependencyProperty.Register("MediumIcon", typeof(object), typeof(DropDownButton));
        public object MediumIcon { get { return GetValue(MediumIconProperty); } set { SetValue(MediumIconProperty, value); } }
        public string KeyTip { get; set; }
    }
}
