' Runs a work-hours timer page that starts and stops clocks in the shared App.TimespanList, shows
' the running time and lets the user edit, delete, add and back up recorded spans. Start and stop
' actions change the list first, then the one-second DispatcherTimer, the button states and the
' start-screen tile, so all views match the list's CurrentClockRunning state. A clock whose
' Stopped is Date.MinValue counts as running and can't be edited or deleted. Trial mode allows one
' span per day and no backup. History is saved on back-key exit and on navigation away.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Arbeidstid.Classes
Imports Microsoft.Phone.Controls
Imports Microsoft.Phone.Shell
Imports Microsoft.Phone.Tasks
Imports Coding4Fun.Phone.Controls
Imports Extensions

Partial Public Class MainPage
    Inherits PhoneApplicationPage

    ' Constructor
    Public Sub New()
        InitializeComponent()
        ' Once the edit overlay reports Done, the list gets re-sorted.
        AddHandler ClockEdit1.Done, AddressOf Edit_Done
    End Sub

    Private Sub Edit_Done(sender As Object, e As EventArgs)
        Try
            ' Edited start times can change the span order, so the list is sorted again.
            App.TimespanList.BubbleSort()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "An error has occured", MessageBoxButton.OK)
        End Try
    End Sub

    Private Sub StartTimer_Click(sender As Object, e As RoutedEventArgs)
        Try
            StartClock()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "An error has occured", MessageBoxButton.OK)
        End Try
    End Sub

    Private Sub StartClock()
        ' App.Days is keyed by the short date string, so any span already logged today blocks a
        ' second one in trial mode.
        If (App.Days.ContainsKey(DateTime.Now.ToShortDateString) AndAlso App.IsTrial) Then
            Dim result As MessageBoxResult
            result = MessageBox.Show("Only one timespan allowed per day in trial mode" + vbCrLf + vbCrLf + "Would you like to purchase full version now?", "Trial mode", MessageBoxButton.OKCancel)
            If (result = Windows.MessageBoxResult.OK) Then
                App.BuyNow()
            End If
        Else
            ' The list is updated before the timer and tile so that both read the new running
            ' clock.
            App.TimespanList.StartClock()

            StartTimer()

            UpdateTile()
        End If
    End Sub

    ''' <summary>
    ''' Sets the back of the app's primary tile, the first entry in ShellTile.ActiveTiles, to the
    ''' running clock's start date and time or to a no-timer message.
    ''' </summary>
    Private Sub UpdateTile()
        Dim data As New StandardTileData

        If (App.TimespanList.CurrentClockRunning()) Then
            data.BackTitle = "Hours :o)"
            data.BackContent = "Timer started at " + vbCrLf + App.TimespanList.CurrentClock.Started.ToShortDateString() + vbCrLf + App.TimespanList.CurrentClock.Started.ToShortTimeString()
        Else
            data.BackTitle = "Hours :o)"
            data.BackContent = "No timer running"
        End If

        ShellTile.ActiveTiles.First.Update(data)

    End Sub

    ''' <summary>
    ''' Creates the one-second timer on first use, and restarts it if a tick stopped it. Later calls
    ''' from InitPage reuse the same instance.
    ''' </summary>
    Private Sub StartTimer()
        If (_timer Is Nothing) Then
            _timer = New System.Windows.Threading.DispatcherTimer
            _timer.Interval = New System.TimeSpan(0, 0, 1)
            _timer.Start()
        End If

        If (_timer IsNot Nothing AndAlso _timer.IsEnabled = False) Then
            _timer.Start()
        End If

        EnableDisableButtons()
    End Sub

    ''' <summary>
    ''' The timer is stopped before the clock is ended, so no tick reads a clock that is being
    ''' closed.
    ''' </summary>
    Private Sub StopClock()
        If (_timer IsNot Nothing) Then
            _timer.Stop()
        End If

        App.TimespanList.StopClock()

        UpdateTile()
    End Sub

    Private WithEvents _timer As DispatcherTimer
    ''' <summary>
    ''' Each tick stops the timer, shows the time elapsed since the clock started, and restarts the
    ''' timer only while a clock is running. Ticking therefore ends on its own once the clock stops.
    ''' </summary>
    Private Sub _timer_Tick(sender As Object, e As System.EventArgs) Handles _timer.Tick
        Try
            _timer.Stop()

            If (App.TimespanList.CurrentClockRunning) Then
                Me.Time.Text = DateTime.Now.Subtract(App.TimespanList.CurrentClock.Started).TsToString(True)

                _timer.Start()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "An error has occured", MessageBoxButton.OK)
        End Try
    End Sub

    Private Sub StopTimer_Click(sender As Object, e As RoutedEventArgs)
        Try
            StopClock()
            EnableDisableButtons()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "An error has occured", MessageBoxButton.OK)
        End Try
    End Sub

    ''' <summary>
    ''' While the edit overlay is open, the back key only closes it and navigation is cancelled.
    ''' Otherwise history is saved before the page is left.
    ''' </summary>
    Private Sub MainPage_BackKeyPress(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.BackKeyPress
        Try
            If ClockEdit1.Visibility = Windows.Visibility.Visible Then
                ClockEdit1.Close()
                e.Cancel = True
            Else
                App.SaveHistory()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "An error has occured", MessageBoxButton.OK)
        End Try
    End Sub

    Private Sub MainPage_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles MyBase.Loaded
        Try
            InitPage()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "An error has occured", MessageBoxButton.OK)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on both Loaded and OnNavigatedTo. It rebinds the page, resumes the display timer if a
    ''' clock was already running when the page returned, and syncs the buttons and tile.
    ''' </summary>
    Private Sub InitPage()
        Me.DataContext = App.TimespanList
        Me.StopButton.DataContext = App.StopButton
        Me.StartButton.DataContext = App.StartButton

        If (App.TimespanList.CurrentClockRunning) Then
            StartTimer()
        End If

        EnableDisableButtons()
        UpdateTile()

    End Sub

    ''' <summary>
    ''' Only one of Start and Stop is enabled at a time, matching whether a clock runs.
    ''' </summary>
    Private Sub EnableDisableButtons()
        If (App.TimespanList.CurrentClockRunning()) Then
            StartButton.IsEnabled = False
            StopButton.IsEnabled = True
        Else
            StartButton.IsEnabled = True
            StopButton.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' The application bar shows only on the history pivot item. Selections with no added item
    ''' leave it as it is.
    ''' </summary>
    Private Sub Pivot_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Try
            If (e.AddedItems.Count > 0) Then
                If (e.AddedItems(0) Is Me.pivHistory) Then
                    Me.ApplicationBar.IsVisible = True
                Else
                    Me.ApplicationBar.IsVisible = False
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "An error has occured", MessageBoxButton.OK)
        End Try
    End Sub

    Private Sub edit_Click(ByVal sender As Object, e As RoutedEventArgs)
        Try
            ' The clicked context-menu item carries the clock it was opened on as its DataContext.
            If (sender IsNot Nothing AndAlso CType(sender, MenuItem).DataContext IsNot Nothing) Then
                Dim theClock As Classes.Clock
                theClock = TryCast((CType(sender, MenuItem)).DataContext, Classes.Clock)

                editClockDetails(theClock)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "An error has occured", MessageBoxButton.OK)
        End Try
    End Sub

    ''' <summary>
    ''' Rejects a missing clock or one whose Stopped is still Date.MinValue. Otherwise it binds the
    ''' clock to the edit overlay and shows it; the overlay's Done event triggers the re-sort.
    ''' </summary>
    Private Sub editClockDetails(theClock As Classes.Clock)
        If (theClock Is Nothing OrElse theClock.Stopped = Date.MinValue) Then
            MessageBox.Show("Selected timer is running and cannot be edited", "Timer running", MessageBoxButton.OK)
            Return
        End If

        Me.ClockEdit1.DataContext = theClock
        Me.ClockEdit1.EditClock = theClock
        Me.ClockEdit1.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub deleteClock(theClock As Classes.Clock)
        ' The same running-clock guard as editing, so a live span can't be removed from the list.
        If (theClock Is Nothing OrElse theClock.Stopped = Date.MinValue) Then
            MessageBox.Show("Selected timer is running and cannot be deleted", "Timer running", MessageBoxButton.OK)
            Return
        End If

        App.TimespanList.Remove(theClock)
    End Sub

    Private Sub delete_Click(ByVal sender As Object, e As RoutedEventArgs)
        Try
            If (sender IsNot Nothing AndAlso CType(sender, MenuItem).DataContext IsNot Nothing) Then
                Dim theClock As Classes.Clock
                theClock = TryCast((CType(sender, MenuItem)).DataContext, Classes.Clock)

                deleteClock(theClock)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "An error has occured", MessageBoxButton.OK)
        End Try
    End Sub

    Private Sub add_Click(ByVal sender As Object, e As System.EventArgs)

        Try
            ' Same daily trial limit as starting a clock.
            If (App.Days.ContainsKey(DateTime.Now.ToShortDateString) AndAlso App.IsTrial) Then
                Dim result As MessageBoxResult
                result = MessageBox.Show("Only one timespan allowed per day in trial mode" + vbCrLf + vbCrLf + "Would you like to purchase full version now?", "Trial mode", MessageBoxButton.OKCancel)
                If (result = Windows.MessageBoxResult.OK) Then
                    App.BuyNow()
                End If
            Else
                ' The new span starts now and ends five minutes later. For example, 10:00 gives
                ' 10:05, so Stopped is not Date.MinValue and the editor accepts it.
                Dim newClock As Classes.Clock = New Classes.Clock()
                newClock.Started = DateTime.Now
                newClock.Stopped = DateTime.Now.Add(New TimeSpan(0, 5, 0))

                ' The span is added first so that the edits made in the overlay apply to the
                ' listed instance.
                App.TimespanList.Add(newClock)

                editClockDetails(newClock)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "An error has occured", MessageBoxButton.OK)
        End Try
    End Sub

    Private Sub backup_Click(ByVal sender As Object, e As EventArgs)
        Try
            ' Backup needs all clocks stopped. Declining the prompt cancels the backup. Accepting
            ' it stops the clock and resyncs the buttons.
            If (App.TimespanList.CurrentClockRunning) Then
                If (MessageBox.Show("All timers must be stopped before backup can begin" + vbCrLf + vbCrLf + "Stop current timer and proceed?", "Timer running", MessageBoxButton.OKCancel) = Windows.MessageBoxResult.OK) Then
                    StopClock()
                    EnableDisableButtons()
                Else
                    Return
                End If
            End If

            ' The empty check comes after stopping a clock, which may have just added the only
            ' span.
            If (App.TimespanList.Count = 0) Then
                MessageBox.Show("No data to backup", "No timers registered", MessageBoxButton.OK)
                Return
            End If

            If (App.IsTrial = True) Then
                Dim result As MessageBoxResult
                result = MessageBox.Show("Backup not allowed in trial mode" + vbCrLf + vbCrLf + "Would you like to purchase full version now?", "Trial mode", MessageBoxButton.OKCancel)
                If (result = Windows.MessageBoxResult.OK) Then
                    App.BuyNow()
                End If

            Else
                ' The backup is sent as an e-mail whose body is the list's ToString text.
                Dim task = New EmailComposeTask()
                task.Subject = "Hours WP7 Backup"
                task.Body = App.TimespanList.ToString()
                task.Show()

            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "An error has occured", MessageBoxButton.OK)
        End Try
    End Sub

    Protected Overrides Sub OnNavigatedFrom(e As System.Windows.Navigation.NavigationEventArgs)
        Try
            ' Saves history before the base navigation handling, whenever the page is left.
            App.SaveHistory()
            MyBase.OnNavigatedFrom(e)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "An error has occured", MessageBoxButton.OK)
        End Try
    End Sub

    Protected Overrides Sub OnNavigatedTo(e As System.Windows.Navigation.NavigationEventArgs)
        Try
            InitPage()
            MyBase.OnNavigatedTo(e)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "An error has occured", MessageBoxButton.OK)
        End Try
    End Sub

    Private Sub deleteall_Click(ByVal sender As Object, e As System.EventArgs)
        Try
            If (MessageBox.Show("Really delete entire history?", "Confirm delete", MessageBoxButton.OKCancel) = Windows.MessageBoxResult.OK) Then
                ' Clearing also removes a running clock's entry. It is added back and saved again,
                ' so the running clock stays in the list.
                App.TimespanList.Clear()
                App.SaveHistory()

                If (App.TimespanList.CurrentClockRunning) Then
                    App.TimespanList.Add(App.TimespanList.CurrentClock)
                    App.SaveHistory()
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "An error has occured", MessageBoxButton.OK)
        End Try
    End Sub

    ''' <summary>
    ''' On double-tap, a details prompt shows the tapped row's clock. Taps on anything other than a
    ''' StackPanel bound to a Clock are ignored.
    ''' </summary>
    Private Sub StackPanel_DoubleTap(ByVal sender As Object, e As System.Windows.Input.GestureEventArgs)
        Dim theClock As Classes.Clock = Nothing

        If (sender IsNot Nothing) Then
            Dim panel = TryCast(sender, StackPanel)

            If panel IsNot Nothing Then
                theClock = TryCast(panel.DataContext, Classes.Clock)

            End If
        End If

        If (theClock Is Nothing) Then
            Return
        End If

        Dim prompt = New Coding4Fun.Phone.Controls.MessagePrompt
        prompt.Title = "Details"
        ' The prompt body is a ucViewStartStop bound to the clock, so it shows that clock's
        ' values.
        prompt.Body = New ucViewStartStop With {.DataContext = theClock}

        prompt.Show()
    End Sub


End Class
