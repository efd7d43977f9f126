' Stand-in for the phone platform: the Silverlight core types that the app uses.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports Microsoft.Phone.Controls

Namespace System.Windows

    Public Enum Visibility
        Visible
        Collapsed
    End Enum

    Public Structure FontWeight
        Friend Weight As Integer
    End Structure

    Public NotInheritable Class FontWeights
        Public Shared ReadOnly Property ExtraBold As New FontWeight With {.Weight = 800}
    End Class

    Public Class RoutedEventArgs
        Inherits EventArgs
    End Class

    Public Class ApplicationUnhandledExceptionEventArgs
        Inherits EventArgs
        Public Sub New(ex As Exception)
            ExceptionObject = ex
        End Sub
        Public ReadOnly Property ExceptionObject As Exception
        Public Property Handled As Boolean
    End Class

    Public Enum MessageBoxButton
        OK
        OKCancel
    End Enum

    Public Enum MessageBoxResult
        OK
        Cancel
    End Enum

    Public NotInheritable Class MessageBox
        ''' <summary>
        ''' Shows the box on the phone's screen and waits for the user's answer: ok, or cancel
        ''' (back) when the box offers it.
        ''' </summary>
        Public Shared Function Show(text As String, caption As String, button As MessageBoxButton) As MessageBoxResult
            Dim phone = WindowsPhone.Phone.Current
            phone.Say("+ " & caption, "| " & text.Replace(vbCrLf, vbLf).Replace(vbLf, vbLf & "| "),
                      If(button = MessageBoxButton.OK, "[ ok ]", "[ ok ] [ cancel ]"))
            Do
                Dim answer = phone.ReadTouch()
                If answer Is Nothing OrElse answer = "back" OrElse (answer = "cancel" AndAlso button = MessageBoxButton.OKCancel) Then
                    Return MessageBoxResult.Cancel
                End If
                If answer = "ok" Then Return MessageBoxResult.OK
                phone.Say("(answer the message: " & If(button = MessageBoxButton.OK, "ok", "ok or cancel") & ")")
            Loop
        End Function
    End Class

    Public Class Application
        Public Shared ReadOnly Property Current As Application

        ''' <summary>
        ''' The dark theme's resources, there from the start as on a phone.
        ''' </summary>
        Public ReadOnly Property Resources As New Dictionary(Of String, Object) From {
            {"PhoneLightThemeVisibility", Visibility.Collapsed}, {"PhoneDarkThemeVisibility", Visibility.Visible}}
        Public ReadOnly Property ApplicationLifetimeObjects As New List(Of Object)
        Public Property RootVisual As FrameworkElement
        Public Event UnhandledException As EventHandler(Of ApplicationUnhandledExceptionEventArgs)
        Public Event [Exit] As EventHandler
        Friend Frame As PhoneApplicationFrame

        Public Sub New()
            _Current = Me
        End Sub

        Protected Sub InitializeComponent()
            LoadComponent(Me, New Uri("/" & Me.GetType().Assembly.GetName().Name & ";component/" & Me.GetType().Name & ".xaml", UriKind.Relative))
        End Sub

        ''' <summary>
        ''' Builds the component's elements from the XAML that the locator names, embedded in the
        ''' component's assembly.
        ''' </summary>
        Public Shared Sub LoadComponent(component As Object, resourceLocator As Uri)
            Dim path = resourceLocator.OriginalString
            WindowsPhone.Xaml.Load(component, path.Substring(path.IndexOf(";component/") + 11))
        End Sub

        Friend Function Unhandled(ex As Exception) As Boolean
            Dim e As New ApplicationUnhandledExceptionEventArgs(ex)
            RaiseEvent UnhandledException(Me, e)
            Return e.Handled
        End Function

        Friend Sub RaiseExit()
            RaiseEvent [Exit](Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>
    ''' An element of a page: its name, visibility, inherited DataContext, bindings and the lines
    ''' that it shows on the screen.
    ''' </summary>
    Public Class FrameworkElement
        Private _parent As FrameworkElement
        Private _dataContext As Object
        Private _hasDataContext As Boolean
        Private ReadOnly _bindings As New List(Of Binding)
        Private _source As INotifyPropertyChanged

        Public Property Name As String
        Public Property Visibility As Visibility
        Public Event Loaded As EventHandler(Of RoutedEventArgs)
        Public Event DoubleTap As EventHandler(Of GestureEventArgs)
        Friend ContextMenu As ContextMenu

        Friend Property Parent As FrameworkElement
            Get
                Return _parent
            End Get
            Set(value As FrameworkElement)
                _parent = value
                Refresh()
            End Set
        End Property

        ''' <summary>
        ''' Set here, or else the parent's.
        ''' </summary>
        Public Property DataContext As Object
            Get
                If _hasDataContext Then Return _dataContext
                Return _parent?.DataContext
            End Get
            Set(value As Object)
                _dataContext = value
                _hasDataContext = True
                Refresh()
            End Set
        End Property

        Friend Sub AddBinding(binding As Binding)
            _bindings.Add(binding)
            Refresh()
        End Sub

        ''' <summary>
        ''' Applies this element's bindings to the DataContext, follows its PropertyChanged, and
        ''' does the same for the children.
        ''' </summary>
        Friend Sub Refresh()
            If _bindings.Count > 0 Then
                Dim source = DataContext
                Dim notifier = TryCast(source, INotifyPropertyChanged)
                If notifier IsNot _source Then
                    If _source IsNot Nothing Then RemoveHandler _source.PropertyChanged, AddressOf SourceChanged
                    _source = notifier
                    If notifier IsNot Nothing Then AddHandler notifier.PropertyChanged, AddressOf SourceChanged
                End If
                For Each b In _bindings
                    b.Apply(Me, source)
                Next
            End If
            For Each child In LogicalChildren().ToList()
                child.Refresh()
            Next
        End Sub

        Private Sub SourceChanged(sender As Object, e As PropertyChangedEventArgs)
            For Each b In _bindings
                If b.Path = "" OrElse b.Path = e.PropertyName Then b.Apply(Me, DataContext)
            Next
        End Sub

        Friend Overridable Function LogicalChildren() As IEnumerable(Of FrameworkElement)
            If ContextMenu Is Nothing Then Return New FrameworkElement() {}
            Return {ContextMenu}
        End Function

        ''' <summary>
        ''' The children that the screen shows.
        ''' </summary>
        Friend Overridable Function Shown() As IEnumerable(Of FrameworkElement)
            Return LogicalChildren().Where(Function(c) c IsNot ContextMenu)
        End Function

        ''' <summary>
        ''' Adds the lines that a person reads on this element, unless it is collapsed.
        ''' </summary>
        Friend Sub ShowOn(lines As List(Of String))
            If Visibility = Visibility.Visible Then Show(lines)
        End Sub

        Friend Overridable Sub Show(lines As List(Of String))
            For Each child In Shown()
                child.ShowOn(lines)
            Next
        End Sub

        Friend Function Lines() As List(Of String)
            Dim result As New List(Of String)
            ShowOn(result)
            Return result
        End Function

        Friend ReadOnly Property TakesDoubleTap As Boolean
            Get
                Return DoubleTapEvent IsNot Nothing
            End Get
        End Property

        Friend Sub RaiseDoubleTap()
            RaiseEvent DoubleTap(Me, New GestureEventArgs)
        End Sub

        Friend Sub RaiseLoaded()
            RaiseEvent Loaded(Me, New RoutedEventArgs)
        End Sub
    End Class
End Namespace

Namespace System.Windows.Data
    ''' <summary>
    ''' {Binding Path}: the target property takes the path's value on the DataContext, or the
    ''' DataContext itself when there is no path. A path that the DataContext lacks gives Nothing,
    ''' as a failed binding does.
    ''' </summary>
    Public Class Binding
        Public Property Path As String
        Friend Target As PropertyInfo

        Friend Sub Apply(element As FrameworkElement, source As Object)
            Dim value = source
            If Path <> "" AndAlso source IsNot Nothing Then
                value = source.GetType().GetProperty(Path)?.GetValue(source)
            End If
            Target.SetValue(element, WindowsPhone.Xaml.ConvertTo(value, Target.PropertyType))
        End Sub
    End Class
