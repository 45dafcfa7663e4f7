// Stand-in for Fluent.Ribbon (WPF ribbon controls, assembly Fluent): each control derives from the WPF control it
// looks like and adds the ribbon properties the XAML and code set. No ribbon look is drawn.
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;

[assembly: XmlnsDefinition("urn:fluent-ribbon", "Fluent")]
[assembly: XmlnsPrefix("urn:fluent-ribbon", "Fluent")]

namespace Fluent
{
    /// <summary>Window that hosts a ribbon.</summary>
    public partial class RibbonWindow : Window
    {
        public static readonly DependencyProperty TitleBarHeightProperty = DependencyProperty.Register("TitleBarHeight", typeof(double), typeof(RibbonWindow), new PropertyMetadata(30.0));
        public static readonly DependencyProperty WindowTitleBrushProperty = DependencyProperty.Register("WindowTitleBrush", typeof(Brush), typeof(RibbonWindow));
        public static readonly DependencyProperty NonActiveWindowTitleBrushProperty = DependencyProperty.Register("NonActiveWindowTitleBrush", typeof(Brush), typeof(RibbonWindow));
        public static readonly DependencyProperty WindowTitleAlignmentProperty = DependencyProperty.Register("WindowTitleAlignment", typeof(HorizontalAlignment), typeof(RibbonWindow));

        public double TitleBarHeight { get { return (double)GetValue(TitleBarHeightProperty); } set { SetValue(TitleBarHeightProperty, value); } }
        public Brush WindowTitleBrush { get { return (Brush)GetValue(WindowTitleBrushProperty); } set { SetValue(WindowTitleBrushProperty, value); } }
        public Brush NonActiveWindowTitleBrush { get { return (Brush)GetValue(NonActiveWindowTitleBrushProperty); } set { SetValue(NonActiveWindowTitleBrushProperty, value); } }
        public HorizontalAlignment WindowTitleAlignment { get { return (HorizontalAlignment)GetValue(WindowTitleAlignmentProperty); } set { SetValue(WindowTitleAlignmentProperty, value); } }
    }

    /// <summary>The ribbon: tabs (content), application menu and quick access items.</summary>
    [ContentProperty("Tabs")]
    public partial class Ribbon : Control
    {
        public ObservableCollection<RibbonTabItem> Tabs { get; } = new ObservableCollection<RibbonTabItem>();
        public ObservableCollection<QuickAccessMenuItem> QuickAccessItems { get; } = new ObservableCollection<QuickAccessMenuItem>();
        public static readonly DependencyProperty MenuProperty = DependencyProperty.Register("Menu", typeof(UIElement), typeof(Ribbon));
        public UIElement Menu { get { return (UIElement)GetValue(MenuProperty); } set { SetValue(MenuProperty, value); } }
        public bool CanCustomizeRibbon { get; set; } = true;
        public bool IsQuickAccessToolBarVisible { get; set; } = true;
    }

    public partial class RibbonTabItem : HeaderedItemsControl { }

    public partial class RibbonGroupBox : HeaderedItemsControl { }

    /// <summary>The application menu (backstage) that opens over the window.</summary>
    public partial class Backstage : ContentControl
    {
        public static readonly DependencyProperty IsOpenProperty = DependencyProperty.Register("IsOpen", typeof(bool), typeof(Backstage));
        public bool IsOpen { get { return (bool)GetValue(IsOpenProperty); } set { SetValue(IsOpenProperty, value); } }
        public object Header { get; set; }
    }

    public partial class BackstageTabControl : System.Windows.Controls.Primitives.Selector { }

    public partial class BackstageTabItem : HeaderedContentControl { }

    /// <summary>Attached icon alignment used in styles.</summary>
    public static partial class IconHelper
    {
        public static readonly DependencyProperty VerticalAlignmentProperty = DependencyProperty.RegisterAttached("VerticalAlignment", typeof(VerticalAlignment), typeof(IconHelper), new PropertyMetadata(VerticalAlignment.Center));
        public static readonly DependencyProperty HorizontalAlignmentProperty = DependencyProperty.RegisterAttached("HorizontalAlignment", typeof(HorizontalAlignment), typeof(IconHelper), new PropertyMetadata(HorizontalAlignment.Center));
        public static VerticalAlignment GetVerticalAlignment(DependencyObject o) { return (VerticalAlignment)o.GetValue(VerticalAlignmentProperty); }
        public static void SetVerticalAlignment(DependencyObject o, VerticalAlignment v) { o.SetValue(VerticalAlignmentProperty, v); }
        public static HorizontalAlignment GetHorizontalAlignment(DependencyObject o) { return (HorizontalAlignment)o.GetValue(HorizontalAlignmentProperty); }
        public static void SetHorizontalAlignment(DependencyObject o, HorizontalAlignment v) { o.SetValue(HorizontalAlignmentProperty, v); }
    }

