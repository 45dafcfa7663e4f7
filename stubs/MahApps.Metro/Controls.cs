// Stand-in for MahApps.Metro (WPF controls and helpers): each control derives from the WPF control it looks like and
// keeps the values the XAML and code set; the numeric box steps its value for real.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;

[assembly: XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/controls", "MahApps.Metro.Controls")]
[assembly: XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/controls", "MahApps.Metro.Controls.Dialogs")]
[assembly: XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/iconpacks", "MahApps.Metro.IconPacks")]
[assembly: XmlnsPrefix("http://metro.mahapps.com/winfx/xaml/controls", "mah")]

namespace MahApps.Metro.Controls
{
    public delegate void NumericUpDownChangedRoutedEventHandler(object sender, NumericUpDownChangedRoutedEventArgs args);

    public partial class NumericUpDownChangedRoutedEventArgs : RoutedEventArgs
    {
        public NumericUpDownChangedRoutedEventArgs(RoutedEvent routedEvent, double interval) : base(routedEvent) { Interval = interval; }
        public double Interval { get; set; }
    }

    /// <summary>Number box with up/down steps.</summary>
    public partial class NumericUpDown : Control
    {
        public static readonly RoutedEvent ValueIncrementedEvent = EventManager.RegisterRoutedEvent("ValueIncrement", RoutingStrategy.Bubble, typeof(NumericUpDownChangedRoutedEventHandler), typeof(NumericUpDown));
        public static readonly RoutedEvent ValueDecrementedEvent = EventManager.RegisterRoutedEvent("ValueDecrement", RoutingStrategy.Bubble, typeof(NumericUpDownChangedRoutedEventHandler), typeof(NumericUpDown));
        public static readonly RoutedEvent ValueChangedEvent = EventManager.RegisterRoutedEvent("ValueChanged", RoutingStrategy.Bubble, typeof(RoutedPropertyChangedEventHandler<double?>), typeof(NumericUpDown));

        public event NumericUpDownChangedRoutedEventHandler ValueIncremented { add { AddHandler(ValueIncrementedEvent, value); } remove { RemoveHandler(ValueIncrementedEvent, value); } }
        public event NumericUpDownChangedRoutedEventHandler ValueDecremented { add { AddHandler(ValueDecrementedEvent, value); } remove { RemoveHandler(ValueDecrementedEvent, value); } }
        public event RoutedPropertyChangedEventHandler<double?> ValueChanged { add { AddHandler(ValueChangedEvent, value); } remove { RemoveHandler(ValueChangedEvent, value); } }

        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register("Value", typeof(double?), typeof(NumericUpDown),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnValueChanged, CoerceValue));
        public static readonly DependencyProperty MinimumProperty = DependencyProperty.Register("Minimum", typeof(double), typeof(NumericUpDown), new PropertyMetadata(double.MinValue));
        public static readonly DependencyProperty MaximumProperty = DependencyProperty.Register("Maximum", typeof(double), typeof(NumericUpDown), new PropertyMetadata(double.MaxValue));
        public static readonly DependencyProperty IntervalProperty = DependencyProperty.Register("Interval", typeof(double), typeof(NumericUpDown), new PropertyMetadata(1.0));
        public static readonly DependencyProperty StringFormatProperty = DependencyProperty.Register("StringFormat", typeof(string), typeof(NumericUpDown), new PropertyMetadata(string.Empty));
        public static readonly DependencyProperty IsReadOnlyProperty = DependencyProperty.Register("IsReadOnly", typeof(bool), typeof(NumericUpDown));
        public static readonly DependencyProperty HideUpDownButtonsProperty = DependencyProperty.Register("HideUpDownButtons", typeof(bool), typeof(NumericUpDown));
        public static readonly DependencyProperty TextAlignmentProperty = DependencyProperty.Register("TextAlignment", typeof(TextAlignment), typeof(NumericUpDown));

        public double? Value { get { return (double?)GetValue(ValueProperty); } set { SetValue(ValueProperty, value); } }
        public double Minimum { get { return (double)GetValue(MinimumProperty); } set { SetValue(MinimumProperty, value); } }
        public double Maximum { get { return (double)GetValue(MaximumProperty); } set { SetValue(MaximumProperty, value); } }
        public double Interval { get { return (double)GetValue(IntervalProperty); } set { SetValue(IntervalProperty, value); } }
        public string StringFormat { get { return (string)GetValue(StringFormatProperty); } set { SetValue(StringFormatProperty, value); } }
        public bool IsReadOnly { get { return (bool)GetValue(IsReadOnlyProperty); } set { SetValue(IsReadOnlyProperty, value); } }
        public bool HideUpDownButtons { get { return (bool)GetValue(HideUpDownButtonsProperty); } set { SetValue(HideUpDownButtonsProperty, value); } }
        public TextAlignment TextAlignment { get { return (TextAlignment)GetValue(TextAlignmentProperty); } set { SetValue(TextAlignmentProperty, value); } }

        private static object CoerceValue(DependencyObject d, object value)
        {
            if (value == null) return null;
            var n = (NumericUpDown)d; double v = (double)value;
            return Math.Max(n.Minimum, Math.Min(n.Maximum, v));
        }

        private static void OnValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var n = (NumericUpDown)d;
            n.RaiseEvent(new RoutedPropertyChangedEventArgs<double?>((double?)e.OldValue, (double?)e.NewValue, ValueChangedEvent));
        }

        /// <summary>Raises the step event, then steps the value by the interval (up for +1, down for -1).</summary>
        public void ChangeValueWithSpeedUp(bool toPositive)
        {
            RaiseEvent(new NumericUpDownChangedRoutedEventArgs(toPositive ? ValueIncrementedEvent : ValueDecrementedEvent, Interval));
            Value = (Value ?? 0) + (toPositive ? Interval : -Interval);
        }

        /// <summary>Selects the text of the box (there is no text box part without a template).</summary>
        public void SelectAll() { }
    }

    public enum Position { Left, Right, Top, Bottom }

    /// <summary>Panel that slides in from a window edge.</summary>
    public partial class Flyout : HeaderedContentControl
    {
        public static readonly DependencyProperty IsOpenProperty = DependencyProperty.Register("IsOpen", typeof(bool), typeof(Flyout),
            new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((Flyout)d).IsOpenChanged?.Invoke(d, new RoutedEventArgs())));
        public static readonly DependencyProperty PositionProperty = DependencyProperty.Register("Position", typeof(Position), typeof(Flyout));
        public static readonly DependencyProperty IsModalProperty = DependencyProperty.Register("IsModal", typeof(bool), typeof(Flyout));
        public static readonly DependencyProperty IsPinnedProperty = DependencyProperty.Register("IsPinned", typeof(bool), typeof(Flyout), new PropertyMetadata(true));
        public static readonly DependencyProperty CloseButtonVisibilityProperty = DependencyProperty.Register("CloseButtonVisibility", typeof(Visibility), typeof(Flyout));

        public bool IsOpen { get { return (bool)GetValue(IsOpenProperty); } set { SetValue(IsOpenProperty, value); } }
        public Position Position { get { return (Position)GetValue(PositionProperty); } set { SetValue(PositionProperty, value); } }
        public bool IsModal { get { return (bool)GetValue(IsModalProperty); } set { SetValue(IsModalProperty, value); } }
        public bool IsPinned { get { return (bool)GetValue(IsPinnedProperty); } set { SetValue(IsPinnedProperty, value); } }
        public Visibility CloseButtonVisibility { get { return (Visibility)GetValue(CloseButtonVisibilityProperty); } set { SetValue(CloseButtonVisibilityProperty, value); } }
        public event RoutedEventHandler IsOpenChanged;
    }

    public partial class FlyoutsControl : ItemsControl { }

    public partial class MetroTabControl : TabControl { }

    public partial class MetroAnimatedTabControl : MetroTabControl { }

    public partial class MetroTabItem : TabItem { }

    public partial class MetroWindow : Window { }

    /// <summary>Attached text box options.</summary>
    public static partial class TextBoxHelper
    {
        public static readonly DependencyProperty ClearTextButtonProperty = DependencyProperty.RegisterAttached("ClearTextButton", typeof(bool), typeof(TextBoxHelper));
        public static readonly DependencyProperty WatermarkProperty = DependencyProperty.RegisterAttached("Watermark", typeof(object), typeof(TextBoxHelper));
        public static bool GetClearTextButton(DependencyObject o) { return (bool)o.GetValue(ClearTextButtonProperty); }
        public static void SetClearTextButton(DependencyObject o, bool v) { o.SetValue(ClearTextButtonProperty, v); }
        public static object GetWatermark(DependencyObject o) { return o.GetValue(WatermarkProperty); }
        public static void SetWatermark(DependencyObject o, object v) { o.SetValue(WatermarkProperty, v); }
    }

    /// <summary>Attached header colours for headered controls (expanders, group boxes).</summary>
    public static partial class HeaderedControlHelper
    {
        public static readonly DependencyProperty HeaderBackgroundProperty = DependencyProperty.RegisterAttached("HeaderBackground", typeof(Brush), typeof(HeaderedControlHelper));
        public static readonly DependencyProperty HeaderForegroundProperty = DependencyProperty.RegisterAttached("HeaderForeground", typeof(Brush), typeof(HeaderedControlHelper));
        public static Brush GetHeaderBackground(UIElement o) { return (Brush)o.GetValue(HeaderBackgroundProperty); }
        public static void SetHeaderBackground(UIElement o, Brush v) { o.SetValue(HeaderBackgroundProperty, v); }
        public static Brush GetHeaderForeground(UIElement o) { return (Brush)o.GetValue(HeaderForegroundProperty); }
        public static void SetHeaderForeground(UIElement o, Brush v) { o.SetValue(HeaderForegroundProperty, v); }
    }
}

// Namespaces the callers import (no member used from them).
namespace MahApps.Metro { internal static partial class NamespaceMarker { } }
namespace MahApps.Metro.Actions { internal static partial class NamespaceMarker { } }
namespace MahApps.Metro.Controls.Dialogs { internal static partial class NamespaceMarker { } }
namespace MahApps.Metro.IconPacks { internal static partial class NamespaceMarker { } }