End Namespace

Namespace System.Windows.Input
    Public Class GestureEventArgs
        Inherits RoutedEventArgs
    End Class
End Namespace

Namespace System.Windows.Navigation
    Public Class NavigationEventArgs
        Inherits EventArgs
    End Class

    Public Class NavigationFailedEventArgs
        Inherits EventArgs
        Public Sub New(ex As Exception)
            Exception = ex
        End Sub
        Public ReadOnly Property Exception As Exception
        Public Property Handled As Boolean
    End Class
End Namespace

Namespace System.Windows.Threading
    ''' <summary>
    ''' Ticks on the phone's one thread: the phone runs each timer that is due between touches
    ''' and while it waits.
    ''' </summary>
    Public Class DispatcherTimer
        Friend Shared ReadOnly Running As New List(Of DispatcherTimer)
        Friend Due As Date

        Public Property Interval As TimeSpan
        Public Event Tick As EventHandler

        Public ReadOnly Property IsEnabled As Boolean
            Get
                Return Running.Contains(Me)
            End Get
        End Property

        Public Sub Start()
            Due = Date.Now + Interval
            If Not IsEnabled Then Running.Add(Me)
        End Sub

        Public Sub [Stop]()
            Running.Remove(Me)
        End Sub

        Friend Sub RaiseTick()
            Due = Date.Now + Interval
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace
