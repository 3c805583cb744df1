' Wraps a combo-box style user control whose item source, display path, value path and selected
' value are WPF dependency properties, so a parent view can set or bind them in XAML.
Imports System.Windows
Imports System.Windows.Controls

Public Class LocalComboBoxControl
    Inherits UserControl

    ''' <summary>
    ''' Registered without metadata, so each property defaults to Nothing and has no change
    ''' callback. The registered name must match the CLR wrapper's name for XAML to resolve it.
    ''' </summary>
    Public Shared ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(LocalComboBoxControl))
    Public Shared DisplayMemberPathProperty As DependencyProperty = DependencyProperty.Register("DisplayMemberPath", GetType(String), GetType(LocalComboBoxControl))
    Public Shared SelectedValuePathProperty As DependencyProperty = DependencyProperty.Register("SelectedValuePath", GetType(String), GetType(LocalComboBoxControl))
    Public Shared SelectedValueProperty As DependencyProperty = DependencyProperty.Register("SelectedValue", GetType(Object), GetType(LocalComboBoxControl))

    ''' <summary>
    ''' WPF bindings call GetValue and SetValue directly and bypass these wrappers, so logic added
    ''' to a setter would not run for bound values.
    ''' </summary>
    Public Property ItemsSource As IEnumerable
        Get
            Return GetValue(ItemsSourceProperty)
        End Get
        Set(ByVal value As IEnumerable)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property
    Public Property DisplayMemberPath As String
        Get
            Return GetValue(DisplayMemberPathProperty)
        End Get
        Set(ByVal value As String)
            SetValue(DisplayMemberPathProperty, value)
        End Set
    End Property
    Public Property SelectedValuePath As String
        Get
            Return GetValue(SelectedValuePathProperty)
        End Get
        Set(ByVal value As String)
            SetValue(SelectedValuePathProperty, value)
        End Set
    End Property
    Public Property SelectedValue As Object
        Get
            Return GetValue(SelectedValueProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(SelectedValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' InitializeComponent loads the control's XAML and must run before any named child is used.
    ''' </summary>
    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

End Class
