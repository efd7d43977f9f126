Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports Microsoft.Phone.Marketplace
Imports WindowsPhone
Imports Xunit

''' <summary>
''' The app as a person uses it: touches on the stand-in phone, from an empty history, unpaid
''' unless the test buys the app itself.
''' </summary>
Public Class PhoneTests
    Implements IDisposable

    ''' <summary>
    ''' Each RunOn sets this anew, so Page reads the page of the latest run's app after that run has
    ''' closed.
    ''' </summary>
    Private _app As App

    Public Sub New()
        ' The last test writes its settings file under IsolatedStore in the working directory, so
        ' deleting that folder gives each test an empty saved history.
        If Directory.Exists("IsolatedStore") Then Directory.Delete("IsolatedStore", True)
        ' App keeps its list in a Shared field that outlives a run, so setting it to Nothing
        ' through reflection keeps an earlier test's periods out of this one.
        GetType(App).GetField("_timespanlist", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, Nothing)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Paid is Shared, so resetting it here keeps a test that bought the app from leaving later
        ' tests paid.
        LicenseInformation.Paid = False
    End Sub

    Private Function Run(ParamArray touches As String()) As String
        ' Each touch becomes one line, and once they run out Phone.Run closes the app, which saves
        ' its settings.
        Return RunOn(New StringReader(String.Join(vbLf, touches)))
    End Function

    Private Function RunOn(input As TextReader) As String
        _app = New App
        Dim output As New StringWriter
        ' Phone.Run returns 1 when an exception went unhandled, so any such crash fails the test
        ' here.
        Assert.Equal(0, Phone.Run(_app, input, output))
        Return output.ToString()
    End Function

    Private ReadOnly Property Page As MainPage
        Get
            Return CType(_app.RootFrame.Content, MainPage)
        End Get
    End Property

    Private Shared Function LastScreen(output As String) As String
        ' Each screen begins with its title line, so this cuts out the last screen: the one after
        ' the last touch, followed by the tile line that closing prints. It throws when no screen
        ' was shown.
        Return output.Substring(output.LastIndexOf("==== Hours ===="))
    End Function

    Private Shared Function Count(output As String, text As String) As Integer
        ' Splitting on a string cuts at each match: text found twice gives three parts and a count
        ' of 2.
        Return output.Split(text).Length - 1
    End Function

    ''' <summary>
    ''' The user buys the app on the store page, then presses back to return to it.
    ''' </summary>
    Private Class BuyingInTheStore
        Inherits StringReader

        Public Sub New(ParamArray touches As String())
            MyBase.New(String.Join(vbLf, touches))
        End Sub

        ''' <summary>
        ''' The phone reads each touch through ReadLine, so the licence turns paid before the back
        ''' is handled, in time for the app to read it on returning from the store. Any back line
        ''' does this, not only one that leaves the store.
        ''' </summary>
        Public Overrides Function ReadLine() As String
            Dim line = MyBase.ReadLine()
            If line = "back" Then LicenseInformation.Paid = True
            Return line
        End Function
    End Class

    <Fact>
    Public Sub LaunchOpensTheTimerPivotWithOnlyStartEnabled()
        ' With no touches the app launches and at once closes, so the screen checked is the one
        ' right after launch.
        Dim screen = Run()
        Assert.Contains("[timer] | history | about", screen)
        Assert.Contains("[ <images/play.dark.48.png> Start timer ]" & vbLf, screen)
        Assert.Contains("[ <images/stop.dark.48.png> Stop timer ] disabled", screen)
        Assert.Contains("tile: Hours :o) | No timer running", screen)
        Assert.True(Page.StartButton.IsEnabled)
        Assert.False(Page.StopButton.IsEnabled)
    End Sub

    <Fact>
    Public Sub StartAddsARunningPeriodAndTicks()
        ' Waiting 2.2 seconds lets the page's timer tick, and the pattern below allows the shown
        ' time to be either one or two seconds.
        Dim screen = Run("tap StartButton", "wait 2.2")
        Assert.True(App.TimespanList.CurrentClockRunning)
        Assert.False(Page.StartButton.IsEnabled)
        Assert.True(Page.StopButton.IsEnabled)
        Assert.Matches("^00:00:0[12]$", Page.Time.Text)
        Assert.Contains(App.TimespanList.CurrentStart, LastScreen(screen))
        Assert.Contains("tile: Hours :o) | Timer started at", screen)
    End Sub

    <Fact>
    Public Sub StopGivesThePeriodItsStop()
        Dim screen = Run("tap StartButton", "tap StopButton")
        Assert.NotEqual(Date.MinValue, App.TimespanList.Single().Stopped)
        Assert.True(Page.StartButton.IsEnabled)
        Assert.False(Page.StopButton.IsEnabled)
        Assert.Contains("tile: Hours :o) | No timer running", LastScreen(screen))
    End Sub

    <Fact>
    Public Sub TrialRefusesASecondStartAndOffersTheStore()
        ' The first start and stop use up the day's one trial period. The second start is refused,
        ' and ok on the refusal leads to the store, which fills the last screen.
        Dim screen = Run("tap StartButton", "tap StopButton", "tap StartButton", "ok")
        Assert.Contains("Only one timespan allowed per day in trial mode", screen)
        Assert.Contains("Store: Applications 00000000-0000-0000-0000-000000000000", LastScreen(screen))
        ' The refused start adds no period.
        Assert.Single(App.TimespanList)
    End Sub

    <Fact>
    Public Sub TrialRefusesAddingAndEditingIntoADayThatHasAPeriod()
        Dim yesterday = Date.Today.AddDays(-1).ToString("yyyy-MM-dd")
        Dim screen = Run("tap StartButton", "tap StopButton", "tap history", "tap add", "cancel",
                         "hold 1", "tap edit", "pick DatePickerStart " & yesterday, "pick DatePickerStop " & yesterday, "back",
                         "tap add", "pick DatePickerStart " & yesterday, "cancel")
        ' Once for the add; the edit's check runs again when the other pickers follow the start.
        Assert.Equal(3, Count(screen, "Only one timespan allowed per day in trial mode"))
        Assert.Equal(2, App.TimespanList.Count)
        ' Answering cancel to the refusals leaves the store unopened, unlike the ok in the test
        ' above.
        Assert.DoesNotContain("Store:", screen)
    End Sub

    <Fact>
    Public Sub HistoryListsThePeriodsAndOnlyItShowsTheApplicationBar()
        Dim screen = Run("tap StartButton", "tap StopButton", "tap history")
        Dim clock = App.TimespanList.Single()
        ' A history row joins the template's image and texts with two spaces, and a period stopped
        ' right after its start shows 00:00 elapsed.
        Assert.Contains("1. <images/Hourglass.Dark.64.png>  " & clock.StartLongDate & "  " & clock.StartLongTime & "  " & clock.StopLongTime & "  00:00", screen)
        Assert.Contains("app bar: [add </images/add.png>] [backup </images/backup.png>] ... delete all", LastScreen(screen))
        Assert.True(Page.ApplicationBar.IsVisible)
        ' The application bar belongs to the history pivot only, so moving on to about hides it
        ' again.
        Run("tap history", "tap about")
        Assert.False(Page.ApplicationBar.IsVisible)
    End Sub

    <Fact>
    Public Sub AddOpensAFiveMinutePeriodInTheEditor()
        Dim screen = Run("tap history", "tap add")
        Dim clock = App.TimespanList.Single()
        ' The span must be five minutes, with up to 0.6 seconds (0.01 min) to spare.
        Assert.InRange((clock.Stopped - clock.Started).TotalMinutes, 5, 5.01)
        Assert.Equal(Visibility.Visible, Page.ClockEdit1.Visibility)
        Assert.Same(clock, Page.ClockEdit1.EditClock)
        Assert.Contains("TimePickerStop: " & clock.Stopped.ToString("HH:mm"), LastScreen(screen))
    End Sub

    <Fact>
    Public Sub EditWarnsOfAStopBeforeTheStartAndResortsOnceValid()
        ' Being paid allows a second period on the same day.
        LicenseInformation.Paid = True
        Dim yesterday = Date.Today.AddDays(-1).ToString("yyyy-MM-dd")
        ' Moving the added period's stop to yesterday puts it before its start, which draws the
        ' warning. Moving its start to yesterday as well makes it valid, and back then closes the
        ' editor.
        Dim screen = Run("tap StartButton", "tap StopButton", "tap history", "tap add",
                         "pick DatePickerStop " & yesterday, "back", "pick DatePickerStart " & yesterday, "back")
        ' Bold text shows between double asterisks on the printed screen.
        Assert.Contains("**Stop must be after start**", screen)
        Assert.Equal(Visibility.Collapsed, Page.ClockEdit1.Visibility)
        Assert.Equal(2, App.TimespanList.Count)
        ' The period now on yesterday sorts ahead of today's, so the list is kept in start order.
        Assert.Equal(Date.Today.AddDays(-1), App.TimespanList(0).Started.Date)
    End Sub

    <Fact>
    Public Sub DeleteRemovesAPeriod()
        ' hold opens the first row's context menu, and tap then picks the menu item by its header.
        Run("tap StartButton", "tap StopButton", "tap history", "hold 1", "tap delete")
        Assert.Empty(App.TimespanList)
    End Sub

    <Fact>
    Public Sub ARunningPeriodCanBeNeitherEditedNorDeleted()
        ' Each refusal opens a prompt, which ok closes before the next touch.
        Dim screen = Run("tap StartButton", "tap history", "hold 1", "tap edit", "ok", "hold 1", "tap delete", "ok")
        Assert.Contains("Selected timer is running and cannot be edited", screen)
        Assert.Contains("Selected timer is running and cannot be deleted", screen)
        Assert.Single(App.TimespanList)
        Assert.Equal(Visibility.Collapsed, Page.ClockEdit1.Visibility)
    End Sub

    <Fact>
    Public Sub DeleteAllKeepsOnlyTheRunningPeriod()
        LicenseInformation.Paid = True
        ' Start, stop and start leave one stopped and one running period. The first delete all is
        ' cancelled and the second confirmed.
        Dim screen = Run("tap StartButton", "tap StopButton", "tap StartButton", "tap history",
                         "tap delete all", "cancel", "tap delete all", "ok")
        ' The second item shows after "tap history" and after the cancel, and no more.
        Assert.Equal(2, Count(screen, "2. <images/Hourglass"))
        ' Only the running period is left, and its stop is still unset.
        Assert.Equal(Date.MinValue, App.TimespanList.Single().Stopped)
    End Sub

    <Fact>
    Public Sub DoubleTapShowsThePeriodsDetails()
        Dim screen = Run("tap StartButton", "tap StopButton", "tap history", "doubletap 1")
        Dim clock = App.TimespanList.Single()
        Assert.Contains("+ Details" & vbLf & "| Start" & vbLf & "| " & clock.StartLongDate & vbLf & "| " & clock.StartLongTime &
                        vbLf & "| Stop" & vbLf & "| " & clock.StopLongDate & vbLf & "| " & clock.StopLongTime & vbLf & "| Elapsed" & vbLf & "| 00:00", screen)
        ' In a fresh run, back closes the details prompt before anything else, so the last screen
        ' no longer shows it.
        Assert.DoesNotContain("+ Details", LastScreen(Run("tap history", "doubletap 1", "back")))
    End Sub

    <Fact>
    Public Sub BackupMailsTheHistory()
        LicenseInformation.Paid = True
        Dim screen = Run("tap StartButton", "tap StopButton", "tap history", "tap backup")
        Assert.Contains("E-mail: Hours WP7 Backup" & vbLf & "Currently registered hours", LastScreen(screen))
    End Sub

    <Fact>
    Public Sub BackupAsksToStopTheTimerAndRefusesAnEmptyHistoryAndTheTrial()
        ' With an empty history the backup finds no data. With a timer running, the first request
        ' to stop it is cancelled and the second accepted, and after that the trial refusal is
        ' cancelled too.
        Dim screen = Run("tap history", "tap backup", "ok", "tap timer", "tap StartButton", "tap history",
                         "tap backup", "cancel", "tap backup", "ok", "cancel")
        Assert.Contains("No data to backup", screen)
        Assert.Equal(2, Count(screen, "All timers must be stopped before backup can begin"))
        ' The accepted request stopped the period, so Start is enabled again.
        Assert.NotEqual(Date.MinValue, App.TimespanList.Single().Stopped)
        Assert.True(Page.StartButton.IsEnabled)
        Assert.Contains("tile: Hours :o) | No timer running", LastScreen(screen))
        Assert.Contains("Backup not allowed in trial mode", screen)
        Assert.DoesNotContain("E-mail:", screen)
    End Sub

    <Fact>
    Public Sub HistorySurvivesClosingAndStartingAgain()
        ' A folder of its own as working directory gives the child processes their own
        ' IsolatedStore, apart from this test's.
        Dim folder = Directory.CreateTempSubdirectory().FullName
        Dim start = Function(touches As String)
                        ' The example runs in separate processes, so the second process sees the
                        ' period only if the first one saved it.
                        Dim info As New ProcessStartInfo("dotnet", Path.Combine(AppContext.BaseDirectory, "Example.dll")) With {
                            .WorkingDirectory = folder, .RedirectStandardInput = True, .RedirectStandardOutput = True}
                        Using example = Process.Start(info)
                            example.StandardInput.Write(touches)
                            ' Closing standard input ends the touches, which closes the app and
                            ' saves its settings.
                            example.StandardInput.Close()
                            Dim output = example.StandardOutput.ReadToEnd()
                            example.WaitForExit()
                            Assert.Equal(0, example.ExitCode)
                            Return output
                        End Using
                    End Function
        start("tap StartButton" & vbLf & "tap StopButton" & vbLf & "back" & vbLf)
        Assert.Contains("1. <images/Hourglass.Dark.64.png>", start("tap history" & vbLf))
        Directory.Delete(folder, True)

        ' A running timer stays the current one, even when a later period was added after it.
        LicenseInformation.Paid = True
        Run("tap StartButton", "tap history", "tap add", "back")
        ' Clearing the shared list makes the next Run load the history from the saved settings
        ' instead of keeping the list in memory.
        GetType(App).GetField("_timespanlist", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, Nothing)
        Run()
        Assert.True(Page.StopButton.IsEnabled)
    End Sub

    <Fact>
    Public Sub AboutShowsTheAboutText()
        Assert.Contains("Hours times your work periods.", LastScreen(Run("tap about")))
    End Sub

    <Fact>
    Public Sub ReturningFromTheStoreReadsTheLicenceAgain()
        ' Start, stop and start in trial: ok on the refusal opens the store, back buys the app and
        ' returns to it, and the next start then succeeds.
        RunOn(New BuyingInTheStore("tap StartButton", "tap StopButton", "tap StartButton", "ok", "back", "tap StartButton"))
        Assert.False(App.IsTrial)
        Assert.Equal(2, App.TimespanList.Count)
        Assert.True(App.TimespanList.CurrentClockRunning)
    End Sub

    <Fact>
    Public Sub AnExceptionThatEscapesAHandlerIsShown()
        Directory.CreateDirectory("IsolatedStore")
        ' A clocks setting that holds no history makes reading the saved settings throw.
        File.WriteAllText("IsolatedStore/ApplicationSettings.xml", "<settings><setting key=""clocks"">not a history</setting></settings>")
        Dim screen = Run()
        ' The app shows the exception's message in an error prompt, so the run still ends with 0,
        ' which RunOn checks.
        Assert.Contains("+ Error" & vbLf & "| There is an error in XML document", screen)
    End Sub
End Class
