' Stand-in for the phone platform: Microsoft.Phone, the toolkit, MessagePrompt and the settings.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Navigation
Imports Microsoft.Phone.Shell

Namespace Microsoft.Phone.Controls

    Public Class PhoneApplicationFrame
        Inherits ContentControl
        Public Event Navigated As EventHandler(Of NavigationEventArgs)
        Public Event NavigationFailed As EventHandler(Of NavigationFailedEventArgs)

        Public Sub New()
            Application.Current.Frame = Me
        End Sub

        ''' <summary>
        ''' Creates the page that the XAML file names in its x:Class, shows it, raises Navigated,
        ''' then the page's OnNavigatedTo and Loaded. A page that can't be made raises
        ''' NavigationFailed, and escapes when that leaves it unhandled.
        ''' </summary>
        Friend Sub Navigate(uri As Uri)
            Dim page As PhoneApplicationPage
            Try
                page = WindowsPhone.Xaml.CreatePage(uri.OriginalString.TrimStart("/"c))
            Catch ex As Exception
                Dim failed As New NavigationFailedEventArgs(If(TypeOf ex Is Reflection.TargetInvocationException, ex.InnerException, ex))
                RaiseEvent NavigationFailed(Me, failed)
                If failed.Handled Then Return
                Throw failed.Exception
            End Try
            Content = page
            Dim e As New NavigationEventArgs
            RaiseEvent Navigated(Me, e)
            page.NavigatedTo(e)
            page.RaiseLoaded()
        End Sub
    End Class

    Public Class PhoneApplicationPage
        Inherits UserControl
        Public Property ApplicationBar As ApplicationBar
        Public Event BackKeyPress As EventHandler(Of CancelEventArgs)

        Protected Overridable Sub OnNavigatedTo(e As NavigationEventArgs)
        End Sub

        Protected Overridable Sub OnNavigatedFrom(e As NavigationEventArgs)
        End Sub

        Friend Sub NavigatedTo(e As NavigationEventArgs)
            OnNavigatedTo(e)
        End Sub

        Friend Sub NavigatedFrom(e As NavigationEventArgs)
            OnNavigatedFrom(e)
        End Sub

        Friend Sub PressBack(e As CancelEventArgs)
            RaiseEvent BackKeyPress(Me, e)
        End Sub
    End Class

    ''' <summary>
    ''' Shows its headers with the selected one marked, and only the selected item's content.
    ''' </summary>
    Public Class Pivot
        Inherits ItemsControl
        Private _selectedItem As PivotItem
        Public Event SelectionChanged As EventHandler(Of SelectionChangedEventArgs)

        Public Property SelectedItem As Object
            Get
                Return If(_selectedItem, Items.FirstOrDefault())
            End Get
            Set(value As Object)
                If value Is SelectedItem Then Return
                _selectedItem = value
                RaiseEvent SelectionChanged(Me, New SelectionChangedEventArgs(New Object() {value}))
            End Set
        End Property

        Friend Overrides Function Shown() As IEnumerable(Of FrameworkElement)
            Return {DirectCast(SelectedItem, FrameworkElement)}
        End Function

        Friend Overrides Sub Show(lines As List(Of String))
            lines.Add(String.Join(" | ", Items.Cast(Of PivotItem).Select(
                      Function(i) If(i Is SelectedItem, "[" & i.Header.ToString() & "]", i.Header.ToString()))))
            DirectCast(SelectedItem, FrameworkElement).ShowOn(lines)
        End Sub
    End Class

    Public Class PivotItem
        Inherits ContentControl
        Public Property Header As Object
    End Class

    Public Class DateTimeValueChangedEventArgs
        Inherits EventArgs
        Public Sub New(newDateTime As Date?)
            Me.NewDateTime = newDateTime
        End Sub
        Public ReadOnly Property NewDateTime As Date?
    End Class

    ''' <summary>
    ''' A new Value raises ValueChanged; the user picks a value by typing it.
    ''' </summary>
    Public MustInherit Class DateTimePickerBase
        Inherits FrameworkElement
        Private _value As Date?
        Public Event ValueChanged As EventHandler(Of DateTimeValueChangedEventArgs)

        Public Property Value As Date?
            Get
                Return _value
            End Get
            Set(value As Date?)
                If Nullable.Equals(value, _value) Then Return
                _value = value
                RaiseEvent ValueChanged(Me, New DateTimeValueChangedEventArgs(value))
            End Set
        End Property

        Protected MustOverride ReadOnly Property Format As String

        ''' <summary>
        ''' The picked part joined with the part of the value that the picker keeps.
        ''' </summary>
        Protected MustOverride Function Join(picked As Date, kept As Date) As Date

        Friend Sub Pick(text As String)
            Value = Join(Date.ParseExact(text, Format, CultureInfo.InvariantCulture), If(_value, Date.Now))
        End Sub

        Friend Overrides Sub Show(lines As List(Of String))
            lines.Add(Name & ": " & _value?.ToString(Format))
        End Sub
    End Class

    ''' <summary>
    ''' Takes yyyy-MM-dd and keeps the time of day.
    ''' </summary>
    Public Class DatePicker
        Inherits DateTimePickerBase

        Protected Overrides ReadOnly Property Format As String = "yyyy-MM-dd"

        Protected Overrides Function Join(picked As Date, kept As Date) As Date
            Return picked.Date + kept.TimeOfDay
        End Function
    End Class

    ''' <summary>
    ''' Takes HH:mm and keeps the date.
    ''' </summary>
    Public Class TimePicker
        Inherits DateTimePickerBase

        Protected Overrides ReadOnly Property Format As String = "HH:mm"

        Protected Overrides Function Join(picked As Date, kept As Date) As Date
            Return kept.Date + picked.TimeOfDay
        End Function
    End Class

    Public Class ContextMenu
        Inherits ItemsControl
    End Class

    Public NotInheritable Class ContextMenuService
        ''' <summary>
        ''' The menu opens when the element is touched and held, and shares its DataContext.
        ''' </summary>
        Public Shared Sub SetContextMenu(element As FrameworkElement, value As ContextMenu)
            element.ContextMenu = value
            value.Parent = element
        End Sub
    End Class

    Public Class MenuItem
        Inherits FrameworkElement
        Public Property Header As Object
        Public Event Click As EventHandler(Of RoutedEventArgs)

        Friend Sub Tap()
            RaiseEvent Click(Me, New RoutedEventArgs)
        End Sub
    End Class
End Namespace

Namespace Microsoft.Phone.Shell

    Public Class LaunchingEventArgs
        Inherits EventArgs
    End Class

    Public Class ActivatedEventArgs
        Inherits EventArgs
    End Class

    Public Class DeactivatedEventArgs
        Inherits EventArgs
    End Class

    Public Class ClosingEventArgs
        Inherits EventArgs
    End Class

    Public Class PhoneApplicationService
        Public Event Launching As EventHandler(Of LaunchingEventArgs)
        Public Event Activated As EventHandler(Of ActivatedEventArgs)
        Public Event Deactivated As EventHandler(Of DeactivatedEventArgs)
        Public Event Closing As EventHandler(Of ClosingEventArgs)

        Friend Sub RaiseLaunching()
            RaiseEvent Launching(Me, New LaunchingEventArgs)
        End Sub

        Friend Sub RaiseActivated()
            RaiseEvent Activated(Me, New ActivatedEventArgs)
        End Sub

        Friend Sub RaiseDeactivated()
            RaiseEvent Deactivated(Me, New DeactivatedEventArgs)
        End Sub

        Friend Sub RaiseClosing()
            RaiseEvent Closing(Me, New ClosingEventArgs)
        End Sub
    End Class

    Public Class StandardTileData
        Public Property BackTitle As String
        Public Property BackContent As String
    End Class

    ''' <summary>
    ''' The app's start tile, which keeps the data of its last update.
    ''' </summary>
    Public Class ShellTile
        Public Shared ReadOnly Property ActiveTiles As IEnumerable(Of ShellTile) = {New ShellTile}
        Friend Data As New StandardTileData

        Public Sub Update(data As StandardTileData)
            Me.Data = data
        End Sub
    End Class

    Public Class ApplicationBar
        Public Property IsVisible As Boolean = True
        Public ReadOnly Property Buttons As New List(Of ApplicationBarIconButton)
        Public ReadOnly Property MenuItems As New List(Of ApplicationBarMenuItem)
    End Class

    Public Class ApplicationBarMenuItem
        Public Property Text As String
        Public Event Click As EventHandler

        Friend Sub Tap()
            RaiseEvent Click(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class ApplicationBarIconButton
        Inherits ApplicationBarMenuItem
        Public Property IconUri As Uri
    End Class
End Namespace

Namespace Microsoft.Phone.Marketplace
    ''' <summary>
    ''' The stand-in store: the app is always unpaid (trial) unless a test's own call sets Paid.
    ''' </summary>
    Public Class LicenseInformation
        Friend Shared Property Paid As Boolean

        Public Function IsTrial() As Boolean
            Return Not Paid
        End Function
    End Class
End Namespace

Namespace Microsoft.Phone.Tasks
    Public Enum MarketplaceContentType
        Applications
    End Enum

    Public Class MarketplaceDetailTask
        Public Property ContentType As MarketplaceContentType
        Public Property ContentIdentifier As String

        ''' <summary>
        ''' Leaves the app for the store's page of the content.
        ''' </summary>
        Public Sub Show()
            WindowsPhone.Phone.Current.Leave("Store: " & ContentType.ToString() & " " & ContentIdentifier)
        End Sub
    End Class

    Public Class EmailComposeTask
        Public Property Subject As String
        Public Property Body As String

        ''' <summary>
        ''' Leaves the app for a new e-mail with the subject and body.
        ''' </summary>
        Public Sub Show()
            WindowsPhone.Phone.Current.Leave("E-mail: " & Subject, Body)
        End Sub
    End Class
End Namespace

Namespace Coding4Fun.Phone.Controls
    ''' <summary>
    ''' Shows its title and body over the page until the user taps ok or presses back.
    ''' </summary>
    Public Class MessagePrompt
        Public Property Title As String
        Public Property Body As Object

        Public Sub Show()
            WindowsPhone.Phone.Current.Prompt = Me
        End Sub
    End Class
End Namespace

Namespace System.IO.IsolatedStorage
    ''' <summary>
    ''' The app's settings, kept in IsolatedStore/ApplicationSettings.xml under the working
    ''' directory: read at first use, written by Save.
    ''' </summary>
    Public Class IsolatedStorageSettings
        Private Shared _applicationSettings As IsolatedStorageSettings
        Private ReadOnly _values As New Dictionary(Of String, String)
        Friend Shared ReadOnly FilePath As String = Path.Combine("IsolatedStore", "ApplicationSettings.xml")

        Public Shared ReadOnly Property ApplicationSettings As IsolatedStorageSettings
            Get
                If _applicationSettings Is Nothing Then
                    _applicationSettings = New IsolatedStorageSettings
                    If File.Exists(FilePath) Then
                        For Each setting In XDocument.Load(FilePath).Root.Elements("setting")
                            _applicationSettings._values(setting.@key) = setting.Value
                        Next
                    End If
                End If
                Return _applicationSettings
            End Get
        End Property

        Public Function Contains(key As String) As Boolean
            Return _values.ContainsKey(key)
        End Function

        Default Public Property Item(key As String) As Object
            Get
                Return _values(key)
            End Get
            Set(value As Object)
                _values(key) = value?.ToString()
            End Set
        End Property

        Friend Sub Save()
            Directory.CreateDirectory("IsolatedStore")
            Dim settings = <settings/>
            For Each pair In _values
                settings.Add(<setting key=<%= pair.Key %>><%= pair.Value %></setting>)
            Next
            settings.Save(FilePath)
        End Sub

        ''' <summary>
        ''' A new start of the app reads the settings from the file again.
        ''' </summary>
        Friend Shared Sub Reset()
            _applicationSettings = Nothing
        End Sub
    End Class
End Namespace
