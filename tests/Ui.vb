<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the main window as My.Application creates it, its controls found as a
''' user sees them, the dialogs answered, and a printer port on 127.0.0.1:9100.
''' </summary>
Friend Module Ui
    Private Const NonPublic As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>
    ''' Creates the main window through My.Application's OnCreateMainForm and shows it, in a fresh
    ''' working folder, where the program's "C:\..." folders land.
    ''' </summary>
    Public Function OpenMainWindow() As Form
        Environment.CurrentDirectory = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "labels-test-" & Guid.NewGuid().ToString("N"))).FullName
        Dim app = Activator.CreateInstance(GetType(createLabelsFromFilesX32.LabelsFromJson).Assembly.GetType("createLabelsFromFilesX32.My.MyApplication"))
        app.GetType().GetMethod("OnCreateMainForm", NonPublic).Invoke(app, Nothing)
        Dim window = CType(app.GetType().GetProperty("MainForm", NonPublic).GetValue(app), Form)
        window.Show()
        Application.DoEvents()
        Return window
    End Function

    Public Function Find(Of T As Control)(parent As Control, Optional text As String = Nothing) As T
        Return parent.Controls.OfType(Of T)().First(Function(c) text Is Nothing OrElse c.Text = text)
    End Function

    Public Function PrivateField(Of T)(obj As Object, name As String) As T
        Return CType(obj.GetType().GetField(name, NonPublic).GetValue(obj), T)
    End Function

    Public Function CallPrivate(obj As Object, name As String, ParamArray args() As Object) As Object
        Return obj.GetType().GetMethod(name, NonPublic).Invoke(obj, args)
    End Function

    ''' <summary>Opens the main window, types 127.0.0.1 as the printer and loads the JSON order.</summary>
    Public Function OpenWithJson(json As String, Optional ByRef seen As List(Of String) = Nothing) As Form
        Dim window = OpenMainWindow()
        Find(Of TextBox)(window).Text = "127.0.0.1"
        seen = LoadFile(window, "טען קובץ JSON", "order.json", json)
        Return window
    End Function

    ''' <summary>Writes the file, clicks the load button and picks the file in the dialog.</summary>
    Public Function LoadFile(window As Form, button As String, name As String, content As String) As List(Of String)
        Dim file = IO.Path.GetFullPath(name)
        IO.File.WriteAllText(file, content)
        Using answers As New Dialogs(file)
            Find(Of Button)(window, button).PerformClick()
            Return answers.Seen
        End Using
    End Function

    Public Const OrderJson As String = "{""OrderHeader"":{""Shipdate"":""2026-12-01""},""ticket"":""T-77"",""OrderDetail"":[" &
        "{""UnitID"":""U1"",""Product_Description"":"" Roses "",""Length"":60.6,""AWB"":""A1""},{""UnitID"":""U2""}]}"

    ''' <summary>Clicks the button while Ctrl is held on the X display.</summary>
    Public Sub ClickWithCtrl(window As Form, caption As String)
        Try
            HoldCtrl(window, True)
            Find(Of Button)(window, caption).PerformClick()
        Finally
            HoldCtrl(window, False)
        End Try
    End Sub

    ''' <summary>Holds or releases Ctrl, with the pointer over the window.</summary>
    Private Sub HoldCtrl(window As Form, down As Boolean)
        Dim point = window.PointToScreen(New Point(50, 50))
        Process.Start("xdotool", $"mousemove {point.X} {point.Y} key{If(down, "down", "up")} Control_L").WaitForExit()
        PumpUntil(Function() (Control.ModifierKeys = Keys.Control) = down, 5)
    End Sub

    Public Sub PumpUntil(done As Func(Of Boolean), Optional seconds As Integer = 20)
        Dim limit = DateTime.Now.AddSeconds(seconds)
        Do Until done() OrElse DateTime.Now > limit
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub
End Module

''' <summary>
''' Answers, while it lives, the dialog on top: a message box is read into Seen and closed; a file
''' dialog has its proposed name read into Seen, the next answer typed (when not empty) and is
''' accepted; an input box gets the next answer, or Cancel for Nothing; any other window gets the
''' next answer when that is an Action(Of Form).
''' </summary>
Friend Class Dialogs
    Implements IDisposable
    Private ReadOnly answers As New Queue(Of Object)
    Private ReadOnly timer As New Timer With {.Interval = 100}
    Public ReadOnly Seen As New List(Of String)

    Public Sub New(ParamArray answers() As Object)
        For Each item In answers
            Me.answers.Enqueue(item)
        Next
        AddHandler timer.Tick, AddressOf Answer
        timer.Start()
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs)
        Dim top = Application.OpenForms.Cast(Of Form)().Last()
        Dim buttons = top.Controls.OfType(Of Button)().ToList()
        If top.GetType().Name = "MessageBoxForm" Then
            Seen.Add(PrivateField(Of String)(top, "msgbox_text"))
            Act(top, AddressOf buttons.First().PerformClick)
        ElseIf top.GetType().Name = "DialogForm" Then
            Dim fileName = top.Controls.OfType(Of ComboBox)().First(Function(c) Math.Abs(c.Top - Find(Of Label)(top, "File name:").Top) < 10)
            Seen.Add(fileName.Text)
            Dim typed = CStr(answers.Dequeue())
            If typed <> "" Then fileName.Text = typed
            Act(top, AddressOf buttons.First(Function(b) b.Text = "Open" OrElse b.Text = "Save").PerformClick)
        ElseIf TypeOf top Is createLabelsFromFilesX32.LabelsFromJson OrElse answers.Count = 0 Then
            Return
        ElseIf TypeOf answers.Peek() Is Action(Of Form) Then
            Dim answer = CType(answers.Dequeue(), Action(Of Form))
            Act(top, Sub() answer(top))
        ElseIf top.Controls.OfType(Of TextBox)().Any() Then
            Dim typed = CStr(answers.Dequeue())
            If typed IsNot Nothing Then top.Controls.OfType(Of TextBox)().First().Text = typed
            Act(top, AddressOf buttons.First(Function(b) b.Text = If(typed Is Nothing, "Cancel", "OK")).PerformClick)
        End If
    End Sub

    ''' <summary>Acts after this tick, so that a dialog the action opens is answered too.</summary>
    Private Sub Act(top As Form, action As Action)
        timer.Stop()
        top.BeginInvoke(Sub()
                            timer.Start()
                            action()
                        End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class

''' <summary>Listens on 127.0.0.1:9100 as the label printer and keeps each connection's bytes.</summary>
Friend Class PrinterPort
    Implements IDisposable
    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 9100)
    Public ReadOnly Jobs As New Concurrent.ConcurrentQueue(Of Byte())

    Public Sub New()
        listener.Start()
        listener.BeginAcceptTcpClient(AddressOf Accept, Nothing)
    End Sub

    Private Sub Accept(result As IAsyncResult)
        Try
            Using client = listener.EndAcceptTcpClient(result), data As New IO.MemoryStream()
                client.GetStream().CopyTo(data)
                Jobs.Enqueue(data.ToArray())
            End Using
            listener.BeginAcceptTcpClient(AddressOf Accept, Nothing)
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
    End Sub
End Class
