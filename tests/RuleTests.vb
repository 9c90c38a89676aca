''' <summary>The rules that the jobs rest on.</summary>
Public Class RuleTests
    Inherits Bench

    ''' <summary>
    ''' The form is built without Load, so no Config.ini is written and no port is opened. Tests
    ''' that need settings call Load, which builds a new form.
    ''' </summary>
    Public Sub New()
        Form = New FormMain
    End Sub

    <Fact>
    Public Sub ProgramNumbers()
        ' O_Spl: blocks at O or colon outside parentheses; GOTO, XOR and the like are no O.
        Assert.Equal({"O1(NO O)" + CRLF + "IF[#1XOR#2]GOTO5" + CRLF, "O2" + CRLF + "M30"},
                     [Call]("O_Spl", "%" + CRLF + "o1(no o)" + CRLF + "IF[#1XOR#2]GOTO5" + CRLF + ":2" + CRLF + "M30"))
        ' In the case above, the % line is dropped, o1 and its comment are upper-cased, and :2
        ' becomes O2. Text with no O line, as here, comes back as one block.
        Assert.Equal({"G01"}, [Call]("O_Spl", "G01"))
        ' O_Search: the lines that start with O, o or a colon; Nothing when there are none.
        Assert.Equal({"O1", "o2", ":3"}, [Call]("O_Search", "O1" + CRLF + "G0" + CRLF + "o2" + CRLF + ":3"))
        Assert.Null([Call]("O_Search", "G0" + CRLF))
        ' Get_O: the digits after the first character.
        Assert.Equal(12, [Call]("Get_O", "O0012"))
        ' With no digits after the first character, the result is -1.
        Assert.Equal(-1, [Call]("Get_O", "O"))
    End Sub

    <Fact>
    Public Sub CompressClm()
        ' Worked case: spaces and the tab are removed outside parentheses, % is dropped, the text
        ' from the apostrophe on is cut, and the space inside (A B) is kept.
        Assert.Equal("G01X1.0(A B)", [Call]("CompressClm", "G01 X1.0" + vbTab + "%(A B)'note"))
        ' A double quote also starts a comment that is cut.
        Assert.Equal("M30", [Call]("CompressClm", "M30 ""note"))
        ' An apostrophe inside parentheses does not cut the line.
        Assert.Equal("(A'B)X1", [Call]("CompressClm", "(A'B) X1"))
    End Sub

    <Fact>
    Public Sub SaveStyles()
        Load("Code=utf-8")
        Dim Config As FormConfig = [Call]("MyCnf")
        Dim Text As String = "O1" + CRLF + "  G01X1.Y2.(あ B)" + CRLF + "N10G0" + CRLF + "#1=SIN[#2]"
        Dim Save = Function(style As String) As String
                       ' Each call sets the style and the file name, saves the same text through
                       ' Hozon, and reads back the file named after the style.
                       Config.AddData("NCD_Style", style, "")
                       Config.AddData("ReceiveFileName", style + ".nc", "")
                       [Call]("Hozon", Text)
                       Return IO.File.ReadAllText(Dir + "/" + style + ".nc")
                   End Function
        ' Style 1 trims leading spaces, puts a space between words and before the comment, and
        ' removes the space inside it, so (あ B) becomes (あB).
        Assert.Equal("O1" + CRLF + "G01 X1. Y2. (あB)" + CRLF + "N10 G0" + CRLF + "#1=SIN[#2]", Save("1"))
        ' Style 2 matches style 1 except for a leading tab on the G01 and #1 lines; O1 and N10 get
        ' none.
        Assert.Equal("O1" + CRLF + vbTab + "G01 X1. Y2. (あB)" + CRLF + "N10 G0" + CRLF + vbTab + "#1=SIN[#2]", Save("2"))
        ' Style 0 keeps each line as given apart from the leading spaces.
        Assert.Equal("O1" + CRLF + "G01X1.Y2.(あ B)" + CRLF + "N10G0" + CRLF + "#1=SIN[#2]", Save("0"))
        ' A missing folder is asked for.
        Config.AddData("Directory", Dir + "/missing", "")
        Answer("=" + Dir)
        ' The Directory setting now names a missing folder, and the answer gives the test folder
        ' instead. 0.nc already exists from the style-0 save, so the new file is written as
        ' 00000.nc. Save reads back the older 0.nc, and the two must match.
        Assert.Equal(Save("0"), IO.File.ReadAllText(Dir + "/00000.nc"))
        Assert.Single(Seen)
    End Sub

    <Fact>
    Public Sub PortChoices()
        Load()
        Dim Config As FormConfig = [Call]("MyCnf")
        Config.AddData("Port", "/dev/ttyS99", "")
        ' A fixed port that does not exist gives an empty result.
        Assert.Equal("", [Call]("PortSearch"))
        Config.AddData("Port", "Auto", "")
        Config.AddData("DisablePorts", "/dev/ttyX /dev/ttyUSB0", "")
        ' With Auto, any port listed in DisablePorts is passed over, and the log says so.
        Assert.NotEqual("/dev/ttyUSB0", [Call]("PortSearch"))
        Assert.Contains("/dev/ttyUSB0 は使用禁止ポートに指定されています", LogText())
        ' The stand-in's port is no USB device.
        Config.AddData("DisablePorts", "", "")
        Config.AddData("Port", "/dev/ttyUSB0", "")
        Config.AddData("OnlyUSB", "ON", "")
        ' OnlyUSB=ON refuses the port because its device has no USB\ DeviceID.
        Assert.Equal("", [Call]("PortSearch"))
        ' The port that Load opened stays open after these searches.
        Assert.True(Form.PortOpen)
    End Sub

    <Fact>
    Public Sub Parity()
        ' The result is the Parity value: None 0, Odd 1, Even 2, Mark 3, Space 4. Names match
        ' without regard to case, 偶数 gives Even, "1" gives Mark, and an unknown name falls back to
        ' None.
        Assert.Equal({0L, 1L, 2L, 2L, 3L, 4L, 0L}, {"None", "odd", "偶数", "Even", "1", "space", "x"}.Select(Function(p) [Call]("GetVarParity", p)))
    End Sub

    <Fact>
    Public Sub TenKeyMove()
        Dim Area As Rectangle = Screen.PrimaryScreen.WorkingArea
        Form.TenKeyMove(5, Form)
        ' The keys follow the ten-key layout, so 5 centres the window in the working area.
        Assert.Equal(New Point(CLng((Area.Width - Form.Width) * 0.5), CLng((Area.Height - Form.Height) * 0.5)), Form.Location)
        Form.TenKeyMove(3, Form, 5, 7)
        ' Key 3 sets the window at the bottom right, with the x offset added and the y offset
        ' subtracted.
        Assert.Equal(New Point(Area.Width - Form.Width + 5, Area.Height - Form.Height - 7), Form.Location)
        Form.TenKeyMove(7, Form, 5, 7)
        ' Key 7 puts the window at the offsets from the top left.
        Assert.Equal(New Point(5, 7), Form.Location)
        Form.TenKeyMove(0, Form, 20, 20)
        ' Key 0 leaves the window where it is.
        Assert.Equal(New Point(5, 7), Form.Location)
    End Sub

    <Fact>
    Public Sub IsoCode()
        Dim Iso As New ClsISO
        ' Worked parity: % is 25h with three set bits and becomes A5h; DC3 13h becomes 93h; DC2
        ' 12h has two set bits and stays 12h; vbCr becomes LF 0Ah; O 4Fh becomes CFh; 0 30h stays
        ' 30h.
        Assert.Equal({&HA5, &H93, &H12, &HA, &HCF, &H30}, {"%", "[DC3]", "[DC2]", vbCr, "O", "0"}.Select(Function(c) Iso.AIC(c)))
        Assert.True(Iso.AIC("あ") > 255)
        Assert.True(Iso.AIC("é") > 255)
        ' IAC does not check parity: 8Ah gives CRLF, CR 8Dh and DEL FFh give "", and 4Fh without
        ' its parity bit still reads as O.
        Assert.Equal({"%", "[DC3]", "[DC1]", CRLF, "", "", "", "O"}, {&HA5, &H93, &H11, &H8A, &H0, &H8D, &HFF, &H4F}.Select(Function(b) Iso.IAC(b)))
    End Sub

    <Fact>
    Public Sub ConfigFile()
        Dim Path As String = NcFile("c.ini", "; note" + CRLF + CRLF + " % ｺﾝﾄﾛｰﾙ=OFF" + CRLF + "Old File=3" + CRLF + "A=b=c" + CRLF + ";Top=1")
        Dim Config As New FormConfig With {.FilePath_ = Path}
        ' The key is matched exactly, leading space included, so the same key without the space is
        ' absent.
        Assert.Equal("OFF", Config.CheckData(" % ｺﾝﾄﾛｰﾙ"))
        Assert.Equal("", Config.CheckData("% ｺﾝﾄﾛｰﾙ"))
        ' The value runs from the first =, so A=b=c gives b=c. ;Top=1 is a comment line, so Top
        ' falls back to the default.
        Assert.Equal("b=c", Config.SearchData("A", "d"))
        Assert.Equal("d", Config.SearchData("Top", "d"))
        Config.AddData("Old File", "5", "")
        Config.AddData("Top", "9", "window")
        Config.DataSaveing()
        ' The existing entry is changed in place, while the new Top goes at the end under its
        ' ;window note. The comments and the blank line are kept.
        Assert.Equal({"; note", "", " % ｺﾝﾄﾛｰﾙ=OFF", "Old File=5", "A=b=c", ";Top=1", ";window", "Top=9"}, IO.File.ReadAllLines(Path))
        Config.FilePath_ = Path + ".missing"
        ' Loading a missing path empties the store.
        Assert.Equal("", Config.CheckData("A"))
    End Sub

    <Fact>
    Public Sub QueueRules()
        Load()
        Answer("OK")
        ' a.nc declares O1 and O12; the A2 inside parentheses is no number.
        Form.SetFile(NcFile("a.nc", "O1(A2)" + CRLF + "O12"))
        Form.SetFile(NcFile("b.nc", "G0"))
        ' The same path again, a missing file, and b.nc, which has no O line, are all taken
        ' without a dialog. The path that is already queued and the missing file stay out of the
        ' list.
        Form.SetFile(Dir + "/b.nc")
        ' O0012 is 12, which clashes with a.nc's O12 and raises the one dialog.
        Form.SetFile(NcFile("c.nc", "O0012"))
        Form.SetFile(Dir + "/none.nc")
        Form.SetFile(NcFile("d.nc", "O3"))
        Assert.Single(Seen)
        Dim List As ListBox = [Call]("ListBox1")
        Assert.Equal({Dir + "/a.nc", Dir + "/b.nc", Dir + "/d.nc"}, List.Items.Cast(Of String))
        ' Removing the last file leaves nothing to send.
        For Each Item In {2, 0, 0}
            List.SelectedIndex = Item
            CType([Call]("リストから除去ToolStripMenuItem"), ToolStripMenuItem).PerformClick()
        Next
        Assert.Empty(List.Items)
        ' Once the last file is removed, SendReady must be false.
        Assert.False(Member([Call]("Files_"), "SendReady"))
    End Sub

    <Fact>
    Public Sub SendWaits()
        Load("ActiveSend=ON")
        Machine(DC1)
        Tick()
        ' With ActiveSend=ON, a DC1 with nothing queued leaves the program waiting to send, and a
        ' DC3 returns it to standby.
        Assert.Equal("送信待機", Status)
        Machine(DC3)
        Tick()
        Assert.Equal("待機", Status)
        Form.SetFile(NcFile("a.nc", "O1"))
        Tick(2)
        ' With a file queued and the status at standby, each of the two ticks sends a lone DC2.
        Assert.Equal(DC2 + DC2, Heard())
        Machine(DC1)
        Tick()
        ' The file itself goes out only after the machine answers with DC1.
        Assert.Equal(DC2 + "%" + LF + "O1" + LF + "%" + DC4, Heard())
    End Sub

    <Fact>
    Public Sub ReceiveTimeout()
        Load(" % ｺﾝﾄﾛｰﾙ=OFF", "NCD_Style=0")
        Machine(DC2 + "%" + LF + "O5" + LF)
        Tick(12)
        ' No DC4 arrives, so the status still shows reception after twelve ticks, and the
        ' thirteenth ends it and saves what came.
        Assert.Equal("受信中B", Status)
        Tick()
        Assert.Equal("受信終了", Status)
        ' With % control off and NCD_Style=0, the % line is kept and only LF becomes CRLF.
        Assert.Equal("%" + CRLF + "O5" + CRLF, IO.File.ReadAllText(Dir + "/ReceiveData.txt"))
    End Sub
End Class
