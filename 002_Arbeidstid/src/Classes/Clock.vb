' Clock holds one work period as a start and a stop Date, where Date.MinValue means that moment is
' not set yet. For data binding, it splits each date into string parts such as date, time, year,
' hour and weekday, and each part is an empty string while its date is unset. Setting Started or
' Stopped raises PropertyChanged for the property itself and for every string derived from it, so
' bound views refresh together. StartClock stamps the start with the current time. StopClock
' stamps the stop only once. CompareTo lets lists of periods be ordered by start time.
Imports System.ComponentModel
Imports Extensions

Namespace Classes
Public Class Clock
    Implements INotifyPropertyChanged, IComparable
    
    Private _started As Date
    Private _stopped As Date
    ''' <summary>
    ''' These shared icon paths are the same for every instance; the App's TimespanList getter fills
    ''' them the first time it finds HistoryIconUri still Nothing.
    ''' </summary>
    Private Shared _HistoryIconUri As String
    Private Shared _CloseButtonIconUri As String

        Public Shared Property HistoryIconUri() As String
            Get
                Return _HistoryIconUri
            End Get
            Set
                _HistoryIconUri = Value
            End Set
        End Property

        Public Shared Property CloseButtonIconUri() As String
            Get
                Return _CloseButtonIconUri
            End Get
            Set
                _CloseButtonIconUri = Value
            End Set
        End Property

    Public Property Started() As Date
        Get
            Return _started
        End Get
        Set(ByVal value As Date)
            ' An equal value returns early, so assigning the same start again raises no change
            ' events.
            If value = _started Then Return
            _started = value
            NotifyStartChanged()
        End Set
    End Property

    Private Function getElapsedTime(ByVal dateStart As Date, ByVal dateStop As Date) As String
        ' A period whose stop is still Date.MinValue is running and has no duration yet, so it
        ' shows an empty string instead of a negative span. For example, a start of 09:00 and a
        ' stop of 17:30 pass an 8:30 TimeSpan to TsToString.
        If _stopped = Date.MinValue Then Return ""
        Return dateStop.Subtract(dateStart).TsToString(False)
    End Function

    Private Function getDateString(ByVal thedate As Date, Optional ByVal shortdate As Boolean = False) As String
        ' Every get helper below returns an empty string for Date.MinValue, so an unset date binds
        ' as blank text instead of the year 1 date.
        If thedate = Date.MinValue Then Return ""
        ' When shortdate is True the culture's short date format is used. StartShortDate relies on
        ' this, and App uses it as the key that groups periods by day.
        If shortdate Then
            Return thedate.ToShortDateString
        End If

        Return thedate.ToLongDateString
    End Function
    Private Function getLongTime(ByVal thedate As Date) As String
        If thedate = Date.MinValue Then Return ""
        Return thedate.ToLongTimeString
    End Function
    Private Function getYear(ByVal thedate As Date) As String
        If thedate = Date.MinValue Then Return ""
        ' The Integer year is converted to a String implicitly on return; the month, day and
        ' similar helpers work the same way.
        Return thedate.Year
    End Function
    Private Function getMonth(ByVal thedate As Date) As String
        If thedate = Date.MinValue Then Return ""
        Return thedate.Month
    End Function
    Private Function getDay(ByVal thedate As Date) As String
        If thedate = Date.MinValue Then Return ""
        Return thedate.Day
    End Function
    Private Function getDayOfWeek(ByVal thedate As Date) As String
        If thedate = Date.MinValue Then Return ""
        Return thedate.DayOfWeek.ToString
    End Function
    Private Function getHour(ByVal thedate As Date) As String
        If thedate = Date.MinValue Then Return ""
        Return thedate.Hour.ToString
    End Function

    Private Function getMinute(ByVal thedate As Date) As String
        If thedate = Date.MinValue Then Return ""
        Return thedate.Minute.ToString

    End Function
    Private Function getSecond(ByVal thedate As Date) As String
        If thedate = Date.MinValue Then Return ""
        Return thedate.Second.ToString
    End Function

    ' Split output from _started in simpler values
    Public ReadOnly Property StartLongDate() As String
        Get
            Return getDateString(_started)
        End Get
    End Property

    Public ReadOnly Property StartShortDate() As String
        Get
            ' App's unique-day dictionary is keyed on this string, so two periods on the same
            ' calendar day share one key.
            Return getDateString(_started, True)
        End Get
    End Property

    Public ReadOnly Property StartLongTime() As String
        Get
            Return getLongTime(_started)
        End Get
    End Property


    Public ReadOnly Property StartYear() As String
        Get
            Return getYear(_started)
        End Get
    End Property

    Public ReadOnly Property StartMonth() As String
        Get
            Return getMonth(_started)
        End Get
    End Property

    Public ReadOnly Property StartDay() As String
        Get
            Return getDay(_started)
        End Get
    End Property

    Public ReadOnly Property StartWeekDay() As String
        Get
            Return getDayOfWeek(_started)
        End Get
    End Property

    Public ReadOnly Property StartHour() As String
        Get
            Return getHour(_started)
        End Get
    End Property

    Public ReadOnly Property StartMinute() As String
        Get
            Return getMinute(_started)
        End Get
    End Property

    Public ReadOnly Property StartSecond() As String
        Get
            Return getSecond(_started)
        End Get
    End Property

    ' Split output from _stopped in simpler values
    Public ReadOnly Property StopLongDate() As String
        Get
            Return getDateString(_stopped)
        End Get
    End Property

    Public ReadOnly Property StopLongTime() As String
        Get
            Return getLongTime(_stopped)
        End Get
    End Property

    Public ReadOnly Property StopYear() As String
        Get
            Return getYear(_stopped)
        End Get
    End Property

    Public ReadOnly Property StopMonth() As String
        Get
            Return getMonth(_stopped)
        End Get
    End Property

    Public ReadOnly Property StopDay() As String
        Get
            Return getDay(_stopped)
        End Get
    End Property

    Public ReadOnly Property StopWeekDay() As String
        Get
            Return getDayOfWeek(_stopped)
        End Get
    End Property

    Public ReadOnly Property StopHour() As String
        Get
            Return getHour(_stopped)
        End Get
    End Property

    Public ReadOnly Property StopMinute() As String
        Get
            Return getMinute(_stopped)
        End Get
    End Property

    Public ReadOnly Property StopSecond() As String
        Get
            Return getSecond(_stopped)
        End Get
    End Property

    ' Elapsed time
    Public ReadOnly Property ElapsedTime() As String
        Get
            ' This is the only derived property that depends on both dates, which is why both
            ' change notifiers raise it.
            Return getElapsedTime(_started, _stopped)
        End Get
    End Property

    Public Property Stopped() As Date
        Get
            Return _stopped
        End Get
        Set(ByVal value As Date)
            ' As with Started, an unchanged value is ignored, so StopClock's assignment notifies
            ' only on the first real stop.
            If value = _stopped Then Return
            _stopped = value
            NotifyStoppedChanged()
        End Set
    End Property

    ' Events
    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(ByVal propertyName As String)
        ' If there are no subscribers, RaiseEvent does nothing, so a Clock built during XML
        ' loading can set its dates before any view binds.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

    Public Sub StartClock()
        ' Each call overwrites Started with the current time, even on a period that is already
        ' running or stopped; Stopped is left as it is.
        Started = DateTime.Now
    End Sub

    Sub StopClock()
        ' The stop is stamped only while it is unset, so calling this again on a stopped period
        ' keeps the first stop time.
        If Stopped = Date.MinValue Then
            Stopped = DateTime.Now
        End If
    End Sub

    ''' <summary>
    ''' Raises a change for Stopped and for each Stop string derived from it, plus ElapsedTime, so
    ''' the list views refresh in one pass.
    ''' </summary>
    Private Sub NotifyStoppedChanged()
        NotifyPropertyChanged("Stopped")
        NotifyPropertyChanged("StopLongDate")
        NotifyPropertyChanged("StopLongTime")
        NotifyPropertyChanged("StopDay")
        NotifyPropertyChanged("StopYear")
        NotifyPropertyChanged("StopMonth")
        NotifyPropertyChanged("StopWeekDay")
        NotifyPropertyChanged("StopHour")
        NotifyPropertyChanged("StopMinute")
        NotifyPropertyChanged("StopSecond")
        NotifyPropertyChanged("StopShortDate")
        NotifyPropertyChanged("ElapsedTime")
    End Sub

    ''' <summary>
    ''' Mirrors NotifyStoppedChanged for the start side, including ElapsedTime, because a new start
    ''' changes the duration.
    ''' </summary>
    Private Sub NotifyStartChanged()
        NotifyPropertyChanged("Started")
        NotifyPropertyChanged("StartLongDate")
        NotifyPropertyChanged("StartLongTime")
        NotifyPropertyChanged("StartDay")
        NotifyPropertyChanged("StartYear")
        NotifyPropertyChanged("StartMonth")
        NotifyPropertyChanged("StartWeekDay")
        NotifyPropertyChanged("StartHour")
        NotifyPropertyChanged("StartMinute")
        NotifyPropertyChanged("StartSecond")
        NotifyPropertyChanged("StartShortDate")
        NotifyPropertyChanged("ElapsedTime")
    End Sub

    ''' <summary>
    ''' Orders by start time, earliest first. For example, a period started at 09:00 compared with
    ''' one started at 10:00 gives -1. A non-Clock or Nothing argument makes other Nothing, and
    ''' reading its Started then throws.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim other = TryCast(obj, Clock)
        If other.Started > Me.Started Then
            Return -1
        ElseIf other.Started < Me.Started Then
            Return 1
        End If

        ' Two periods that started at the same instant compare as equal, so their order after
        ' sorting depends on the sorting routine.
        Return 0
    End Function

End Class
End Namespace
