Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Navigation
Imports Microsoft.Phone.Controls
Imports Microsoft.Phone.Shell
Imports Microsoft.Phone.Marketplace
Imports Microsoft.Phone.Tasks
Imports System.Windows.Controls.Primitives
Imports Arbeidstid.Classes
Imports Extensions

Partial Public Class App
    Inherits Application

    Public Property RootFrame As PhoneApplicationFrame

    ' { Trial check - located "on top" due to heavy recoding
    Private Shared _IsTrial As Boolean
    ''' <summary>
    ''' Shared so any page can read it without an App instance; the setter is private, so only
    ''' DetermineIfTrial changes it.
    ''' </summary>
    Public Shared Property IsTrial() As Boolean
        Get
            Return _IsTrial
        End Get
        Private Set
            If _IsTrial = Value Then Return
            _IsTrial = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads the store license on every call, and is called on both launch and activation, so
    ''' IsTrial is refreshed whenever the app comes back to the foreground, for example after
    ''' BuyNow.
    ''' </summary>
    Private Sub DetermineIfTrial()
        Dim license As New LicenseInformation
        IsTrial = license.IsTrial
    End Sub

    ''' <summary>
    ''' Opens the store detail page for the application named by ContentIdentifier; the app
    ''' itself moves to the background while that page is shown.
    ''' </summary>
    Public Shared Sub BuyNow()
        Dim marketPlaceDetailTask = New MarketplaceDetailTask With {.ContentType = MarketplaceContentType.Applications, _
    .ContentIdentifier = "00000000-0000-0000-0000-000000000000"}
        marketPlaceDetailTask.Show()
    End Sub
    ' }

    ' { historyclock, the list with the different time periods.
    Private Shared _timespanlist As Clocks

    ''' <summary>
    ''' The first read loads the saved history, so callers never see Nothing unless loading
    ''' throws. Icon paths are handed to Clock and Clocks only once, using the theme at that
    ''' first read.
    ''' </summary>
    Public Shared ReadOnly Property TimespanList As Clocks
        Get

            If _timespanlist Is Nothing Then
                FetchHistory()
            End If

            If Clock.HistoryIconUri Is Nothing Then
                Clock.CloseButtonIconUri = CloseButtonImageURI
                Clock.HistoryIconUri = HourglassImageUri
                Clocks.HistoryIconUri = HourglassImageUri
            End If

            Return _timespanlist
        End Get
    End Property

    '}


    ' { Button skin
    Public Shared ReadOnly Property LightTheme() As Boolean
        Get
            ' PhoneLightThemeVisibility is Visible only while the light theme is active.
            Return (CType(Application.Current.Resources("PhoneLightThemeVisibility"), Visibility) = Visibility.Visible)
        End Get
    End Property

    Private Shared _stopButton As ButtonData
    Public Shared ReadOnly Property StopButton() As ButtonData
        Get
            If _stopButton Is Nothing Then
                ' The theme is read only when the button is first created; a later theme
                ' change does not alter the cached button.
                _stopButton = New ButtonData(LightTheme, "Stop timer", "images/stop.light.48.png", "images/stop.dark.48.png")
            End If

            Return _stopButton
        End Get
    End Property

    Private Shared _CloseButtonImageURI As String
    Public Shared ReadOnly Property CloseButtonImageURI() As String
        Get
            If LightTheme Then
                ' Cached on first read, so the theme check only matters once per run.
                If _CloseButtonImageURI Is Nothing Then
                    _CloseButtonImageURI = "../images/Stop.Light.48.png"
                End If
            Else
                If _CloseButtonImageURI Is Nothing Then
                    _CloseButtonImageURI = "../images/stop.Dark.48.png"
                End If
            End If

            Return _CloseButtonImageURI
        End Get
    End Property

    Private Shared _HourglassImageURI As String
    Public Shared ReadOnly Property HourglassImageUri() As String
        Get
            If LightTheme Then
                If _HourglassImageURI Is Nothing Then
                    _HourglassImageURI = "images/Hourglass.Light.64.png"
                End If
            Else
                If _HourglassImageURI Is Nothing Then
                    _HourglassImageURI = "images/Hourglass.Dark.64.png"
                End If
            End If

            Return _HourglassImageURI
        End Get
    End Property

    Private Shared _startButton As ButtonData
    Public Shared ReadOnly Property StartButton() As ButtonData
        Get
            If _startButton Is Nothing Then
                _startButton = New ButtonData(LightTheme, "Start timer", "images/play.light.48.png", "images/play.dark.48.png")
            End If

            Return _startButton
        End Get
    End Property
    '}


    ' { All the unique days. Needs to update on History changes. 
    Public Shared ReadOnly Property Days() As Dictionary(Of String, Date)
        Get
            Dim uniqueDays = GetUniqueDaysInTimeSpans()
            Return uniqueDays
        End Get
    End Property
    ' }

    ' { Fetch all unique days from the history list
    Private Shared Function GetUniqueDaysInTimeSpans() As Dictionary(Of String, Date)
        Dim uniqueDays As New Dictionary(Of String, Date)

        _timespanlist.BubbleSort()

        'grab first time of a specific day. Make sure to use the first time seen
        For Each tmp In _timespanlist
            ' After sorting, the first period met for a day wins and later ones that day are
            ' skipped. For example, periods starting at 09:00 and 13:00 on one day give a
            ' single key for that day with the 09:00 start. Keys are culture-formatted short
            ' dates.
            If Not uniqueDays.ContainsKey(tmp.StartShortDate) Then uniqueDays.Add(tmp.StartShortDate, tmp.Started)
        Next

        Return uniqueDays
    End Function

    ' }

    ' { Handles local storage for the predifined day hours,  tasks, etc.
    Public Shared Sub FetchHistory()
        ' Only run sub once (we will clean up on exit app, and update as we progress.)
        If (_timespanlist IsNot Nothing) Then
            Exit Sub
        End If

        ' Create new list
        Dim oList = New Clocks

        Dim localSettings = System.IO.IsolatedStorage.IsolatedStorageSettings.ApplicationSettings
        ' History is stored as one XML string under the key "clocks", the same key SaveHistory
        ' writes.
        If localSettings.Contains("clocks") Then
            Dim fetchData As String = localSettings("clocks").ToString()
            ' Fetched old data, first we must convert string to list. Since we run through a page-transition, we must convert serialized string to actual list
            Using lReader As New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(fetchData))
                Dim xml As New System.Xml.Serialization.XmlSerializer(oList.GetType)
                ' If the stored XML is malformed this throws before the assignment, so
                ' _timespanlist stays Nothing and the next access tries again.
                _timespanlist = xml.Deserialize(lReader)
            End Using
        Else
            ' First time program run.
            _timespanlist = oList
        End If

    End Sub

    ''' <summary>
    ''' Goes through TimespanList, so it loads history first if nothing has read it yet, rather
    ''' than saving an empty list.
    ''' </summary>
    Public Shared Sub SaveHistory()
        Using pMemStream As New System.IO.MemoryStream()
            ' Serialize the list to memory
            Dim xml As New System.Xml.Serialization.XmlSerializer(TimespanList.GetType)
            xml.Serialize(pMemStream, TimespanList)
            ' The serializer leaves the stream at its end; without rewinding, ReadToEnd would
            ' return an empty string and wipe the saved history.
            pMemStream.Position = 0

            ' Read the entire stream with the stream reader.
            Using pReader As New System.IO.StreamReader(pMemStream)
                System.IO.IsolatedStorage.IsolatedStorageSettings.ApplicationSettings("clocks") = pReader.ReadToEnd()
            End Using
        End Using
    End Sub
    ' }

    ' { Application Events
    '---------------------------------Class Constructor---------------------------------
    Public Sub New()

        ' Standard Silverlight initialization
        InitializeComponent()

        ' Phone-specific initialization
        InitializePhoneApplication()

    End Sub

    ' Code to execute when the application is launching (eg, from Start)
    ' This code will not execute when the application is reactivated
    Private Sub Application_Launching(ByVal sender As Object, ByVal e As LaunchingEventArgs)
        ' Activated does the same check, because this handler does not run when the app is
        ' reactivated.
        DetermineIfTrial()
    End Sub

    ' Code to execute when the application is activated (brought to foreground)
    ' This code will not execute when the application is first launched
    Private Sub Application_Activated(ByVal sender As Object, ByVal e As ActivatedEventArgs)
        'check to see if the application is a trial version
        DetermineIfTrial()

    End Sub

    ' Code to execute when the application is deactivated (sent to background)
    ' This code will not execute when the application is closing
    Private Sub Application_Deactivated(ByVal sender As Object, ByVal e As DeactivatedEventArgs)
    End Sub

    ' Code to execute when the application is closing (eg, user hit Back)
    ' This code will not execute when the application is deactivated
    Private Sub Application_Closing(ByVal sender As Object, ByVal e As ClosingEventArgs)
    End Sub

    ' Code to execute if a navigation fails
    Private Sub RootFrame_NavigationFailed(ByVal sender As Object, ByVal e As NavigationFailedEventArgs)
        If Debugger.IsAttached Then
            ' A navigation has failed; break into the debugger
            Debugger.Break()
        End If
    End Sub


