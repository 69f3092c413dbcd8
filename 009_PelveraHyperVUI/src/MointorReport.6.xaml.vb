' Holds the state of one performance-counter report as WPF dependency properties, so that bound
' controls can read it, update it and get change notifications. Each shared DependencyProperty
' field registers one named value against CounterReport, and a matching instance property reads
' and writes that value through GetValue and SetValue. The values cover the counter being shown
' (name, instance, host or VM name, timestamp, value), a list of PerfCounter samples, four
' parallel sets of visibility, checked and enabled flags for column, bar, line and data views, and
' a height and width. No registration passes metadata, callbacks or coercion, so each value is
' stored exactly as given and no property reacts to another.
Imports System.Windows
Imports Hyper_V_Suite_Common
Imports System.Windows.Markup
Imports System.Windows.Forms
Imports System.Management

''' <summary>
''' Inherits DependencyObject, not a UI element, so Height, Width and Visibility here are its own
''' plain values and are not tied to any layout; like any DependencyObject, an instance may only be
''' read or written on the thread that created it.
''' </summary>
Public Class CounterReport
    Inherits DependencyObject

    ''' <summary>
    ''' Registration happens once, when the type is first used; each name must be unique for this
    ''' owner type, because registering a name twice throws during type initialization and leaves
    ''' the class unusable.
    ''' </summary>
    Public Shared ReadOnly _counterData As DependencyProperty = DependencyProperty.Register("CounterData", GetType(List(Of PerfCounter)), GetType(CounterReport))
    Public Shared ReadOnly _instance As DependencyProperty = DependencyProperty.Register("InstanceName", GetType(String), GetType(CounterReport))
    Public Shared ReadOnly _countername As DependencyProperty = DependencyProperty.Register("CounterName", GetType(String), GetType(CounterReport))
    ''' <summary>
    ''' Visibility values are stored as String rather than the Visibility enum, so the text stored
    ''' here must be something the bound target can convert.
    ''' </summary>
    Public Shared ReadOnly _visibility As DependencyProperty = DependencyProperty.Register("Visibility", GetType(String), GetType(CounterReport))
    Public Shared ReadOnly _counter As DependencyProperty = DependencyProperty.Register("Counter", GetType(String), GetType(CounterReport))
    ''' <summary>
    ''' With no metadata supplied, an unset value-type property returns its type default:
    ''' Date.MinValue here, 0.0 for the Double properties and False for the Boolean ones.
    ''' </summary>
    Public Shared ReadOnly _timeStamp As DependencyProperty = DependencyProperty.Register("TimeStamp", GetType(Date), GetType(CounterReport))
    Public Shared ReadOnly _countervalue As DependencyProperty = DependencyProperty.Register("CounterValue", GetType(Double), GetType(CounterReport))
    Public Shared ReadOnly _hostvmname As DependencyProperty = DependencyProperty.Register("HostVMName", GetType(String), GetType(CounterReport))
    Public Shared ReadOnly _counterinstance As DependencyProperty = DependencyProperty.Register("CounterInstance", GetType(String), GetType(CounterReport))

    ''' <summary>
    ''' The Column, Line, Bar and Data entries form four parallel groups, and the visibility,
    ''' checked and enabled sets below follow the same pattern; nothing in this class keeps the
    ''' groups consistent with each other.
    ''' </summary>
    Public Shared ReadOnly _columnvisibility As DependencyProperty = DependencyProperty.Register("ColumnVisibility", GetType(String), GetType(CounterReport))
    Public Shared ReadOnly _linevisibility As DependencyProperty = DependencyProperty.Register("LineVisibility", GetType(String), GetType(CounterReport))
    Public Shared ReadOnly _barvisibility As DependencyProperty = DependencyProperty.Register("BarVisibility", GetType(String), GetType(CounterReport))
    Public Shared ReadOnly _datavisibility As DependencyProperty = DependencyProperty.Register("DataVisibility", GetType(String), GetType(CounterReport))

    ''' <summary>
    ''' These Boolean flags are independent values, so setting one to True does not clear the
    ''' others.
    ''' </summary>
    Public Shared ReadOnly _columnchecked As DependencyProperty = DependencyProperty.Register("ColumnChecked", GetType(Boolean), GetType(CounterReport))
    Public Shared ReadOnly _barchecked As DependencyProperty = DependencyProperty.Register("BarChecked", GetType(Boolean), GetType(CounterReport))
    Public Shared ReadOnly _linechecked As DependencyProperty = DependencyProperty.Register("LineChecked", GetType(Boolean), GetType(CounterReport))
    Public Shared ReadOnly _datachecked As DependencyProperty = DependencyProperty.Register("DataChecked", GetType(Boolean), GetType(CounterReport))

    ''' <summary>
    ''' Height and Width are plain Double values with no validation, so negative or NaN sizes are
    ''' stored as given.
    ''' </summary>
    Public Shared ReadOnly _height As DependencyProperty = DependencyProperty.Register("Height", GetType(Double), GetType(CounterReport))
    Public Shared ReadOnly _width As DependencyProperty = DependencyProperty.Register("Width", GetType(Double), GetType(CounterReport))

    ''' <summary>
    ''' The enabled flags are stored separately from the checked flags, so an entry can be checked
    ''' while it is disabled.
    ''' </summary>
    Public Shared ReadOnly _columnenabled As DependencyProperty = DependencyProperty.Register("ColumnEnabled", GetType(Boolean), GetType(CounterReport))
    Public Shared ReadOnly _barenabled As DependencyProperty = DependencyProperty.Register("BarEnabled", GetType(Boolean), GetType(CounterReport))
    Public Shared ReadOnly _lineenabled As DependencyProperty = DependencyProperty.Register("LineEnabled", GetType(Boolean), GetType(CounterReport))
    Public Shared ReadOnly _dataenabled As DependencyProperty = DependencyProperty.Register("DataEnabled", GetType(Boolean), GetType(CounterReport))

    ''' <summary>
    ''' Also stored as text, in the same way as the other visibility properties.
    ''' </summary>
    Public Shared ReadOnly _ListBoxItemVisibility As DependencyProperty = DependencyProperty.Register("ListBoxItemVisibility", GetType(String), GetType(CounterReport))

    ''' <summary>
    ''' The getter hands back the stored list object itself, so changes to its items raise no
    ''' property change; only assigning a different list does.
    ''' </summary>
    Public Property CounterData() As List(Of PerfCounter)
        Get
            ' Returns the Object from GetValue without an explicit cast and relies on an implicit
            ' conversion to List(Of PerfCounter).
            Return GetValue(_counterData)
        End Get
        Set(ByVal value As List(Of PerfCounter))
            SetValue(_counterData, value)
        End Set
    End Property

    ''' <summary>
    ''' Data binding and XAML call GetValue and SetValue directly and skip these wrappers, so logic
    ''' added to a setter would not run for bound updates.
    ''' </summary>
    Public Property InstanceName() As String
        Get
            Return CStr(GetValue(_instance))
        End Get
        Set(ByVal value As String)
            SetValue(_instance, value)
        End Set
    End Property

    Public Property CounterName() As String
        Get
            Return CStr(GetValue(_countername))
        End Get
        Set(ByVal value As String)
            SetValue(_countername, value)
        End Set
    End Property

    ''' <summary>
    ''' This property belongs to this class and is separate from any element's own Visibility
    ''' property.
    ''' </summary>
    Public Property Visibility() As String
        Get
            Return CStr(GetValue(_visibility))
        End Get
        Set(ByVal value As String)
            SetValue(_visibility, value)
        End Set
    End Property

    Public Property Counter() As String
        Get
            Return CStr(GetValue(_counter))
        End Get
        Set(ByVal value As String)
            SetValue(_counter, value)
        End Set
    End Property

    Public Property TimeStamp() As Date
        Get
            ' CDate on the stored value gives Date.MinValue until a timestamp is set, because the
            ' property system returns the registered type's default.
            Return CDate(GetValue(_timeStamp))
        End Get
        Set(ByVal value As Date)
            SetValue(_timeStamp, value)
        End Set
    End Property

    Public Property CounterValue() As Double
        Get
            ' Reads 0.0 until a value is written, so a real zero reading cannot be told apart from
            ' an unset value.
            Return CDbl(GetValue(_countervalue))
        End Get
        Set(ByVal value As Double)
            SetValue(_countervalue, value)
        End Set
    End Property

    Public Property HostVMName() As String
        Get
            Return CStr(GetValue(_hostvmname))
        End Get
        Set(ByVal value As String)
            SetValue(_hostvmname, value)
        End Set
    End Property

    Public Property CounterInstance() As String
        Get
            Return CStr(GetValue(_counterinstance))
        End Get
        Set(ByVal value As String)
            SetValue(_counterinstance, value)
        End Set
    End Property

    Public Property ColumnVisibility() As String
        Get
            Return CStr(GetValue(_columnvisibility))
        End Get
        Set(ByVal value As String)
            SetValue(_columnvisibility, value)
        End Set
    End Property

    Public Property LineVisibility() As String
        Get
            Return CStr(GetValue(_linevisibility))
        End Get
        Set(ByVal value As String)
            SetValue(_linevisibility, value)
        End Set
    End Property

    Public Property BarVisibility() As String
        Get
            Return CStr(GetValue(_barvisibility))
        End Get
        Set(ByVal value As String)
            SetValue(_barvisibility, value)
        End Set
    End Property

    Public Property DataVisibility() As String
        Get
            Return CStr(GetValue(_datavisibility))
        End Get
        Set(ByVal value As String)
            SetValue(_datavisibility, value)
        End Set
    End Property

    Public Property ColumnChecked() As Boolean
        Get
            Return CBool(GetValue(_columnchecked))
        End Get
        Set(ByVal value As Boolean)
            SetValue(_columnchecked, value)
        End Set
    End Property

    Public Property BarChecked() As Boolean
        Get
            Return CBool(GetValue(_barchecked))
        End Get
        Set(ByVal value As Boolean)
            SetValue(_barchecked, value)
        End Set
    End Property

    Public Property LineChecked() As Boolean
        Get
            Return CBool(GetValue(_linechecked))
        End Get
        Set(ByVal value As Boolean)
            SetValue(_linechecked, value)
        End Set
    End Property

    Public Property DataChecked() As Boolean
        Get
            Return CBool(GetValue(_datachecked))
        End Get
        Set(ByVal value As Boolean)
            SetValue(_datachecked, value)
        End Set
    End Property

    Public Property Height() As Double
        Get
            ' An unset height reads as 0.0, not as Double.NaN, because the registration supplies
            ' no default.
            Return CDbl(GetValue(_height))
        End Get
        Set(ByVal value As Double)
            SetValue(_height, value)
        End Set
    End Property

    Public Property Width() As Double
        Get
            Return CDbl(GetValue(_width))
        End Get
        Set(ByVal value As Double)
            SetValue(_width, value)
        End Set
    End Property

    Public Property ColumnEnabled() As Boolean
        Get
            ' False until set, so every view option starts disabled unless a caller turns it on.
            Return CBool(GetValue(_columnenabled))
        End Get
        Set(ByVal value As Boolean)
            SetValue(_columnenabled, value)
        End Set
    End Property

    Public Property BarEnabled() As Boolean
        Get
            Return CBool(GetValue(_barenabled))
        End Get
        Set(ByVal value As Boolean)
            SetValue(_barenabled, value)
        End Set
    End Property

    Public Property LineEnabled() As Boolean
        Get
            Return CBool(GetValue(_lineenabled))
        End Get
        Set(ByVal value As Boolean)
            SetValue(_lineenabled, value)
        End Set
    End Property

    Public Property DataEnabled() As Boolean
        Get
            Return CBool(GetValue(_dataenabled))
        End Get
        Set(ByVal value As Boolean)
            SetValue(_dataenabled, value)
        End Set
    End Property

    Public Property ListBoxItemVisibility() As String
        Get
            ' Reads Nothing until a string is assigned, because the registration gives String
            ' properties no default text.
            Return CStr(GetValue(_ListBoxItemVisibility))
        End Get
        Set(ByVal value As String)
            SetValue(_ListBoxItemVisibility, value)
        End Set
    End Property

End Class
