' Stand-in for the phone platform: the phone, which runs the app and shows its screen as text.
Imports System.ComponentModel
Imports System.IO
Imports System.IO.IsolatedStorage
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Navigation
Imports System.Windows.Threading
Imports Microsoft.Phone.Controls
Imports Microsoft.Phone.Shell
Imports Coding4Fun.Phone.Controls

Namespace WindowsPhone
    Public Class Phone
        Friend Shared Current As Phone
        Private ReadOnly _app As Application
        Private ReadOnly _input As TextReader
        Private ReadOnly _output As TextWriter
        Private _title As String
        Private _leaving As String()
        Private _task As String()
        Private _menu As ContextMenu
        Private _closed As Boolean
        Private _exitCode As Integer
        Friend Prompt As MessagePrompt

        Private Sub New(app As Application, input As TextReader, output As TextWriter)
            _app = app
            _input = input
            _output = output
        End Sub

        ''' <summary>
        ''' Launches the app, then shows the screen after each touch until the app closes or the
        ''' input ends. Returns non-zero when an exception that the app left unhandled ended it.
        ''' </summary>
        Public Shared Function Run(app As Application, input As TextReader, output As TextWriter) As Integer
            Dim phone As New Phone(app, input, output)
            Current = phone
            IsolatedStorageSettings.Reset()
            DispatcherTimer.Running.Clear()
            phone.Guard(AddressOf phone.Launch)
            Do Until phone._closed
                phone.ShowScreen()
                Dim touch = phone.ReadTouch()
                ' Timers fire only here, between touches, and during a wait. On a real phone a
                ' DispatcherTimer ticks on its own schedule, so here a running timer's display
                ' changes only when a touch or wait comes.
                phone.Tick()
                If touch Is Nothing Then
                    phone.Guard(AddressOf phone.Close)
                Else
                    phone.Guard(Sub() phone.Touch(touch))
                End If
            Loop
            Return phone._exitCode
        End Function

        Private ReadOnly Property Service As PhoneApplicationService
            Get
                Return _app.ApplicationLifetimeObjects.OfType(Of PhoneApplicationService)().FirstOrDefault()
            End Get
        End Property

        Private ReadOnly Property Page As PhoneApplicationPage
            Get
                Return TryCast(_app.Frame?.Content, PhoneApplicationPage)
            End Get
        End Property

        ''' <summary>
        ''' Raises Launching, then navigates the app's frame to the start page that the manifest
        ''' names in its DefaultTask.
        ''' </summary>
        Private Sub Launch()
            Dim manifest As XDocument
            Using stream = _app.GetType().Assembly.GetManifestResourceStream("WMAppManifest.xml")
                manifest = XDocument.Load(stream)
            End Using
            _title = manifest.Descendants().First(Function(e) e.Name.LocalName = "App").@Title
            Service?.RaiseLaunching()
            _app.Frame.Navigate(New Uri("/" & manifest.Descendants().First(Function(e) e.Name.LocalName = "DefaultTask").@NavigationPage, UriKind.Relative))
        End Sub

        ''' <summary>
        ''' The app closes even when a handler of its closing throws.
        ''' </summary>
        Private Sub Close()
            _closed = True
            Try
                Page?.NavigatedFrom(New NavigationEventArgs)
                Service?.RaiseClosing()
                _app.RaiseExit()
            Finally
                IsolatedStorageSettings.ApplicationSettings.Save()
                Say(TileText())
            End Try
        End Sub

        ''' <summary>
        ''' A task that the app showed takes the screen once the handler has returned.
        ''' </summary>
        Friend Sub Leave(ParamArray task As String())
            _leaving = task
        End Sub

        Private Sub Deactivate()
            _task = _leaving
            _leaving = Nothing
            Page?.NavigatedFrom(New NavigationEventArgs)
            Service?.RaiseDeactivated()
            IsolatedStorageSettings.ApplicationSettings.Save()
        End Sub

        Private Sub Activate()
            _task = Nothing
            Service?.RaiseActivated()
            Page?.NavigatedTo(New NavigationEventArgs)
        End Sub

        ''' <summary>
        ''' Runs what the app does for one event. An exception that escapes goes to the app's
        ''' UnhandledException; left unhandled there, it ends the app.
        ''' </summary>
        Private Sub Guard(action As Action)
            Try
                action()
            Catch ex As Exception
                Dim handled = False
                Try
                    handled = _app.Unhandled(ex)
                Catch
                    ' A handler that throws in turn leaves the exception unhandled.
                End Try
                If Not handled Then
                    Say("The app has ended: " & ex.Message)
                    _exitCode = 1
                    _closed = True
                End If
            End Try
            If _leaving IsNot Nothing AndAlso Not _closed Then Guard(AddressOf Deactivate)
        End Sub

        ''' <summary>
        ''' Runs each timer that is due.
        ''' </summary>
        Private Sub Tick()
            For Each due In DispatcherTimer.Running.ToList()
                If due.Due <= Date.Now AndAlso due.IsEnabled AndAlso Not _closed Then Guard(AddressOf due.RaiseTick)
            Next
        End Sub

        ''' <summary>
        ''' The next touch: blank lines and lines starting with # are passed over. Nothing when the
        ''' input has ended.
        ''' </summary>
        Friend Function ReadTouch() As String
            Do
                Dim line = _input.ReadLine()
                If line Is Nothing Then Return Nothing
                line = line.Trim()
                If line <> "" AndAlso Not line.StartsWith("#") Then
                    _output.WriteLine("> " & line)
                    Return line
                End If
            Loop
        End Function

        Friend Sub Say(ParamArray lines As String())
            For Each line In lines
                _output.WriteLine(line)
            Next
        End Sub

        Private Sub Touch(touch As String)
            Dim words = touch.Split(" "c, 2)
            Dim what = If(words.Length > 1, words(1).Trim(), "")
            If _task IsNot Nothing Then
                ' While a task holds the screen, the task itself takes no touches: only back,
                ' which returns to the app, and wait act.
                If touch = "back" Then Activate() Else If words(0) = "wait" Then Wait(what) Else Say("(the app is in the background: back returns to it)")
                Return
            End If
            Select Case words(0)
                Case "tap" : Tap(what)
                Case "hold" : Hold(what)
                Case "doubletap" : DoubleTap(what)
                Case "pick" : Pick(what)
                Case "back" : Back()
                Case "wait" : Wait(what)
                Case Else : Say("(touches: tap X, hold N, doubletap N, pick X VALUE, back, wait N)")
            End Select
        End Sub

        Private Shared Function Same(a As Object, b As String) As Boolean
            Return a IsNot Nothing AndAlso String.Equals(a.ToString(), b, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' The elements on screen, the page's first; a pivot holds only its selected item.
        ''' </summary>
        Private Function OnScreen(Optional element As FrameworkElement = Nothing) As IEnumerable(Of FrameworkElement)
            element = If(element, Page)
            If element Is Nothing OrElse element.Visibility = Visibility.Collapsed Then Return New FrameworkElement() {}
            Return {element}.Concat(element.Shown().SelectMany(Function(c) OnScreen(c)))
        End Function

        Private Sub Tap(what As String)
            If Prompt IsNot Nothing Then
                If Same("ok", what) Then Prompt = Nothing Else Say("(the prompt is open: tap ok or back)")
                Return
            End If
            If _menu IsNot Nothing Then
                Dim item = _menu.Items.OfType(Of MenuItem)().FirstOrDefault(Function(i) Same(i.Header, what))
                _menu = Nothing
                If item IsNot Nothing Then item.Tap() Else Say("(the menu closed: no item " & what & ")")
                Return
            End If
            For Each element In OnScreen()
                Dim pivot = TryCast(element, Pivot)
                Dim header = pivot?.Items.OfType(Of PivotItem)().FirstOrDefault(Function(i) Same(i.Header, what) OrElse Same(i.Name, what))
                If header IsNot Nothing Then
                    pivot.SelectedItem = header
                    Return
                End If
                Dim button = TryCast(element, ButtonBase)
                If button IsNot Nothing AndAlso (Same(button.Name, what) OrElse Same(button.Caption(), what)) Then
                    button.Tap()
                    Return
                End If
            Next
            Dim bar = Page?.ApplicationBar
            If bar IsNot Nothing AndAlso bar.IsVisible Then
                Dim item = bar.Buttons.Cast(Of ApplicationBarMenuItem)().Concat(bar.MenuItems).FirstOrDefault(Function(i) Same(i.Text, what))
                If item IsNot Nothing Then
                    item.Tap()
                    Return
                End If
            End If
            Say("(nothing on the screen to tap: " & what & ")")
        End Sub

        ''' <summary>
        ''' The Nth item (from 1) of the list on the screen.
        ''' </summary>
        Private Function ListItem(number As String) As FrameworkElement
            Dim list = OnScreen().OfType(Of ListBox)().FirstOrDefault()
            Dim n As Integer
            If list Is Nothing OrElse Not Integer.TryParse(number, n) OrElse n < 1 OrElse n > list.Containers.Count Then
                Say("(no item " & number & " in a list on the screen)")
                Return Nothing
            End If
            Return list.Containers(n - 1)
        End Function

        Private Sub Hold(number As String)
            Dim item = ListItem(number)
            If item IsNot Nothing Then _menu = OnScreen(item).Select(Function(e) e.ContextMenu).FirstOrDefault(Function(m) m IsNot Nothing)
        End Sub

        Private Sub DoubleTap(number As String)
            Dim item = ListItem(number)
            If item IsNot Nothing Then OnScreen(item).FirstOrDefault(Function(e) e.TakesDoubleTap)?.RaiseDoubleTap()
        End Sub

        Private Sub Pick(what As String)
            Dim words = what.Split(" "c, 2)
            Dim picker = OnScreen().OfType(Of DateTimePickerBase)().FirstOrDefault(Function(p) p.Name = words(0))
            If picker Is Nothing OrElse words.Length < 2 Then
                Say("(no picker " & words(0) & " on the screen, or no value)")
                Return
            End If
            Try
                picker.Pick(words(1).Trim())
            Catch ex As FormatException
                Say("(" & picker.Name & " cannot take " & words(1) & ")")
            End Try
        End Sub

        ''' <summary>
        ''' Closes an open prompt or menu first; else the page's BackKeyPress, and unless that
        ''' cancels, the app closes.
        ''' </summary>
        Private Sub Back()
            If Prompt IsNot Nothing Then
                Prompt = Nothing
            ElseIf _menu IsNot Nothing Then
                _menu = Nothing
            Else
                Dim e As New CancelEventArgs
                Page?.PressBack(e)
                ' An uncancelled back always closes the app here, whereas a real phone first goes
                ' back to the previous page when the frame has one.
                If Not e.Cancel Then Close()
            End If
        End Sub

        Private Sub Wait(seconds As String)
            Dim n As Double
            If Not Double.TryParse(seconds, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, n) Then
                Say("(wait takes seconds)")
                Return
            End If
            Dim until = Date.Now.AddSeconds(n)
            Do While Date.Now < until AndAlso Not _closed
                System.Threading.Thread.Sleep(TimeSpan.FromMilliseconds(Math.Min(50, Math.Max(0, (until - Date.Now).TotalMilliseconds))))
                Tick()
            Loop
        End Sub

        Private Function TileText() As String
            Dim data = ShellTile.ActiveTiles.First().Data
            Return "tile: " & data.BackTitle & " | " & data.BackContent?.Replace(vbCrLf, " ").Replace(vbLf, " ")
        End Function

        Private Sub ShowScreen()
            Dim lines As New List(Of String) From {"==== " & _title & " ===="}
            If _task IsNot Nothing Then
                lines.AddRange(_task)
            ElseIf Page IsNot Nothing Then
                Page.ShowOn(lines)
                Dim bar = Page.ApplicationBar
                If bar IsNot Nothing AndAlso bar.IsVisible Then
                    lines.Add("app bar: " & String.Join(" ", bar.Buttons.Select(Function(b) "[" & b.Text & " <" & b.IconUri?.OriginalString & ">]")) &
                              If(bar.MenuItems.Count > 0, " ... " & String.Join(", ", bar.MenuItems.Select(Function(m) m.Text)), ""))
                End If
                If _menu IsNot Nothing Then lines.Add("menu: " & String.Join(" | ", _menu.Items.OfType(Of MenuItem)().Select(Function(i) i.Header)))
                If Prompt IsNot Nothing Then
                    lines.Add("+ " & Prompt.Title)
                    Dim body = TryCast(Prompt.Body, FrameworkElement)
                    If body IsNot Nothing Then lines.AddRange(body.Lines().Select(Function(l) "| " & l)) Else lines.Add("| " & Prompt.Body?.ToString())
                    lines.Add("[ ok ]")
                End If
            End If
            lines.Add(TileText())
            Say(lines.ToArray())
        End Sub
    End Class
End Namespace
