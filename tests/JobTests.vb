''' <summary>One test for each job of JOBS.md, through FormMain as the program joins it.</summary>
Public Class JobTests
    Inherits Bench

    <Fact>
    Public Sub Start()
        ' The given lines come before the defaults that Load appends, and FormConfig.FindKey
        ' returns the first match, so BaudRate=4800 and the position 50,60 take effect while the
        ' port name comes from the default Port line.
        Load("BaudRate=4800", "Left=50", "Top=60")
        Dim Port As SerialPort = [Call]("S_Port")
        Assert.Equal("待機", Status)
        Assert.True(Port.IsOpen)
        Assert.Equal("/dev/ttyUSB0", Port.PortName)
        Assert.Equal(4800, Port.BaudRate)
        Assert.Equal(New Point(50, 60), Form.Location)
        ' LogText reads the file at MyLog.FilePath, which is today's day file, so start-up must
        ' have logged a line containing System Manufacturer today.
        Assert.Contains("System Manufacturer", LogText())
    End Sub

    <Fact>
    Public Sub QueueFiles()
        Load()
        NcFile("a.nc", "O1" + vbCrLf + "G0")
        NcFile("b.TXT", "O2")
        NcFile("c.doc", "O3")
        IO.Directory.CreateDirectory(Dir + "/sub")
        NcFile("sub/d.nc", "O4")
        ' Dropping a folder queues its files by extension: a.nc and b.TXT are taken, so the case
        ' of the extension does not matter, while c.doc is not taken and sub/d.nc is not reached,
        ' so subfolders are not searched.
        [Call]("ListBox1_DragDrop", Nothing, New DragEventArgs(New DataObject(DataFormats.FileDrop, {Dir}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
        Dim List As ListBox = [Call]("ListBox1")
        ' The names are sorted before the comparison because the order in which a folder lists its
        ' files is not fixed.
        Assert.Equal({"a.nc", "b.TXT"}, List.Items.Cast(Of String).Select(Function(i) IO.Path.GetFileName(i)).OrderBy(Function(i) i))
        ' Both files are refused with a dialog each: e.nc holds O5 and O0005, which is the number
        ' 5 twice, and f.nc reuses O2, which b.TXT already queued.
        Answer("OK", "OK")
        Form.SetFile(NcFile("sub/e.nc", "O5" + vbCrLf + "O0005"))
        Form.SetFile(NcFile("sub/f.nc", "O2(AGAIN)"))
        Assert.Equal(2, Seen.Count)
        Assert.Equal(2, List.Items.Count)
    End Sub

    <Fact>
    Public Sub QueueText()
        Load()
        ' The editor drops the second line and renumbers O7 as O17.
        IO.File.WriteAllText(Editor, "#!/bin/sh" + LF + "sed -i -e 2d -e s/O7/O17/ ""$(printf %s ""$1"" | tr '\\' /)""" + LF)
        Answer("=7", "No", "OK", "Yes", "Yes")
        ' A plain string in the DataObject makes this a text drop rather than a FileDrop of paths.
        Dim Drop = Sub(text As String) [Call]("ListBox1_DragDrop", Nothing, New DragEventArgs(New DataObject(text), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
        Drop("G01 X1.")
        Drop("O7(T1)" + vbCrLf + "G02")
        Assert.Equal(3, Seen.Count)
        ' Only the first drop is held: the typed 7 became an O7 line above it. The second text,
        ' which reuses O7, was turned away through the No and OK answers.
        Assert.Equal("O7" + vbCrLf + "G01 X1.", Member([Call]("Files_"), "NakedStr"))
        ' Queued text appears in the list as one entry named Holding, not as a path.
        Assert.Equal("Holding", CType([Call]("ListBox1"), ListBox).Items(0))
        ' A repeated number, and one already queued, each fixed in the editor once.
        Form.SetFile(NcFile("a.nc", "O9"))
        Drop("O5" + vbCrLf + "O5" + vbCrLf + "O6")
        Drop("O7" + vbCrLf + "O9")
        Assert.Equal(5, Seen.Count)
        ' In the editor, O5,O5,O6 loses its second line and becomes O5,O6, and O7,O9 loses O9 and
        ' is renumbered O17. After the two Yes answers, both are appended to the held text in drop
        ' order.
        Assert.Equal("O7" + vbCrLf + "G01 X1." + vbCrLf + "O5" + vbCrLf + "O6" + vbCrLf + "O17" + vbCrLf, Member([Call]("Files_"), "NakedStr"))
    End Sub

    <Fact>
    Public Sub RemoveFromList()
        Load()
        Form.SetFile(NcFile("a.nc", "O1"))
        Form.SetFile(NcFile("b.nc", "O2"))
        [Call]("ListBox1_DragDrop", Nothing, New DragEventArgs(New DataObject("O3"), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
        Dim List As ListBox = [Call]("ListBox1")
        Dim Remove As ToolStripMenuItem = [Call]("リストから除去ToolStripMenuItem")
        ' Held text sits at index 0 ahead of the files, so index 1 is a.nc. No answer is queued,
        ' so removing a file must not open a dialog.
        List.SelectedIndex = 1
        Remove.PerformClick()
        Assert.Equal({"Holding", Dir + "/b.nc"}, List.Items.Cast(Of String))
        ' Removing the Holding entry asks first, and Yes lets it go.
        Answer("Yes")
        List.SelectedIndex = 0
        Remove.PerformClick()
        Assert.Equal({Dir + "/b.nc"}, List.Items.Cast(Of String))
    End Sub

    <Fact>
    Public Sub Send()
        Load()
        Form.SetFile(NcFile("a.nc", "%" + vbCrLf + "O0001(TEST A)" + vbCrLf + "G01 X1.0 Y2.0" + vbCrLf + "M30" + vbCrLf + ":0002" + vbCrLf + "G00 X0" + vbCrLf))
        Form.SetFile(NcFile("b.nc", "IF[#1GT#2]GOTO5"))
        ' The machine's DC1 asks for a send, and the next tick carries it out.
        Machine(DC1)
        Tick()
        ' The expected line shows that both files go out as one stream framed by DC2 and DC4, with
        ' a single % at each end. Spaces are dropped, :0002 goes out as O0002, and each CRLF goes
        ' out as LF.
        Assert.Equal(DC2 + "%" + LF + "O0001(TEST A)" + LF + "G01X1.0Y2.0" + LF + "M30" + LF + "O0002" + LF + "G00X0" + LF + "IF[#1GT#2]GOTO5" + LF + "%" + DC4, Heard())
        Assert.Equal("送信終了", Status)
        ' Files that have been sent leave the queue.
        Assert.Empty(CType([Call]("ListBox1"), ListBox).Items)
        ' The end status lasts for nine more ticks and gives way to standby on the tenth.
        Tick(9)
        Assert.Equal("送信終了", Status)
        Tick()
        Assert.Equal("待機", Status)
    End Sub

    <Fact>
    Public Sub StopAndResume()
        Load("BreakMessage=ON")
        ' The 3000 G01 lines make the send long enough for DC3 to arrive while it is still
        ' running.
        Form.SetFile(NcFile("a.nc", "O1" + vbCrLf + String.Join(vbCrLf, Enumerable.Repeat("G01 X1.", 3000)) + vbCrLf + "O2" + vbCrLf + "M30"))
        ' The machine says stop as soon as the send begins.
        Dim Stopper As New Threading.Thread(Sub()
                                                ' The thread waits for the first byte the program
                                                ' sends and then answers with DC3.
                                                Line.ReadByte()
                                                Line.Write(DC3)
                                            End Sub)
        Stopper.Start()
        Answer("OK")
        Machine(DC1)
        Tick()
        Stopper.Join()
        Assert.Equal("送信停止", Status)
        ' With BreakMessage=ON, the stop raises exactly one dialog.
        Assert.Single(Seen)
        Dim Holding As String = Member([Call]("Files_"), "NakedStr")
        ' The held text still begins at O1 with its spaces, so the stopped program is queued again
        ' from its O line.
        Assert.StartsWith("O1" + vbCrLf + "G01 X1.", Holding)
        Assert.EndsWith("O2" + vbCrLf + "M30", Holding)
        Assert.Equal({"Holding"}, CType([Call]("ListBox1"), ListBox).Items.Cast(Of String))
        ' Heard drains what was sent before the stop, so the next Heard sees only the resumed
        ' send.
        Heard()
        Machine(DC1)
        Tick()
        Dim Resumed As String = Heard()
        Assert.StartsWith(DC2 + "%" + LF + "O1" + LF + "G01X1." + LF, Resumed)
        Assert.EndsWith("O2" + LF + "M30" + LF + "%" + DC4, Resumed)
        Assert.Equal("送信終了", Status)
    End Sub

    <Fact>
    Public Sub Receive()
        Load("FileOpen=ON")
        ' ReceiveData.txt is already taken, so the received text is expected under the numbered
        ' name ReceiveData0000.txt.
        NcFile("ReceiveData.txt", "taken")
        Machine(DC2 + "%" + LF + ":12(AB C)" + LF + "G01X1.Y-2." + LF + "%" + DC4)
        Tick()
        Assert.Equal("受信終了", Status)
        Dim Saved As String = Dir + "/ReceiveData0000.txt"
        ' Worked case: :12(AB C) is saved as O12 (ABC), G01X1.Y-2. is spaced as G01 X1. Y-2., and
        ' each % line becomes an empty line.
        Assert.Equal(vbCrLf + "O12 (ABC)" + vbCrLf + "G01 X1. Y-2." + vbCrLf + vbCrLf, IO.File.ReadAllText(Saved))
        ' With FileOpen=ON, the saved file is handed to the editor script, which records its path.
        Assert.Contains("ReceiveData0000.txt", Edited())
    End Sub

    <Fact>
    Public Sub StatusDisplay()
        Load()
        Dim Box As TextBox = [Call]("TextBox1")
        Machine(DC2)
        Tick()
        Assert.Equal(Color.Yellow, Box.BackColor)
        ' For ten ticks after a change, the box shows the old and the new status joined by -->,
        ' and on the eleventh it shows the new status alone.
        Assert.Equal("待機-->受信待機", Box.Text)
        Tick(10)
        Assert.Equal("待機-->受信待機", Box.Text)
        Tick()
        Assert.Equal("受信待機", Box.Text)
        Form.PortOpen = False
        ' With the port closed, each attempt to set standby asks first: No leaves the status
        ' offline, and Yes reopens the port and sets standby.
        Answer("No", "Yes")
        Status = "待機"
        Assert.Equal("オフライン", Status)
        Status = "待機"
        Assert.Equal("待機", Status)
        Assert.True(Form.PortOpen)
    End Sub

    <Fact>
    Public Sub Window()
        Load()
        [Call]("FormMain_Activated", Form, EventArgs.Empty)
        Assert.True([Call]("TipShown"))
        Dim Start As Point = Form.Location
        ' Pressing at 10,10 and moving to 40,30 must drag the window by 30,20.
        [Call]("FormMain_MouseDown", Form, New MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0))
        [Call]("FormMain_MouseMove", Form, New MouseEventArgs(MouseButtons.Left, 0, 40, 30, 0))
        Assert.Equal(Start + New Size(30, 20), Form.Location)
        ' Button1 closes the form, which must then save the new Left and Top to Config.ini and
        ' keep the Port line.
        CType([Call]("Button1"), Button).PerformClick()
        Assert.True(Form.IsDisposed)
        Dim Config() As String = IO.File.ReadAllLines(Files + "/Config.ini")
        Assert.Contains("Left=" & Start.X + 30, Config)
        Assert.Contains("Top=" & Start.Y + 20, Config)
        Assert.Contains("Port=/dev/ttyUSB0", Config)
        ' The log must end with the Application--Closed line followed by a stamped line of 19
        ' dashes.
        Assert.Matches("Application--Closed\r\n[^\r]* -{19}\r\n$", LogText())
    End Sub

    <Fact>
    Public Sub AutoClose()
        Load("AutoClose=ON")
        Form.SetFile(NcFile("a.nc", "O1"))
        Machine(DC1)
        ' Eleven ticks after the send, AutoClose=ON moves the status to the close wait. The form
        ' then survives 19 more ticks and closes on the 20th.
        Tick(11)
        Assert.Equal("終了待機", Status)
        Tick(19)
        Assert.False(Form.IsDisposed)
        Tick()
        Assert.True(Form.IsDisposed)
    End Sub

    <Fact>
    Public Sub Log()
        ' The path of the Trace day file from the given number of days ago.
        Dim Day = Function(days As Integer) Files + "/Trace" + Today.AddDays(-days).ToString("yyyyMMdd") + ".log"
        IO.Directory.CreateDirectory(Files)
        IO.File.WriteAllText(Day(3), "")
        IO.File.WriteAllText(Day(4), "")
        ' Old File=3 sets the limit to three days back. ClsLog.DeleteOldFile deletes only names
        ' whose date sorts below that limit, so the file from four days ago goes and the one from
        ' three days ago stays.
        Load("LogFile=Trace.log", "AdvancedLog=ON", "Old File=3")
        Assert.True(IO.File.Exists(Day(3)))
        Assert.False(IO.File.Exists(Day(4)))
        ' AdvancedLog=ON puts the calling method in brackets, and a property setter appears under
        ' its accessor name, set_Status.
        Assert.Contains("[Syokika] Log-Ready---OK", LogText())
        Assert.Contains("[set_Status] オフライン-->待機", LogText())
        CType([Call]("LogFileToolStripMenuItem1"), ToolStripMenuItem).PerformClick()
        ' The editor script writes its argument and a newline, so the text read back is today's
        ' path plus LF.
        Assert.Equal(Day(0) + vbLf, Edited())
        ' The test removes this file itself because Dispose deletes only the test folder, not
        ' Files.
        IO.File.Delete(Day(3))
    End Sub
End Class
