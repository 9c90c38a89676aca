<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' FormMain loaded with a Config.ini that the test writes, and the machine played from the other
''' end of the serial-line stand-in (stubs/serial/run.sh). Timer1 ticks only when a test says so.
''' </summary>
Public MustInherit Class Bench
    Implements IDisposable

    Protected Const DC1 = ChrW(&H11), DC2 = ChrW(&H12), DC3 = ChrW(&H13), DC4 = ChrW(&H14), LF = vbLf, CRLF = vbCrLf
    Protected Form As FormMain
    Protected ReadOnly Dir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
    Protected Shared ReadOnly Files As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(FormMain).Assembly.Location), "Files")
    Protected ReadOnly Editor As String = IO.Path.Combine(Dir, "editor.sh")
    Protected ReadOnly Line As New SerialPort("/tmp/nc-machine")

    ''' <summary>Writes Config.ini (the given lines first, so they win) and shows FormMain.</summary>
    Protected Sub Load(ParamArray settings() As String)
        IO.Directory.CreateDirectory(Files)
        IO.File.WriteAllLines(IO.Path.Combine(Files, "Config.ini"), settings.Concat({
            "Port=/dev/ttyUSB0", "OnlyUSB=OFF", "Directory=" + Dir, "FileOpen=OFF", "Interval=600000",
            "EditorPath=" + Editor}))
        ' The editor records the file that it was asked to open.
        IO.File.WriteAllText(Editor, "#!/bin/sh" + vbLf + "echo ""$1"" >> """ + Dir + "/edited""" + vbLf)
        Process.Start("chmod", "+x " + Editor).WaitForExit()
        Line.ReadTimeout = 2000
        Line.Open()
        Line.DiscardInBuffer()
        Form = New FormMain
        Form.Show()
        CType([Call]("S_Port"), SerialPort).DiscardInBuffer()
    End Sub

    ''' <summary>A file of the test's own folder, written with the text.</summary>
    Protected Function NcFile(name As String, text As String) As String
        Dim Path As String = IO.Path.Combine(Dir, name)
        IO.File.WriteAllText(Path, text)
        Return Path
    End Function

    ''' <summary>
    ''' Answers the next dialogs in turn: a button's text, or "=text" typed into an InputBox before
    ''' OK. The titles of the dialogs answered are kept in Seen.
    ''' </summary>
    Protected Sub Answer(ParamArray answers() As String)
        Dim Replies As New Queue(Of String)(answers)
        AddHandler Answerer.Tick, Sub()
                                      For Each Dialog In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal AndAlso Not Answered.Contains(f)).ToList()
                                          Answered.Add(Dialog)
                                          Dim Reply As String = Replies.Dequeue()
                                          Seen.Add(Dialog.Text)
                                          If Reply.StartsWith("=") Then
                                              Dialog.Controls.OfType(Of TextBox).First().Text = Reply.Substring(1)
                                              Reply = "OK"
                                          End If
                                          Dialog.Controls.OfType(Of Button).First(Function(b) b.Text = Reply).PerformClick()
                                      Next
                                  End Sub
        Answerer.Start()
    End Sub
    Private ReadOnly Answerer As New Timer With {.Interval = 100}
    Private ReadOnly Answered As New HashSet(Of Form)
    Protected ReadOnly Seen As New List(Of String)

    Public Sub Dispose() Implements IDisposable.Dispose
        Answerer.Dispose()
        If Form IsNot Nothing AndAlso Not Form.IsDisposed Then Form.Close()
        Line.Close()
        IO.Directory.Delete(Dir, True)
    End Sub

    ''' <summary>A member of any access: a method called with the arguments given, else a property or field.</summary>
    Protected Shared Function Member(target As Object, name As String, ParamArray args() As Object) As Object
        Const Flags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance
        Dim Method As MethodInfo = target.GetType().GetMethod(name, Flags)
        If Method IsNot Nothing Then
            Return Method.Invoke(target, args.Concat(Enumerable.Repeat(Type.Missing, Method.GetParameters().Length - args.Length)).ToArray())
        End If
        Dim Prop As PropertyInfo = target.GetType().GetProperty(name, Flags)
        If Prop IsNot Nothing Then Return Prop.GetValue(target)
        Return target.GetType().GetField(name, Flags).GetValue(target)
    End Function

    Protected Function [Call](name As String, ParamArray args() As Object) As Object
        Return Member(Form, name, args)
    End Function

    Protected Property Status As String
        Get
            Return [Call]("Status")
        End Get
        Set(value As String)
            GetType(FormMain).GetProperty("Status", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Form, value)
        End Set
    End Property

    Protected Sub Tick(Optional count As Integer = 1)
        For i = 1 To count
            [Call]("Timer1_Tick", Form, EventArgs.Empty)
        Next
    End Sub

    ''' <summary>The machine sends the text in ISO code (even parity in bit 8); the program has it when this returns.</summary>
    Protected Sub Machine(text As String)
        Dim Bytes() As Byte = text.Select(Function(c) CByte(AscW(c) Or If(Convert.ToString(AscW(c), 2).Count(Function(b) b = "1"c) Mod 2 = 1, &H80, 0))).ToArray()
        Line.Write(Bytes, 0, Bytes.Length)
        Dim Port As SerialPort = [Call]("S_Port")
        Dim Limit As Date = Now.AddSeconds(2)
        Do While Port.BytesToRead < Bytes.Length AndAlso Now < Limit
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>What the machine has heard until the line goes quiet, parity checked and dropped.</summary>
    Protected Function Heard() As String
        Dim Text As String = ""
        Threading.Thread.Sleep(200)
        Do While Line.BytesToRead > 0
            Do While Line.BytesToRead > 0
                Dim b As Integer = Line.ReadByte()
                Assert.Equal(0, Convert.ToString(b, 2).Count(Function(c) c = "1"c) Mod 2)
                Text += ChrW(b And &H7F)
            Loop
            Threading.Thread.Sleep(200)
        Loop
        Return Text
    End Function

    ''' <summary>What the editor was asked to open, once it has been.</summary>
    Protected Function Edited() As String
        Dim Limit As Date = Now.AddSeconds(5)
        Do Until IO.File.Exists(Dir + "/edited") OrElse Now > Limit
            Threading.Thread.Sleep(50)
        Loop
        Threading.Thread.Sleep(100)
        Return IO.File.ReadAllText(Dir + "/edited")
    End Function

    Protected Function LogText() As String
        Return IO.File.ReadAllText(Member(Member(Form, "MyLog"), "FilePath"))
    End Function
End Class
