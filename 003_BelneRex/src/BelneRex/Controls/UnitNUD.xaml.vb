' Hosts a numeric entry control's bindable state as WPF dependency properties: a nullable value,
' its range, step size, read-only flag, and the unit category, system and label. Each CLR property
' only forwards to GetValue/SetValue on its registered field, so values set by bindings, styles or
' XAML, which bypass the wrappers, are read back the same way. The constructor must run
' InitializeComponent so that the markup half of this partial class is loaded.
Imports System.Windows
Imports AlreTor

Namespace BelneRex.Controls
Partial Public Class UnitNUD

    '--- 依存関係プロパティの定義
    Public Shared ReadOnly ValueProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Value), GetType(Double?), GetType(UnitNUD),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))
    ''' <summary>
    ''' Defaults to Double.MinValue, and MaximumProperty to Double.MaxValue, so an unset range
    ''' places no practical limit.
    ''' </summary>
    Public Shared ReadOnly MinimumProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Minimum), GetType(Double), GetType(UnitNUD),
            New PropertyMetadata(Double.MinValue))
    Public Shared ReadOnly MaximumProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Maximum), GetType(Double), GetType(UnitNUD),
            New PropertyMetadata(Double.MaxValue))
    ''' <summary>
    ''' Default step of 0.1 per increment when no Interval is given.
    ''' </summary>
    Public Shared ReadOnly IntervalProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Interval), GetType(Double), GetType(UnitNUD),
            New PropertyMetadata(0.1))
    Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(IsReadOnly), GetType(Boolean), GetType(UnitNUD),
            New PropertyMetadata(False))
    ''' <summary>
    ''' Unit category and unit system are separate settings, defaulting to Length and Metric.
    ''' </summary>
    Public Shared ReadOnly UnitCategoryProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(UnitCategory), GetType(UnitCategory), GetType(UnitNUD),
            New PropertyMetadata(UnitCategory.Length))
    Public Shared ReadOnly UnitSystemProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(UnitSystem), GetType(Pat_Enums.UnitSystemEnum), GetType(UnitNUD),
            New PropertyMetadata(Pat_Enums.UnitSystemEnum.Metric))
    ''' <summary>
    ''' Defaults to an empty string rather than Nothing, so CStr in the getter yields "" when no
    ''' label is set.
    ''' </summary>
    Public Shared ReadOnly UnitLabelProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(UnitLabel), GetType(String), GetType(UnitNUD),
            New PropertyMetadata(String.Empty))

    '--- プロパティの定義
    Public Property Value As Double?
        Get
            ' A null stored value casts back to Nothing rather than 0, keeping "no entry" distinct
            ' from zero.
            Return CType(GetValue(ValueProperty), Double?)
        End Get
        Set(value As Double?)
            ' Because ValueProperty binds two-way by default, a value written here is pushed back
            ' to the bound source without Mode=TwoWay in the binding.
            SetValue(ValueProperty, value)
        End Set
    End Property
    Public Property Minimum As Double
        Get
            Return CDbl(GetValue(MinimumProperty))
        End Get
        Set(value As Double)
            SetValue(MinimumProperty, value)
        End Set
    End Property
    Public Property Maximum As Double
        Get
            Return CDbl(GetValue(MaximumProperty))
        End Get
        Set(value As Double)
            SetValue(MaximumProperty, value)
        End Set
    End Property
    Public Property Interval As Double
        Get
            Return CDbl(GetValue(IntervalProperty))
        End Get
        Set(value As Double)
            SetValue(IntervalProperty, value)
        End Set
    End Property
    Public Property IsReadOnly As Boolean
        Get
            Return CBool(GetValue(IsReadOnlyProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsReadOnlyProperty, value)
        End Set
    End Property
    Public Property UnitCategory As UnitCategory
        Get
            Return CType(GetValue(UnitCategoryProperty), UnitCategory)
        End Get
        Set(value As UnitCategory)
            SetValue(UnitCategoryProperty, value)
        End Set
    End Property
    Public Property UnitSystem As Pat_Enums.UnitSystemEnum
        Get
            Return CType(GetValue(UnitSystemProperty), Pat_Enums.UnitSystemEnum)
        End Get
        Set(value As Pat_Enums.UnitSystemEnum)
            SetValue(UnitSystemProperty, value)
        End Set
    End Property
    Public Property UnitLabel As String
        Get
            Return CStr(GetValue(UnitLabelProperty))
        End Get
        Set(value As String)
            SetValue(UnitLabelProperty, value)
        End Set
    End Property

#Region " Konstruktorと初期化メソッド "
    ''' <summary>
    ''' InitializeComponent must come first so that parts defined in the markup exist before
    ''' anything else touches the control.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
#End Region

End Class
End Namespace