    public partial class Button : System.Windows.Controls.Button
    {
        public static readonly DependencyProperty HeaderProperty = DependencyProperty.Register("Header", typeof(object), typeof(Button));
        public static readonly DependencyProperty IconProperty = DependencyProperty.Register("Icon", typeof(object), typeof(Button));
        public static readonly DependencyProperty LargeIconProperty = DependencyProperty.Register("LargeIcon", typeof(object), typeof(Button));
        public object Header { get { return GetValue(HeaderProperty); } set { SetValue(HeaderProperty, value); } }
        public object Icon { get { return GetValue(IconProperty); } set { SetValue(IconProperty, value); } }
        public object LargeIcon { get { return GetValue(LargeIconProperty); } set { SetValue(LargeIconProperty, value); } }
        public string Size { get; set; }
    }

    public partial class ToggleButton : System.Windows.Controls.Primitives.ToggleButton
    {
        public static readonly DependencyProperty HeaderProperty = DependencyProperty.Register("Header", typeof(object), typeof(ToggleButton));
        public static readonly DependencyProperty IconProperty = DependencyProperty.Register("Icon", typeof(object), typeof(ToggleButton));
        public static readonly DependencyProperty LargeIconProperty = DependencyProperty.Register("LargeIcon", typeof(object), typeof(ToggleButton));
        public object Header { get { return GetValue(HeaderProperty); } set { SetValue(HeaderProperty, value); } }
        public object Icon { get { return GetValue(IconProperty); } set { SetValue(IconProperty, value); } }
        public object LargeIcon { get { return GetValue(LargeIconProperty); } set { SetValue(LargeIconProperty, value); } }
        public string GroupName { get; set; }
    }

    /// <summary>Button that opens a list of items.</summary>
    public partial class DropDownButton : ItemsControl
    {
        public static readonly DependencyProperty HeaderProperty = DependencyProperty.Register("Header", typeof(object), typeof(DropDownButton));
        public static readonly DependencyProperty IconProperty = DependencyProperty.Register("Icon", typeof(object), typeof(DropDownButton));
        public static readonly DependencyProperty LargeIconProperty = DependencyProperty.Register("LargeIcon", typeof(object), typeof(DropDownButton));
        public static readonly DependencyProperty IsDropDownOpenProperty = DependencyProperty.Register("IsDropDownOpen", typeof(bool), typeof(DropDownButton));
        public object Header { get { return GetValue(HeaderProperty); } set { SetValue(HeaderProperty, value); } }
        public object Icon { get { return GetValue(IconProperty); } set { SetValue(IconProperty, value); } }
        public object LargeIcon { get { return GetValue(LargeIconProperty); } set { SetValue(LargeIconProperty, value); } }
        public bool IsDropDownOpen { get { return (bool)GetValue(IsDropDownOpenProperty); } set { SetValue(IsDropDownOpenProperty, value); } }
    }

    /// <summary>Drop-down button with a main part that runs its own command.</summary>
    public partial class SplitButton : DropDownButton
    {
        public static readonly RoutedEvent ClickEvent = System.Windows.Controls.Primitives.ButtonBase.ClickEvent.AddOwner(typeof(SplitButton));
        public event RoutedEventHandler Click { add { AddHandler(ClickEvent, value); } remove { RemoveHandler(ClickEvent, value); } }
        public static readonly DependencyProperty CommandProperty = DependencyProperty.Register("Command", typeof(System.Windows.Input.ICommand), typeof(SplitButton));
        public System.Windows.Input.ICommand Command { get { return (System.Windows.Input.ICommand)GetValue(CommandProperty); } set { SetValue(CommandProperty, value); } }
        public object CommandParameter { get; set; }
    }

    public partial class MenuItem : System.Windows.Controls.MenuItem
    {
        public static readonly DependencyProperty DescriptionProperty = DependencyProperty.Register("Description", typeof(string), typeof(MenuItem));
        public string Description { get { return (string)GetValue(DescriptionProperty); } set { SetValue(DescriptionProperty, value); } }
    }

    /// <summary>Quick access toolbar entry; its content is the control it shows.</summary>
    public partial class QuickAccessMenuItem : MenuItem
    {
        public static readonly DependencyProperty TargetProperty = DependencyProperty.Register("Target", typeof(Control), typeof(QuickAccessMenuItem));
        public Control Target { get { return (Control)GetValue(TargetProperty); } set { SetValue(TargetProperty, value); } }
    }

    public partial class ComboBox : System.Windows.Controls.ComboBox
    {
        public static readonly DependencyProperty HeaderProperty = DependencyProperty.Register("Header", typeof(object), typeof(ComboBox));
        public object Header { get { return GetValue(HeaderProperty); } set { SetValue(HeaderProperty, value); } }
    }
}
