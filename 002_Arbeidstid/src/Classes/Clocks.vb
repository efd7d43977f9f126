Imports System.Collections.ObjectModel
Imports Extensions

Namespace Classes
''' <summary>
''' The history list. StartClock stops any running period first, so at most one period is running
''' through this API.
''' </summary>
Public Class Clocks
    Inherits ObservableCollection(Of Clock)

    Private Shared _HistoryIconUri As String
    Private _currentClock As Clock

    Public Shared Property HistoryIconUri() As String
        Get
            Return _HistoryIconUri
        End Get
        Set
            _HistoryIconUri = Value
        End Set
    End Property

    ''' <summary>
    ''' Stopping first means starting a new period closes the previous one at about the same moment.
    ''' </summary>
    Public Function StartClock() As Clock
        StopClock()

        Dim newClock As New Clock
        newClock.StartClock()

        _currentClock = newClock
        Add(newClock)

        ' The collection raises this itself, so views bound to CurrentStart refresh.
        NotifyPropertyChanged("CurrentStart")
        Return newClock
    End Function

    Public Sub StopClock()
        If CurrentClockRunning = True Then
            _currentClock.StopClock()
            NotifyPropertyChanged("CurrentStart")
        End If
    End Sub

    Public ReadOnly Property CurrentClockRunning() As Boolean
        Get
            If CurrentClock Is Nothing Then Return False
            ' Running means a start is set and no stop is recorded yet.
            If CurrentClock.Started > Date.MinValue AndAlso CurrentClock.Stopped = Date.MinValue Then
                Return True
            End If

            Return False
        End Get
    End Property

    Public ReadOnly Property CurrentStart() As String
        Get
            If CurrentClockRunning Then
                Return _currentClock.Started.ToShortDateString & ", " & _currentClock.Started.ToShortTimeString
            End If

            Return String.Empty
        End Get

    End Property

    Public Overrides Function ToString() As String

        ' first sort the list, make sure it is more or less up to date
        BubbleSort()

        Dim returnstring As String = "Currently registered hours " & vbCrLf & vbCrLf

        For Each period In Me
            returnstring += period.Started.ToShortDateString & ", " & period.Started.ToShortTimeString & "   ->   "
            ' A running period has no stop yet, so its stop and duration stay blank.
            If period.Stopped > Date.MinValue Then returnstring += period.Stopped.ToShortDateString & ", " & period.Stopped.ToShortTimeString & _
                "   =   " & period.Stopped.Subtract(period.Started).ToString
            returnstring += vbCrLf
        Next

        Return returnstring
    End Function


    ''' <summary>
    ''' _currentClock is not stored in the saved XML, so after loading it falls back to the last
    ''' running item, else the last item in list order.
    ''' </summary>
    Public ReadOnly Property CurrentClock() As Clock
        Get
            If _currentClock Is Nothing AndAlso Count > 0 Then
                _currentClock = If(Items.LastOrDefault(Function(c) c.Stopped = Date.MinValue), Items(Count - 1))
            End If

            Return _currentClock
        End Get
    End Property

#Region "Notify"
    ' Events
    Private Sub NotifyPropertyChanged(ByVal propertyName As String)
        ' ObservableCollection already implements INotifyPropertyChanged, so its protected raiser
        ' is reused here.
        Me.OnPropertyChanged(New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
#End Region
End Class
End Namespace
