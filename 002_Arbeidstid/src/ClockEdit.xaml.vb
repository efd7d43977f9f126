' A user control that edits the start and stop times of one Clock through paired date and time
' pickers. Each picker change writes the new value into the clock, then checkTimespan validates it
' and sets all four pickers again from the clock. Close runs the same check and only hides the
' control and raises Done when it passes. EditClock must be set before any picker change or Close,
' since every handler reads _editClock.
Imports System.Windows
Imports System.Windows.Controls
Imports Arbeidstid.Classes
Imports Microsoft.Phone.Controls
Partial Public Class ClockEdit
    Inherits UserControl

    Public Event Done As EventHandler(Of EventArgs)

    Private _editClock As Classes.Clock

    Public Sub New()
        InitializeComponent()
        AddHandler TimePickerStart.ValueChanged, AddressOf StartChanged
        AddHandler DatePickerStart.ValueChanged, AddressOf StartChanged

        AddHandler TimePickerStop.ValueChanged, AddressOf StopChanged
        AddHandler DatePickerStop.ValueChanged, AddressOf StopChanged
    End Sub

    Private Sub StopChanged(sender As Object, e As DateTimeValueChangedEventArgs)
        Try
            _editClock.Stopped = e.NewDateTime
            checkTimespan()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "An error has occured", MessageBoxButton.OK)
        End Try
    End Sub

    Private Function checkTimespan() As Boolean
        Dim retval As Boolean = True
        ' A negative span means stop is before start. For example, start 09:00 and stop 08:30
        ' gives -30 and shows the warning, while equal times give 0 and pass.
        If _editClock.Stopped.Subtract(_editClock.Started).TotalMinutes < 0 Then
            InvalidTimespan.Visibility = Windows.Visibility.Visible
            InvalidTimespan.FontWeight = FontWeights.ExtraBold
            retval = False
        ElseIf App.IsTrial AndAlso NotAllowedToSetThisDate() Then
            If MessageBox.Show("Only one timespan allowed per day in trial mode" & vbNewLine & vbNewLine & "Would you like to purchase full version now?", "Trial mode", MessageBoxButton.OKCancel) = System.Windows.MessageBoxResult.OK Then
                App.BuyNow()
            End If
            retval = False
        Else
            InvalidTimespan.Visibility = Windows.Visibility.Collapsed
        End If
        ' This runs on every outcome, so the pickers show the clock's values even when the check
        ' failed.
        SetPickers()
        Return retval
    End Function

    Private Function NotAllowedToSetThisDate() As Boolean
        Dim retval As Boolean
        For Each otherClock As Classes.Clock In App.TimespanList
            ' Clocks with the same Started value as the edited one are skipped, so a clock is not
            ' counted against itself.
            If otherClock.Started <> Me._editClock.Started AndAlso otherClock.StartShortDate = _editClock.StartShortDate Then
                retval = True
            End If
        Next
        Return retval
    End Function

    Private Sub StartChanged(sender As Object, e As DateTimeValueChangedEventArgs)
        Try
            _editClock.Started = e.NewDateTime
            checkTimespan()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "An error has occured", MessageBoxButton.OK)
        End Try
    End Sub

    Public Property EditClock As Classes.Clock
        Get
            Return _editClock
        End Get
        Set(value As Classes.Clock)
            ' Assigning the same instance again returns early without resetting the pickers.
            If value Is _editClock Then Exit Property
            _editClock = value
            SetPickers()
        End Set
    End Property

    Friend Sub Close()
        Try
            If checkTimespan() Then
                Me.Visibility = Windows.Visibility.Collapsed
                RaiseEvent Done(Me, EventArgs.Empty)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "An error has occured", MessageBoxButton.OK)
        End Try
    End Sub

    Private Sub SetPickers()
        DatePickerStart.Value = _editClock.Started
        TimePickerStart.Value = _editClock.Started
        DatePickerStop.Value = _editClock.Stopped
        TimePickerStop.Value = _editClock.Stopped
    End Sub
End Class