#Region "Unhandled exception handling"
    ' Code to execute on Unhandled Exceptions
    Public Sub Application_UnhandledException(ByVal sender As Object, ByVal e As ApplicationUnhandledExceptionEventArgs) Handles Me.UnhandledException
        ' Without a debugger the exception is marked handled, so the app keeps running after
        ' showing the message and stack trace.
        If Debugger.IsAttached Then
            ' An unhandled exception has occurred; break into the debugger
            Debugger.Break()
        Else

            ' Bad programming: swallow all exceptions.
            e.Handled = True

            ' An error in an much out of an error, shame on us.
            MessageBox.Show(e.ExceptionObject.Message & System.Environment.NewLine & e.ExceptionObject.StackTrace, "Error", MessageBoxButton.OK)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' The Deactivated and Closing handlers are empty: MainPage writes the history each time it is
    ''' left, which covers the app going to the background, and this saves it once more.
    ''' </summary>
    Private Sub App_Exit(ByVal sender As Object, ByVal e As EventArgs) Handles Me.[Exit]
        SaveHistory()
        ' Ensure that required application state is persisted here.
    End Sub
    ' }

    ' { Phone-specific application initialization
#Region "Phone application initialization"

    ' Avoid double-initialization
    Private phoneApplicationInitialized As Boolean = False

    ' Do not add any additional code to this method
    Private Sub InitializePhoneApplication()
        If phoneApplicationInitialized Then
            Return
        End If

        ' Create the frame but don't set it as RootVisual yet; this allows the splash
        ' screen to remain active until the application is ready to render.
        RootFrame = New PhoneApplicationFrame()
        AddHandler RootFrame.Navigated, AddressOf CompleteInitializePhoneApplication

        ' Handle navigation failures
        AddHandler RootFrame.NavigationFailed, AddressOf RootFrame_NavigationFailed

        ' Ensure we don't initialize again
        phoneApplicationInitialized = True

    End Sub

    ' Do not add any additional code to this method
    Private Sub CompleteInitializePhoneApplication(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigationEventArgs)

        ' Set the root visual to allow the application to render
        If RootVisual IsNot RootFrame Then
            RootVisual = RootFrame
        End If

        ' Remove this handler since it is no longer needed
        RemoveHandler RootFrame.Navigated, AddressOf CompleteInitializePhoneApplication

    End Sub

#End Region
    ' }

End Class
