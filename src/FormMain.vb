' A Windows Forms window that exchanges NC program text with a device over one serial port, using
' DC1–DC4 and % markers for flow control. One status string, set through the Status property, both
' colors the message box and drives the transfer. Timer1 polls the port each tick, MojiReceive
' turns incoming bytes into markers or text, and the DC handlers move Status; entering "送信中" runs
' SendData synchronously from inside the setter. Outgoing programs come from the SousinnData
' structure in Files_, which holds pasted "Holding" text plus queued file paths and mirrors them
' into ListBox1. Received text collects in MyReceive and is written to disk by Hozon when Status
' becomes "受信終了". MyCnf must exist before Syokika runs, because every setting is read through it.
Imports System.IO
Imports System.Management
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Public Class FormMain

#Region "移動系"
    ''' <summary>
    ''' Offset of the cursor inside the form at the moment the left button went down. MouseEventArgs
    ''' coordinates are relative to the form, which moves with the drag, so this offset stays valid
    ''' for the whole drag.
    ''' </summary>
    Dim GripX, GripY As Integer
    Private Sub FormMain_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            GripX = e.X
            GripY = e.Y
        End If
    End Sub
    ''' <summary>
    ''' Shifts the window by how far the cursor has moved from the grip point, so the grabbed spot
    ''' stays under the cursor. Example: with the grip at (10,5) and the cursor now at (14,3) in
    ''' form coordinates, the form moves 4 right and 2 up.
    ''' </summary>
    Private Sub FormMain_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Dim x As Integer = e.X - GripX
            Dim y As Integer = e.Y - GripY
            Me.Left += x
            Me.Top += y
        End If
    End Sub
#End Region

#Region "各種定義"
    Dim MyCnfFile As String
    Dim MyCnf As FormConfig
    Dim MyLog As ClsLog
    Dim MyEnc As ClsISO
    ''' <summary>
    ''' Queue of outgoing data. SousinnData is a Structure, so it lives inside this field and every
    ''' call through Files_ changes the field itself. It is only usable after FormMain_Load assigns
    ''' it and gives it its ListBox.
    ''' </summary>
    Dim Files_ As SousinnData
    Dim MyRTS As Boolean
    ''' <summary>
    ''' Changes reach S_Port and the log only when the value differs from MyRTS. MyRTS starts False,
    ''' so a first assignment of False never touches RtsEnable.
    ''' </summary>
    Private Property FlgRTS As Boolean
        Get
            Return MyRTS
        End Get
        Set
            If MyRTS <> Value Then
                MyRTS = Value
                S_Port.RtsEnable = Value
                If MyRTS = True Then
                    LogWrite("RTS=>ON")
                Else
                    LogWrite("RTS=>OFF")
                End If
            End If
        End Set
    End Property
    Dim MyDTR As Boolean
    ''' <summary>
    ''' Same change-only behaviour as FlgRTS, for the DTR line; MyDTR also starts False.
    ''' </summary>
    Private Property FlgDTR As Boolean
        Get
            Return MyDTR
        End Get
        Set
            If MyDTR <> Value Then
                MyDTR = Value
                S_Port.DtrEnable = Value
                If MyDTR = True Then
                    LogWrite("DTR=>ON")
                Else
                    LogWrite("DTR=>OFF")
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Options read from the configuration in Syokika. pChk turns % framing on, TgrClose closes the
    ''' form after a transfer, FormActive brings the window forward on input, BreakMessage shows a
    ''' box when sending stops, and ActiveSend makes the idle timer send DC2 while data is queued.
    ''' </summary>
    Dim pChk, TgrClose, FormActive, BreakMessage, ActiveSend As Boolean
    ''' <summary>
    ''' Reads straight from S_Port. The setter compares as (Value &lt;&gt; IsOpen) = True, so it
    ''' acts only when the requested state differs. Opening first runs PortConfig; when no port
    ''' qualifies it shows a message and closes the form. Opening sets Status to "待機" and closing
    ''' sets "オフライン".
    ''' </summary>
    Public Property PortOpen As Boolean
        Get
            Return S_Port.IsOpen
        End Get
        Set
            If Value <> S_Port.IsOpen = True Then
                If Value = True Then
                    If PortConfig() = True Then
                        S_Port.Open()
                        LogWrite("----Port-Open----")
                        Status = "待機"
                    Else
                        MsgBox("使用可能なポートが見つかりません" + vbCrLf + "USBのシリアルインターフェイスを接続してください", , "通信が確立できません")
                        LogWrite("ポートが見つかりませんでした")
                        LogWrite("終了します")
                        Me.Close()
                    End If
                Else
                    S_Port.Close()
                    LogWrite("Port----Close")
                    Status = "オフライン"
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Backing store of Status. It starts as Nothing, which VB compares equal to an empty string,
    ''' so the first assignment in FormMain_Load always counts as a change.
    ''' </summary>
    Dim MyDoing As String
    ''' <summary>
    ''' Original TextBox1 colors, captured in FormMain_Load and restored whenever Status returns to
    ''' "待機".
    ''' </summary>
    Dim BB_Color, BF_Color As Color
    ''' <summary>
    ''' The single state machine of the form; assigning the current value does nothing. Each new
    ''' value recolors TextBox1, and some values trigger work: "受信終了" saves the received text and
    ''' "送信中" sends the whole queue before the setter returns. Values outside the listed cases show
    ''' a message box but are still stored.
    ''' </summary>
    Private Property Status As String
        Get
            Return MyDoing
        End Get
        Set
            If Value <> MyDoing Then
                ' Leaving "オフライン" while the port is closed asks the user to go online. A refusal,
                ' or a port that still will not open, leaves the status unchanged. A successful
                ' PortOpen = True re-enters this setter with "待機", so MyDoing already holds "待機"
                ' when the transition below is logged.
                Select Case MyDoing
                    Case "オフライン"
                        If S_Port.IsOpen = False Then
                            If MsgBox("現在オフラインです" + vbCrLf + "オンラインにしますか？", vbYesNo, "現在オフライン中です") = MsgBoxResult.Yes Then
                                PortOpen = True
                                If S_Port.IsOpen = False Then
                                    Exit Property
                                End If
                            Else
                                Exit Property
                            End If
                        End If
                End Select
                LogWrite(MyDoing + "-->" + Value)
                Select Case Value
                    Case "受信", "受信待機"
                        TextBox1.BackColor = Color.Yellow
                        TextBox1.ForeColor = Color.Black
                    Case "受信中"
                        TextBox1.BackColor = Color.Orange
                        TextBox1.ForeColor = Color.Black
                    ' MojiReceive sets "受信中B" when plain text arrives outside % framing; the
                    ' buffer length and content are logged at that moment.
                    Case "受信中B"
                        TextBox1.BackColor = Color.Magenta
                        TextBox1.ForeColor = Color.Black
                        LogWrite("受信文字数 " & Len(MyReceive))
                        LogWrite(" 受信内容  " + MyReceive)
                    ' SaveReceived runs before MyDoing changes, so Status still reads the previous
                    ' state while the file is written and opened.
                    Case "受信終了"
                        SaveReceived()
                    Case "待機"
                        Me.Text = Application.ProductName + "-待機中"
                        TextBox1.BackColor = BB_Color
                        TextBox1.ForeColor = BF_Color
                    Case "送信待機"
                        TextBox1.BackColor = Color.SkyBlue
                        TextBox1.ForeColor = Color.Black
                        Me.Text = "データをマウントしてください m(__)m"
                    Case "送信中"
                        ' MyDoing is set before SendData because SendNCD rereads Status before
                        ' every line and stops unless it is "送信中". Exit Property skips the final
                        ' assignment, so the state that sending left behind, such as "送信終了" from
                        ' SendFinish or "送信停止" from DC3, is not overwritten when SendData returns.
                        MyDoing = Value
                        TextBox1.BackColor = Color.DeepSkyBlue
                        TextBox1.ForeColor = Color.Black
                        SendData("All")
                        Exit Property
                    Case "送信停止"
                        TextBox1.BackColor = Color.Red
                        TextBox1.ForeColor = Color.Black
                    Case "送信終了"
                        TextBox1.BackColor = Color.GreenYellow
                        TextBox1.ForeColor = Color.Black
                    Case "オフライン"
                        TextBox1.BackColor = Color.Gray
                        TextBox1.ForeColor = Color.Black
                    Case "終了待機"
                        TextBox1.Text = "終了待機中"
                    Case Else
                        MsgBox("Status " + Value + "は未知のStatusです")
                End Select
                MyDoing = Value

            End If
        End Set
    End Property
    ''' <summary>
    ''' MyReceive starts as Nothing; VB string concatenation treats that as an empty string, so the
    ''' first append works.
    ''' </summary>
    Private Sub AddReceive(varAdd As String)
        MyReceive += varAdd
    End Sub

    ''' <summary>
    ''' Len returns 0 for Nothing as well as for an empty string.
    ''' </summary>
    Private Function LenReceive() As Integer
        Return Len(MyReceive)
    End Function

    Dim MyReceive As String
    Dim DropTip As ToolTip
    Dim TipShown As Boolean
#End Region

#Region "ポート関連"
    ''' <summary>
    ''' Writes out and clears the receive buffer; an empty buffer is left alone and no file is
    ''' created. With the " : → O" setting on, which is the default, every colon becomes O first, so
    ''' ":0010" is saved as "O0010".
    ''' </summary>
    Private Sub SaveReceived()
        If LenReceive() = 0 Then
            Exit Sub
        End If
        If GetCnf(" : → O", "ON") = "ON" Then
            Hozon(Replace(MyReceive, ":", "O"))
        Else
            Hozon(MyReceive)
        End If
        MyReceive = ""
    End Sub
    ''' <summary>
    ''' Builds the list of usable ports and picks one. A port qualifies when PortOpenTest can open
    ''' it, GetPortType reports it as USB unless OnlyUSB is OFF, and it is not in the
    ''' space-separated DisablePorts list. An empty, "auto" or "-" Port setting takes the first
    ''' qualifying port; any other value must equal a qualifying name exactly. Example: qualifying
    ''' {COM3, COM5} with Port=COM5 gives COM5, while Port=com5 gives an empty string because the
    ''' list lookup is case-sensitive.
    ''' </summary>
    Private Function PortSearch() As String
        'ポートを探す
        LogWrite("**** ポートのサーチを開始 ****")
        Dim SerialPortNames() As String = My.Computer.Ports.SerialPortNames.ToArray
        If SerialPortNames Is Nothing Then
            LogWrite("ポートが検出できませんでした")
        End If
        Dim DisabledPorts() As String = Split(ChkCnf("DisablePorts"), " ")
        ' Splitting an empty setting yields one empty element; that case becomes Nothing so the
        ' check below treats it as no disabled ports.
        If UBound(DisabledPorts) = 0 Then
            If DisabledPorts(0) = "" Then
                DisabledPorts = Nothing
            End If
        End If
        Dim ValidPort As New List(Of String) 'バッファを初期化
        For Each Port In SerialPortNames
            If PortOpenTest(Port) = True Then 'ポートが開けたら
                ' OrElse evaluates GetPortType first, so the WMI query runs for every openable
                ' port even when OnlyUSB is OFF.
                If GetPortType(Port) = "USB接続" OrElse GetCnf("OnlyUSB", "ON") = "OFF" Then 'USBが接続されているか調べる
                    If DisabledPorts Is Nothing = False Then '使用禁止ポートの指定がある場合
                        If Array.IndexOf(DisabledPorts, Port) <> -1 Then
                            LogWrite(Port + " は使用禁止ポートに指定されています")
                            Continue For
                        End If
                    End If
                    LogWrite(Port + " USB接続検出")
                    ValidPort.Add(Port) 'バッファに追加
                End If
            End If
        Next
        If ValidPort.Count = 0 Then
            LogWrite("使用可能なポートが検出できませんでした")
            PortSearch = ""
            LogWrite("ポートは選択されていません")
            LogWrite("**** ポートサーチ終了 ****")
            Exit Function
        End If
        LogWrite("有効なポートの数 => " & ValidPort.Count)
        For Each MyPort In ValidPort
            LogWrite("PortName => " + MyPort)
        Next
        Dim PortSetting As String = ChkCnf("Port")
        Select Case PortSetting
            Case ""
                PortSetting = "Auto"
        End Select
        Dim SelectedPort As String = ""
        Select Case LCase(PortSetting)
            Case "auto", "", "-"
                LogWrite("PortSelectMode => 自動")
                SelectedPort = ValidPort(0)
            Case Else
                LogWrite("PortSelectMode => 指定")
                If ValidPort.IndexOf(PortSetting) = -1 Then
                    LogWrite("指定したポートが有効ではありません")
                    PortSearch = ""
                    LogWrite("ポートは選択されていません")
                    LogWrite("**** ポートサーチ終了 ****")
                    Exit Function
                Else
                    SelectedPort = PortSetting
                End If
        End Select
        LogWrite("ポート " + SelectedPort + " を選択")
        LogWrite("**** ポートサーチを終了 ****")
        PortSearch = SelectedPort
    End Function

    ''' <summary>
    ''' Classifies a COM port by asking WMI for Plug and Play devices whose Caption contains
    ''' "(COMn)". The first match with a non-empty DeviceID decides: a USB\ or FTDIBUS\ prefix
    ''' counts as USB, ACPI\ or *PNP as a built-in port, anything else as an expansion card or
    ''' other. PortSearch accepts only the exact string "USB接続". Example: a DeviceID beginning
    ''' FTDIBUS\ gives "USB接続".
    ''' </summary>
    Public Function GetPortType(portName As String) As String
        Dim query As String =
            $"SELECT * FROM Win32_PnPEntity WHERE Caption LIKE '%({portName})%'"
        Using mos As ManagementObjectSearcher = New ManagementObjectSearcher(query)
            Using mtor As ManagementObjectCollection.ManagementObjectEnumerator =
                mos.Get().GetEnumerator()
                While mtor.MoveNext()
                    Dim obj As ManagementObject = CType(mtor.Current, ManagementObject)
                    Dim deviceId As String = obj("DeviceID")?.ToString()
                    If Not String.IsNullOrEmpty(deviceId) Then
                        If deviceId.StartsWith("USB\", StringComparison.OrdinalIgnoreCase) OrElse
                            deviceId.StartsWith("FTDIBUS\", StringComparison.OrdinalIgnoreCase) Then
                            Return "USB接続"
                        ElseIf deviceId.StartsWith("ACPI\", StringComparison.OrdinalIgnoreCase) OrElse
                                deviceId.StartsWith("*PNP", StringComparison.OrdinalIgnoreCase) Then
                            Return "内蔵ポート"
                        Else
                            Return "拡張カード / その他"
                        End If
                    End If
                End While
            End Using
        End Using
        ' デバイス情報取得できず
        Return "不明 (デバイス情報なし)"
    End Function

    ''' <summary>
    ''' Checks that a port can be opened by opening and closing it on S_Port itself. If S_Port was
    ''' open it is closed first and reopened on its original name afterwards, on both the success
    ''' and the failure path. If it was closed, PortName is left set to the tested port; PortConfig
    ''' sets the name again before use.
    ''' </summary>
    Private Function PortOpenTest(varPortName As String) As Boolean
        Dim OriginalName As String = S_Port.PortName
        Dim WasOpen As Boolean = S_Port.IsOpen
        If WasOpen = True Then
            S_Port.Close()
        End If
        S_Port.PortName = varPortName
        ' Any exception from Open, for example when another program holds the port, jumps to Free
        ' and yields False.
        On Error GoTo Free
        S_Port.Open()
        S_Port.Close()
        If WasOpen Then
            S_Port.PortName = OriginalName
            S_Port.Open()
        End If
        Return True
        Exit Function
Free:
        Err.Clear()
        If WasOpen Then
            S_Port.PortName = OriginalName
            S_Port.Open()
        End If
        Return False
    End Function
    ''' <summary>
    ''' Maps a parity name from the configuration, in English of any case or in Japanese, to the
    ''' Parity enum value; "1" means Mark and "0" means Space.
    ''' </summary>
    Private Function GetVarParity(varKey As String) As Long
        Dim retparity As Long
        Select Case LCase(varKey)
            Case "none", "無し"
                retparity = IO.Ports.Parity.None
            Case "odd", "奇数"
                retparity = IO.Ports.Parity.Odd
            Case "even", "偶数"
                retparity = IO.Ports.Parity.Even
            Case "mark", "1"
                retparity = IO.Ports.Parity.Mark
            Case "space", "0"
                retparity = IO.Ports.Parity.Space
            ' Unknown text gives Parity.None.
            Case Else
                retparity = IO.Ports.Parity.None
        End Select
        Return retparity
    End Function
#End Region

#Region "Cnf関連"
    ''' <summary>
    ''' Public wrapper around MyCnf.SearchData, passing an optional default.
    ''' </summary>
    Public Function CallCnf(VarKey As String, Optional varDef As String = "") As String
        Return MyCnf.SearchData(VarKey, varDef)
    End Function
    ''' <summary>
    ''' Raw lookup through MyCnf.CheckData, with no default.
    ''' </summary>
    Private Function ChkCnf(VarKey As String) As String
        Return MyCnf.CheckData(VarKey)
    End Function
    ''' <summary>
    ''' Substitutes varDef whenever CheckData returns an empty string, so a setting cannot be
    ''' configured as blank. The result is typed Object; callers use CStr, Val or a late-bound
    ''' comparison such as = "ON".
    ''' </summary>
    Private Function GetCnf(varKey As String, Optional varDef As String = "") As Object
        Dim MyResult As String
        MyResult = MyCnf.CheckData(varKey)
        If MyResult = "" Then
            Return varDef
        Else
            Return MyResult
        End If
    End Function
#End Region

#Region "文字列関連"
    ''' <summary>
    ''' Collects header lines: every non-empty line, after splitting on CRLF only, whose first
    ''' character is O, o or a colon. Returns Nothing, not an empty array, when there are none, and
    ''' callers test for that. Example: "%" CRLF "O0001" CRLF "G0" CRLF ":0002" gives {"O0001",
    ''' ":0002"}.
    ''' </summary>
    Private Function O_Search(varNCD As String) As String()
        Dim NCD() As String = Nothing
        Dim buf As String = ""
        Dim lines() As String
        lines = Split(varNCD, vbCrLf)
        For i = 0 To UBound(lines)
            If lines(i) <> "" Then
                buf = lines(i).Substring(0, 1)
                Select Case buf
                    Case "O", "o", ":"
                        If NCD Is Nothing = True Then
                            ReDim NCD(0)
                        Else
                            ReDim Preserve NCD(UBound(NCD) + 1)
                        End If
                        NCD(UBound(NCD)) = lines(i)
                End Select
            End If
        Next
        Return NCD
    End Function

    ''' <summary>
    ''' Returns -1 for strings of one character or less. Otherwise it returns Val of the digits
    ''' after the first character, up to the first non-digit, e.g. "O0012(T5)" gives 12. No digits
    ''' gives 0.
    ''' </summary>
    Private Function Get_O(varO As String) As Integer
        Dim LenOdata As Integer = Len(varO)
        If LenOdata <= 1 Then
            Return -1
        End If
        Dim CutOdata As String = ""
        For i = 1 To LenOdata - 1
            Dim buf2 As String = varO.Substring(i, 1)
            Select Case buf2
                Case "0" To "9"
                    CutOdata += buf2
                Case Else
                    Exit For
            End Select
        Next
        Return Val(CutOdata)
    End Function
#Region "NCD文字列記号取得"
    ''' <summary>
    ''' Cuts NC text into program blocks, each beginning at an O or colon outside parentheses, with
    ''' a colon rewritten as O. Text before the first block is dropped once any block exists; with
    ''' no block at all, the whole text comes back as one element. SendData sends each element as
    ''' one unit.
    ''' </summary>
    Private Function O_Spl(varNCD As String) As String()
        'NCDをOごとに分割した配列を返す
        Dim Upper As String, buf As String
        Upper = UCase(varNCD)
        'UpperをLowerに
        Dim Cmds() As String = Split("GOTO\GO\ROUND\RO\COS\CO\XOR\OR\DO", "\")
        For ie = 0 To UBound(Cmds)
            Upper = Replace(Upper, Cmds(ie), LCase(Cmds(ie)))
        Next


        ' KakkoFlg turns on at the first block start, and parentheses are counted only from then
        ' on, so an O inside a comment stays in the current block. Characters before that point go
        ' to whrData. Example: "%" CRLF "O1(OK)" CRLF "G0" CRLF "O2" gives "O1(OK)" CRLF "G0" CRLF
        ' and "O2".
        Dim KakkoCount As Integer = 0
        Dim KakkoFlg As Boolean = False
        Dim Blocks() As String = Nothing
        Dim whrData As String = ""
        For i = 0 To Len(Upper) - 1
            buf = Upper.Substring(i, 1)
            Select Case buf
                Case "("
                    If KakkoFlg = True Then
                        KakkoCount += 1
                    End If
                Case ")"
                    If KakkoFlg = True Then
                        KakkoCount -= 1
                    End If
                Case "O", ":"
                    If KakkoCount = 0 Then
                        If Blocks Is Nothing = True Then
                            ReDim Blocks(0)
                        Else
                            ReDim Preserve Blocks(UBound(Blocks) + 1)
                        End If
                        buf = "O"
                    End If
                    KakkoFlg = True
            End Select

            If KakkoFlg = True Then
                Blocks(UBound(Blocks)) += buf
            Else
                If whrData = "" Then
                    whrData = buf
                Else
                    whrData += buf
                End If
            End If
        Next
        ' With no block start found, the collected text is returned as a single block; otherwise
        ' every block is uppercased again to undo the keyword lowering.
        If Blocks Is Nothing = True Then
            ReDim Blocks(0)
            Blocks(0) = UCase(whrData)
        Else
            For i = 0 To UBound(Blocks)
                Blocks(i) = UCase(Blocks(i))
            Next
        End If

        Return Blocks
    End Function
#End Region
#Region "外部テキストエディタを開く関係"
    ''' <summary>
    ''' Opens a file in the editor named by EditorPath, or starts the file itself as the process
    ''' when that setting is not an existing file. The name is wrapped in double quotes unless it
    ''' already starts or ends with one, so a path with spaces stays one argument. With varModal the
    ''' call blocks until the started process exits.
    ''' </summary>
    Private Sub OpenInTheEditor(varFileName As String, Optional varModal As Boolean = False)
        Dim varStd As String = GetCnf("EditorPath", "None")
        If System.IO.File.Exists(varStd) = False Then
            varStd = ""
        End If
        Dim TF1 As Boolean = (Strings.Left(varFileName, 1) = """")
        Dim TF2 As Boolean = (Strings.Right(varFileName, 1) = """")
        If TF1 = False And TF2 = False Then
            varFileName = """" + varFileName + """"
        End If
        If varStd = "" OrElse varStd = "None" OrElse varStd = "-" OrElse varStd = "none" Then
            Dim NcEd As New Process
            NcEd.StartInfo.FileName = varFileName
            If varModal = True Then
                NcEd.Start()
                NcEd.WaitForExit()
            Else
                NcEd.Start()
            End If
        Else
            Dim NcEd As New Process
            NcEd.StartInfo.FileName = varStd
            NcEd.StartInfo.Arguments = varFileName
            NcEd.Start()
            If varModal = True Then
                NcEd.WaitForExit()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Round-trips text through the temporary file: writes it, waits for the editor process to
    ''' exit, then reads the file back and deletes it. The result is whatever the file holds at that
    ''' moment, or an empty string if it is gone.
    ''' </summary>
    Private Function EditInTheEditor(varStr As String) As String
        Dim varFileName As String
        varFileName = CreateTemp(varStr)
        OpenInTheEditor(varFileName, True)
        Return DeleteTemp()
    End Function
#End Region
#End Region

#Region "NCD関連"
    ''' <summary>
    ''' Compresses one line for transmission: outside parentheses it drops spaces, % and tabs, and
    ''' ends the line at the first apostrophe or double quote. Inside parentheses everything is
    ''' kept. Example: "G01 X1.0 (A B)'note" becomes "G01X1.0(A B)".
    ''' </summary>
    Private Function CompressClm(varMotoStr As String) As String
        Dim CL_Lv As Integer = 0
        Dim buf As String = ""
        For i = 0 To Len(varMotoStr) - 1
            Dim EasO As String = varMotoStr.Substring(i, 1)
            Select Case EasO
                Case "(" : CL_Lv += 1
                Case ")" : CL_Lv -= 1
                Case "'", """" : If CL_Lv = 0 Then : Return buf : End If
                Case " ", "%", vbTab
                    If CL_Lv = 0 Then
                        EasO = ""
                    End If
            End Select
            buf += EasO
        Next
        Return buf

    End Function
    ''' <summary>
    ''' Validates text dropped onto the list before it joins the Holding data. It returns the text
    ''' to use, possibly edited in the external editor, or an empty string when the user cancels.
    ''' Program numbers are compared with Get_O, so O0010 and O10 count as the same program.
    ''' </summary>
    Private Function NCD_CHeck(varNCD As String) As String
        '重複があればエラーを
        Dim EasO() As String = O_Search(varNCD)
        ' With no header line the user must type a program number; an empty answer asks whether to
        ' cancel and otherwise asks again. The answer becomes a new first line, with O prefixed
        ' when it starts with a digit, so "1234" makes the text start "O1234". This branch returns
        ' without the duplicate checks.
        If EasO Is Nothing Then
            Dim EasPgN As String
            Do
                EasPgN = InputBox("プログラムナンバーが定義されていません" + vbCrLf + "入力してください", "ProgramNumber")
                If EasPgN = "" Then
                    If MsgBox("中止しますか?", vbYesNo, "確認") = MsgBoxResult.Yes Then
                        Return ""
                    Else
                        Continue Do
                    End If
                Else
                    varNCD = EasPgN + vbCrLf + varNCD
                    If IsNumeric(Strings.Left(EasPgN, 1)) = True Then
                        varNCD = "O" + varNCD
                    End If
                End If
            Loop While EasPgN = ""

        Else
            ' InStr here is case-sensitive and 1-based, so this fires when the first capital O
            ' sits after the tenth character; O_Spl drops text before the first block when
            ' sending.
            If InStr(varNCD, "O") > 10 Then
                If MsgBox(" O 以前のデータは送信されません" + vbCrLf + "編集しますか？", vbYesNo, "確認") = MsgBoxResult.Yes Then
                    Dim htmp As String = CreateTemp(varNCD)
                    OpenInTheEditor(htmp, True)
                    varNCD = DeleteTemp()
                End If
            End If
            ' Pairwise check for repeated program numbers in the text itself. The outer index
            ' starts at 1 but the inner one covers every index, so each pair is compared at least
            ' once. Declining to edit cancels the drop with an empty string.
            Dim UB1 As Integer = UBound(EasO)
            If UB1 > 0 Then
                For i = 1 To UB1
                    For ii = 0 To UB1
                        If i <> ii Then
                            If Get_O(EasO(i)) = Get_O(EasO(ii)) Then
                                If MsgBox(EasO(i) + " は重複定義されています (T_T)" + vbCrLf + "修正しますか？", vbYesNo, "確認") = MsgBoxResult.Yes Then
                                    Dim hTmp As String = CreateTemp(varNCD)
                                    OpenInTheEditor(hTmp, True)
                                    Dim ret As String = DeleteTemp()
                                    ' The edited text is checked again from the start,
                                    ' recursively, and that check's result stands.
                                    Return NCD_CHeck(ret)
                                Else
                                    MsgBox("中止しました")
                                    Return ""
                                End If
                            End If
                        End If
                    Next
                Next
            End If

            ' Second check: no header may reuse a number already present in Files_.AllStr, which
            ' is the Holding text plus every queued file read from disk.
            Dim As1 As String = Files_.AllStr
            If Len(As1) = 0 Then
            Else
                Dim OBf() As String = O_Search(As1)
                If OBf IsNot Nothing Then
                    For i = 0 To UBound(EasO)
                        For ii = 0 To UBound(OBf)
                            If Get_O(EasO(i)) = Get_O(OBf(ii)) Then
                                If MsgBox(EasO(i) + "は既に定義されています (T_T)" + vbCrLf + "修正しますか？", vbYesNo, "確認") = MsgBoxResult.Yes Then
                                    Dim hTmp As String = CreateTemp(varNCD)
                                    OpenInTheEditor(hTmp, True)
                                    Dim ret As String = DeleteTemp()
                                    Return NCD_CHeck(ret)
                                Else
                                    MsgBox("中止しました")
                                    Return ""
                                End If
                            End If
                        Next
                    Next
                End If
            End If

        End If
        Return varNCD
    End Function
    ''' <summary>
    ''' Writes text to the file named by TempFile (default Tmp.txt) in the Files folder beside the
    ''' program, replacing any earlier content, and returns its full path. DeleteTemp rebuilds the
    ''' path from the same setting, so the two must run with that setting unchanged.
    ''' </summary>
    Private Function CreateTemp(varTmpStr As String) As String
        'テンポラリファイルのパスを作って
        Dim TmpPath As String = CStr(GetCnf("TempFile", "Tmp.txt"))
        Dim ReStr As String
        ReStr = GetFullPath(TmpPath)
        'StrをTmpPathに書き込む
        System.IO.File.WriteAllText(ReStr, varTmpStr)
        Return ReStr
    End Function
    ''' <summary>
    ''' Reads back and deletes the temporary file written by CreateTemp; returns an empty string if
    ''' the file does not exist.
    ''' </summary>
    Private Function DeleteTemp() As String
        'テンポラリファイルのパスを作って
        Dim TmpPath As String = CStr(GetCnf("TempFile", "Tmp.txt"))
        Dim ReStr As String
        ReStr = GetFullPath(TmpPath)
        Dim ReStr2 As String = ""
        If System.IO.File.Exists(ReStr) Then
            ReStr2 = System.IO.File.ReadAllText(ReStr)
            System.IO.File.Delete(ReStr)
        End If
        Return ReStr2
    End Function
    ''' <summary>
    ''' Builds a path inside the Files folder beside the running assembly by dropping the last
    ''' element of the assembly location. Example: C:\App\Tool.exe with "Config.ini" gives
    ''' C:\App\Files\Config.ini. The folder is not created here.
    ''' </summary>
    Public Function GetFullPath(varFileName As String) As String
        Dim AsmFullPath As String
        AsmFullPath = System.Reflection.Assembly.GetExecutingAssembly.Location
        Dim i As Long
        Dim Eas() As String = Split(AsmFullPath, IO.Path.DirectorySeparatorChar)
        Dim CF As Long = UBound(Eas)
        AsmFullPath = Eas(0)

        For i = 1 To CF - 1
            AsmFullPath = AsmFullPath + "\" + Eas(i)
        Next
        AsmFullPath = AsmFullPath + "\Files\" + varFileName
        Return AsmFullPath
    End Function
#Region "CNC構文"
    ''' <summary>
    ''' Runs SpInsClm on each line. A first line that is exactly one space, and an empty last line
    ''' such as a trailing CRLF leaves, are skipped rather than kept.
    ''' </summary>
    Private Function SpInsAll(varClms As String) As String
        Dim lines() As String = Split(varClms, vbCrLf)
        Dim Spaced() As String = Nothing
        For i = 0 To UBound(lines)
            If i = 0 And lines(i) = " " Then
            ElseIf i = UBound(lines) And lines(i) = "" Then
            Else
                If Spaced Is Nothing = True Then
                    ReDim Spaced(0)
                Else
                    ReDim Preserve Spaced(UBound(Spaced) + 1)
                End If
                Spaced(UBound(Spaced)) = SpInsClm(lines(i))
            End If
        Next

        Return Join(Spaced, vbCrLf)
    End Function
    ''' <summary>
    ''' Normalizes one line: uppercase, trailing blanks removed, and a space put before every letter
    ''' that follows a character other than a letter, space or tab. A blank line gives an empty
    ''' string. Example: "g1x10y5" becomes "G1 X10 Y5".
    ''' </summary>
    Private Function SpInsClm(varClm As String) As String
        'コロンの後にスペースを挿入し、すべて大文字として返す
        Dim EasData As String = UCase(varClm)
        EasData = RTrim(EasData)
        If Replace(EasData, " ", "") = "" Then
            Return ""
        End If
        Dim LenEasData As Integer = Len(EasData)
        If LenEasData = 0 Then
            Return ""
        End If
        ' Function and comparison names are lowered first so the letter test, which only matches A
        ' to Z, puts no spaces inside them; the final UCase restores them. INT comes before IN
        ' because lowering IN first would leave "inT", and the T would then get a space.
        Dim Keywords() As String = Split("INT,FIX,ROUND,ABS,SIN,COS,SQRT,ATAN,TAN,IN,FI,RO,AB,SI,CO,SQ,AT,TA,EQ,NE,LT,LE,GT,GE,OR,XOR", ",")
        For i = 0 To UBound(Keywords)
            EasData = Replace(EasData, Keywords(i), LCase(Keywords(i)))
        Next

        Dim SL_Data As String = ""
        Dim I_Sc As Integer = 0
        For i = 0 To LenEasData - 1
            Dim AS1 As String = EasData.Substring(i, 1)
            ' A leading parenthesized comment is copied whole: I_Sc is the 1-based position of
            ' ")", so Substring takes the comment including ")", and moving i by I_Sc - 1 lets the
            ' loop's Next land after it. Example: "(AB)X1" copies "(AB)" and resumes at X. A
            ' comment without ")" ends the line with ")" appended.
            If i = 0 Then
                If AS1 = "(" Then
                    I_Sc = InStr(EasData, ")")
                    If I_Sc = 0 Then
                        Return EasData + ")"
                    End If
                    SL_Data = EasData.Substring(i, I_Sc)
                    i += I_Sc - 1
                Else
                    SL_Data = AS1
                End If
            Else
                Select Case AS1
                    Case "A" To "Z"
                        Dim EasBa As String = SL_Data.Substring(Len(SL_Data) - 1)
                        Select Case EasBa
                            Case "A" To "Z", " ", vbTab
                                SL_Data += AS1
                            Case Else
                                SL_Data += " " + AS1
                        End Select
                    ' The same comment copy in mid-line, measured from the current position.
                    Case "("
                        Dim ULF As String = EasData.Substring(i)
                        I_Sc = InStr(ULF, ")")
                        If I_Sc = 0 Then
                            Return SL_Data + ULF + ")"
                        End If
                        SL_Data += ULF.Substring(0, I_Sc)
                        i += I_Sc - 1
                    Case Else
                        SL_Data += AS1
                End Select
            End If
        Next
        Return RTrim(UCase(SL_Data))
    End Function
    ''' <summary>
    ''' Applies TabInsClm to every line and removes trailing blank lines through NcdrTrim. A blank
    ''' input returns the Integer 1, which VB converts to the string "1".
    ''' </summary>
    Private Function TabInsAll(varNCD As String) As String
        If RTrim(varNCD) = "" Then : Return 1 : End If
        Dim Eas() As String = Split(varNCD, vbCrLf)
        Dim DayonData As String = ""
        For i = 0 To UBound(Eas)
            Dim EasO As String = TabInsClm(Eas(i))
            If DayonData = "" Then
                DayonData = EasO
            Else
                DayonData += vbCrLf + EasO
            End If
        Next
        Return NcdrTrim(DayonData)
    End Function
    ''' <summary>
    ''' Lays out one line. "[***]" is removed, and FlgInd leading tabs are added, plus one more
    ''' unless the line starts with O or N. Outside parentheses, @, &amp; and spaces are dropped. A
    ''' space goes before a letter that follows anything but a letter or = + - * /, and before a #
    ''' that follows a digit, point or ]. Brackets and parentheses suppress the spacing. Example:
    ''' "G1X10" with FlgInd 0 becomes a tab followed by "G1 X10".
    ''' </summary>
    Private Function TabInsClm(varNCD As String, Optional FlgInd As Integer = 0) As String
        '\t挿入後大文字で返す
        Dim Data As String = UCase(varNCD)
        Data = RTrim(Data)
        Data = Replace(Data, "[***]", "")
        Dim AddInd As String = New String("*", FlgInd)
        AddInd = Replace(AddInd, "*", vbTab)
        ' A blank line keeps only the FlgInd tabs.
        If Replace(Data, " ", "") = "" Then
            Return AddInd
        End If
        Select Case Strings.Left(Data, 1)
            Case "O", "N"
            Case Else
                AddInd += vbTab
        End Select


        Dim LenData As Integer = Len(Data)
        If LenData = 0 Then : Return "" : End If
        Dim buf As String = AddInd
        Dim KakkoScobe As Integer = 0
        Dim KakuenCount As Integer = 0
        For i = 0 To LenData - 1
            Dim EasS As String = Data.Substring(i, 1)
            Select Case EasS
                Case "("
                    KakkoScobe += 1
                Case ")"
                    KakkoScobe -= 1
                Case "["
                    KakuenCount += 1
                Case "]"
                    KakuenCount -= 1
                Case "@", "&", " "
                    If KakkoScobe = 0 Then
                        EasS = ""
                    End If
                Case "#"
                    If i <> 0 Then
                        Dim CutStr2 As String = Data.Substring(i - 1, 1)
                        Select Case CutStr2
                            Case "0" To "9", ".", "]"
                                If KakkoScobe = 0 And KakuenCount = 0 Then
                                    EasS = " " + EasS
                                End If
                        End Select
                    End If
                Case "A" To "Z"
                    If i <> 0 Then
                        Dim CutStr = Data.Substring(i - 1, 1)
                        Select Case CutStr
                            Case "A" To "Z"
                            Case Else
                                Select Case CutStr
                                    Case "=", "+", "-", "*", "/"
                                    Case Else
                                        If KakkoScobe = 0 And KakuenCount = 0 Then
                                            EasS = " " + EasS
                                        End If
                                End Select
                        End Select
                    End If


            End Select
            buf += EasS
        Next
        ' A space is added after THEN and GOTO so what follows does not run into the keyword.
        buf = Replace(buf, "THEN", "THEN ")
        buf = Replace(buf, "GOTO", "GOTO ")
        Return RTrim(UCase(buf))
    End Function
    ''' <summary>
    ''' Trims every line and drops blank lines at the end, walking back from the last line until the
    ''' first non-blank one; blank lines inside the text are kept. Exactly one CRLF is appended.
    ''' Example: "A", "", "B", "", "" gives "A" CRLF CRLF "B" CRLF.
    ''' </summary>
    Private Function NcdrTrim(varNcd As String) As String
        Dim lines() As String = Split(varNcd, vbCrLf)
        If lines Is Nothing Then
            Return ""
        End If
        Dim Max_L As Integer = UBound(lines)
        Dim TrimYume As Boolean = False
        Dim buf As String = ""
        For i = 0 To Max_L
            Dim AbuT As String = Trim(lines(UBound(lines) - i))
            If AbuT <> "" Then : TrimYume = True : End If
            If TrimYume = True Then
                If buf = "" Then
                    buf = AbuT
                Else
                    buf = AbuT + vbCrLf + buf
                End If
            End If
        Next
        Return buf + vbCrLf
    End Function
#End Region
    ''' <summary>
    ''' Normalizes CR, LF and CRLF endings to CRLF, formats each line with FormatLineNCD using the
    ''' same delimiter, indent and exclusion list, and joins the lines with CRLF.
    ''' </summary>
    Private Function FormatNCD(ByVal NCD As String,
                               Optional ByVal Dlm As String = "",
                               Optional ByVal Indent As String = "",
                               Optional ByVal EscIndent As List(Of Char) = Nothing) As String
        If EscIndent Is Nothing Then EscIndent = New List(Of Char)
        ' CRLF becomes LF first so it is not doubled when lone CRs are converted.
        NCD = Replace(Replace(Replace(NCD, vbCrLf, vbLf), vbCr, vbLf), vbLf, vbCrLf)
        Dim buf() As String = Split(NCD, vbCrLf)
        Dim buf2 As New List(Of String)
        For Each i In buf
            Trim(i)
            buf2.Add(FormatLineNCD(i, Dlm, Indent, EscIndent))
        Next
        Return Join(buf2.ToArray, vbCrLf)
    End Function
    ''' <summary>
    ''' Rebuilds the spacing of one line. All spaces and leading tabs are removed. Then a space goes
    ''' before each letter that follows a non-letter, and Dlm goes before each non-letter that
    ''' follows a letter. Parenthesized comments and [#...] expressions are swapped for placeholders
    ''' first so their insides are not respaced, then put back. An empty line returns an empty
    ''' string.
    ''' </summary>
    Private Function FormatLineNCD(ByVal VarLine As String,
                                   Optional ByVal Dlm As String = "",
                                   Optional ByVal Indent As String = "",
                                   Optional ByVal EscIndent As List(Of Char) = Nothing) As String
        If EscIndent Is Nothing Then EscIndent = New List(Of Char)
        Dim ReStr As String
        VarLine = Replace(VarLine, " ", "")
        Do While VarLine <> "" AndAlso (VarLine.Substring(0, 1) = vbTab OrElse VarLine.Substring(0, 1) = " ")
            VarLine = VarLine.Substring(1)
        Loop
        If VarLine = "" Then
            Return ""
        End If
        ' The placeholders use Japanese characters, which fall outside A to Z and so pass through
        ' the letter rules untouched; the trailing number indexes rep1 or rep2.
        Dim pattern1 As String = "\(.*?\)"
        Dim rep1 As New List(Of String)
        VarLine = Regex.Replace(VarLine, pattern1, Function(m As Match) As String
                                                       rep1.Add(m.Value)
                                                       Return "こめ" + CStr(rep1.Count - 1)
                                                   End Function)

        Dim pattern2 As String = "\[#.*?\]"
        Dim rep2 As New List(Of String)
        Dim Chars() As Char = Regex.Replace(VarLine, pattern2, Function(m As Match) As String
                                                                   rep2.Add(m.Value)
                                                                   Return "しき" + CStr(rep2.Count - 1)
                                                               End Function).ToCharArray
        ReStr = ""
        For i = 0 To UBound(Chars)
            Dim c As Char = Chars(i)
            Select Case c
                Case "A"c To "Z"c
                    If i = 0 Then
                        ReStr = c
                    Else
                        Select Case Chars(i - 1)
                            Case "A"c To "Z"c
                                ReStr &= c
                            Case Else
                                ReStr = ReStr & " " & c
                        End Select
                    End If
                Case Else
                    If i = 0 Then
                        ReStr &= c
                    Else
                        Select Case Chars(i - 1)
                            Case "A"c To "Z"c
                                ReStr = ReStr & Dlm & c
                            Case Else
                                ReStr &= c
                        End Select
                    End If
            End Select
        Next
        ' THEN and GOTO, with their short forms, are lowered and given a trailing space; once
        ' lowered, the shorter form no longer matches inside the longer one. The function names
        ' then lose the space the letter rule put before them, and UCase restores capitals.
        ' Example with Dlm empty: "IF[#1EQ1]GOTO10" becomes "IF[#1EQ1] GOTO 10".
        Dim CutWord() As String = {"THEN", "TH", "GOTO", "GO"}
        For Each i In CutWord
            ReStr = Replace(ReStr, i, LCase(i) + " ")
        Next
        Dim CutMojil() As String = {"SIN", "SI", "COS", "CO", "TAN", "TA", "ABS", "AB", "ROUND", "RO", "FIX", "FI", "SQRT", "SQ"}
        For Each i As String In CutMojil
            ReStr = Replace(ReStr, " " + i, LCase(i))
        Next

        ReStr = UCase(ReStr)
        ' A digit directly followed by # gets a space between them, so "G1#5" becomes "G1 #5".
        For i = 0 To 9
            ReStr = Replace(ReStr, CStr(i) + "#", CStr(i) + " #")
        Next
        For i = 0 To rep2.Count - 1
            ReStr = Replace(ReStr, "しき" + i.ToString, rep2(i))
        Next
        ' Comments are restored with a space in front, so "G0(A)" comes back as "G0 (A)".
        For i = 0 To rep1.Count - 1
            ReStr = Replace(ReStr, "こめ" + i.ToString, " " + rep1(i))
        Next


        ReStr = Trim(ReStr)
        If Dlm <> "" Then ReStr = Replace(ReStr, " " + Dlm, Dlm)

        'インデント処理
        Dim FChar As Char = ReStr.Substring(0, 1)
        If EscIndent.IndexOf(FChar) = -1 Then
            ReStr = Indent + ReStr
        End If

        Return ReStr
    End Function

#End Region

#Region "通信制御"
    ''' <summary>
    ''' Initial setup, run from FormMain_Load after MyCnf exists. It closes the port, starts the
    ''' log, prunes old logs using the Old File setting (default 7) and logs machine details. It
    ''' then places the window, opens a port, loads the option flags and starts Timer1. It runs
    ''' before the form is first shown, so setting StartPosition still takes effect.
    ''' </summary>
    Public Sub Syokika()
        PortOpen = False
        MyLog = New ClsLog
        MyLog.FileName = CStr(GetCnf("LogFile", "Log.txt"))
        MyLog.AdvancedMode = (GetCnf("AdvancedLog", "OFF") = "ON")
        LogWrite("Log-Ready---OK")
        MyLog.DeleteOldFile(CStr(GetCnf("LogFile", "")), Val(GetCnf("Old File", "7")))
        MyEnc = New ClsISO

        'Log
        Dim query As ManagementClass = New ManagementClass("Win32_ComputerSystem")
        Dim subQuery As ManagementObjectCollection = query.GetInstances()
        Dim objItem As ManagementObject

        For Each objItem In subQuery
            LogWrite("System Manufacturer : " + objItem("Manufacturer").ToString)
            LogWrite("System Model        : " + objItem("Model").ToString)
        Next

        LogWrite(" PC Name            : " + System.Net.Dns.GetHostName())

        Dim osName As String = RuntimeInformation.OSDescription
        LogWrite($"OperatingSystem     : {osName}")


        'テンキーで指定するタイプ
        If Val(GetCnf("TenKeyAnc", "0")) <> 0 Then
            TenKeyMove(Val(GetCnf("TenKeyAnc", "0")), Me, Val(GetCnf("Diff_X", "0")), Val(GetCnf("Diff_Y", "0")))
        Else
            Dim L_Left As Integer = Val(GetCnf("Left", "-1"))
            Dim L_Tops As Integer = Val(GetCnf("Top", "-1"))
            Dim CkTgr As Boolean = True

            If L_Left < 0 OrElse L_Left > Screen.PrimaryScreen.WorkingArea.Width - Me.Width Then
                CkTgr = False
            End If
            If L_Tops < 0 OrElse L_Tops > Screen.PrimaryScreen.WorkingArea.Height - Me.Height Then
                CkTgr = False
            End If

            If CkTgr = True Then
                Me.Left = L_Left
                Me.Top = L_Tops
            Else
                Me.StartPosition = FormStartPosition.WindowsDefaultLocation
            End If

        End If

        ' Opening here moves Status from "オフライン" to "待機"; if no port qualifies, the form is closed
        ' from inside the PortOpen setter.
        PortOpen = True

        pChk = (GetCnf(" % ｺﾝﾄﾛｰﾙ", "ON") = "ON")
        LogWrite($"%コントロール : {If(pChk, "ON", "OFF")}")
        TgrClose = (GetCnf("AutoClose", "OFF") = "ON")
        LogWrite($"AutoClose : {If(TgrClose, "ON", "OFF")}")
        FormActive = (GetCnf("FormActive", "ON") = "ON")
        BreakMessage = (GetCnf("BreakMessage", "OFF") = "ON")
        ActiveSend = (GetCnf("ActiveSend", "OFF") = "ON")
        LogWrite($"ActiveSend : {If(ActiveSend, "ON", "OFF")}")

        ' Tick length in milliseconds, default 300; every timeout in Timer1_Tick is counted in
        ' ticks of this length.
        Timer1.Interval = Val(GetCnf("Interval", "300"))
        Timer1.Enabled = True
        ListBox1.AllowDrop = True
        ' Extensions accepted by CheckExt, comma-separated and without dots.
        MyDropFilter = Split(CStr(GetCnf("DropFilter", "nc,ncd,txt")), ",")
    End Sub

    ''' <summary>
    ''' Chooses a port with PortSearch and applies the line settings while the port is closed, since
    ''' a SerialPort's name cannot be changed while it is open. It then restores the previous open
    ''' state, and PortOpen opens the port afterwards. Returns False only when no port qualifies.
    ''' StopBits is set from its numeric value, so "1" gives StopBits.One.
    ''' </summary>
    Private Function PortConfig() As Boolean
        Dim PortName As String = PortSearch()
        If PortName = "" Then
            LogWrite("有効なポートが検出できませんでした(T_T)")
            Return False
        End If
        Dim WasOpen As Boolean = S_Port.IsOpen
        If WasOpen = True Then
            S_Port.Close()
        End If
        S_Port.PortName = PortName
        LogWrite("通信ポート==>" + S_Port.PortName)
        S_Port.BaudRate = CInt(Val(GetCnf("BaudRate", "9600")))
        LogWrite($"ポート設定 ボーレート : {CStr(S_Port.BaudRate)}")
        ' Unknown parity text falls back to None, but the log line below shows the raw setting.
        S_Port.Parity = GetVarParity(CStr(GetCnf("Parity", "None")))
        LogWrite($"ポート設定 パリティ : {GetCnf("Parity", "")}")
        S_Port.DataBits = CInt(Val(GetCnf("DataBits", "8 ")))
        LogWrite($"ポート設定 データビット : {CStr(S_Port.DataBits)}")
        S_Port.StopBits = CInt(Val(GetCnf("StopBits", "1")))
        LogWrite($"ポート設定 ストップビット : {CStr(S_Port.StopBits)}")
        ' These go through FlgRTS and FlgDTR, which push a value to the port only when it differs
        ' from the remembered one.
        FlgRTS = GetCnf("RTS", "ON") = "ON"
        FlgDTR = GetCnf("DTR", "OFF") = "ON"
        ' Mono does not implement these two.
        If Type.GetType("Mono.Runtime") Is Nothing Then
            S_Port.DiscardNull = True
            S_Port.ReceivedBytesThreshold = 1
        End If
        ' With an infinite timeout, Write blocks until the driver accepts the bytes.
        S_Port.ReadTimeout = IO.Ports.SerialPort.InfiniteTimeout
        S_Port.WriteTimeout = IO.Ports.SerialPort.InfiniteTimeout


        If WasOpen = True Then
            S_Port.Open()
        Else
            S_Port.Close()
        End If
        Return True
    End Function
#End Region

#Region "基本制御"
    ''' <summary>
    ''' Shows a message in TextBox1 and appends it to the log file once MyLog exists; messages
    ''' before Syokika creates MyLog appear only on screen. Timer1_Tick puts the status name back
    ''' once the text has stayed unchanged for more than 10 ticks.
    ''' </summary>
    Public Sub LogWrite(VarLogText As String)
        TextBox1.Text = VarLogText
        If MyLog Is Nothing = False Then
            MyLog.LogWrite(VarLogText)
        End If
    End Sub

    ''' <summary>
    ''' Places a form by numeric keypad layout on the primary working area: 7, 8 and 9 along the
    ''' top, 4, 5 and 6 centred vertically, 1, 2 and 3 at the bottom, with left, middle and right
    ''' columns likewise. DiffX is always added; DiffY is added in the top row but subtracted in the
    ''' others. Example: a height of 1080 and a form 200 high, with place 3 and DiffY 10, give Top
    ''' 870. Values outside 1 to 9 leave the position unchanged.
    ''' </summary>
    Public Sub TenKeyMove(varPlace As Integer, Target As Form, Optional DiffX As Long = 0, Optional DiffY As Long = 0)

        Target.StartPosition = FormStartPosition.Manual
        Dim CH As Long, LH As Long, RH As Long, MH As Long 'フォームの高さ、上部、中部、下部
        CH = Screen.PrimaryScreen.WorkingArea.Height
        LH = Target.Height 'フォームの高さ
        MH = (CH - LH) * 0.5
        RH = CH - LH

        Dim CW As Long, LW As Long, CE As Long, RE As Long 'フォームの幅、左、中央、右
        CW = Screen.PrimaryScreen.WorkingArea.Width
        LW = Target.Width
        CE = (CW - LW) * 0.5
        RE = CW - LW

        With Target
            Select Case varPlace
                Case 7, 8, 9
                    .Top = 0 + DiffY
                Case 4, 5, 6
                    .Top = MH - DiffY
                Case 1, 2, 3
                    .Top = RH - DiffY
            End Select
            Select Case varPlace
                Case 1, 4, 7
                    .Left = 0 + DiffX
                Case 2, 5, 8
                    .Left = CE + DiffX
                Case 3, 6, 9
                    .Left = RE + DiffX
            End Select
        End With
    End Sub
    ''' <summary>
    ''' Saves received text. The folder comes from Directory: aliases for the desktop (also when
    ''' empty or Auto), the Files folder, or Documents; any other value must be an existing folder,
    ''' and the user is asked until one is given. Lines are trimmed, optionally reformatted
    ''' according to NCD_Style, written in the encoding named by Code (default shift_jis), and
    ''' opened when FileOpen is ON.
    ''' </summary>
    Private Sub Hozon(varData As String)
        '指定フォルダに指定名でファイル保存
        Dim SaveDest As String = CStr(GetCnf("Directory", "デスクトップ"))
        Dim SaveDest2 As String = ""
        Select Case SaveDest
            Case "デスクトップ", "Desktop", "ﾃﾞｽｸﾄｯﾌﾟ", "Auto", ""
                SaveDest2 = System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory)
            Case "AppPath", "Files"
                SaveDest2 = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) + "\Files"
            Case "マイドキュメント", "ﾏｲﾄﾞｷｭﾒﾝﾄ", "MyDocument"
                SaveDest2 = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal)
            Case Else
                Do While (System.IO.Directory.Exists(SaveDest) = False)
                    SaveDest = InputBox("有効なフォルダパスを入力してください", "フォルダ名", System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal))
                Loop
                SaveDest2 = SaveDest
        End Select
        Dim SaveNa As String = CStr(GetCnf("ReceiveFileName", "ReceiveData.txt"))
        If SaveNa = "" Then
            SaveNa = "ReceiveData.txt"
        End If
        Dim AFN As String = SaveDest2 + "\" + SaveNa

        ' An existing name gets a four-digit counter before its last extension, always built from
        ' the original name so counters do not pile up: ReceiveData.txt, then ReceiveData0000.txt,
        ' ReceiveData0001.txt and so on. At counter 1000 the save is abandoned with a message.
        Dim chk_Name() As String = Split(AFN, ".")
        Dim MoToNum As Integer
        Dim chk_Name2() As String = Nothing
        For MoToNum = 0 To 1000
            If System.IO.File.Exists(AFN) = False Then
                Exit For
            End If
            chk_Name2 = Split(AFN, ".")
            Dim add_num As String = MoToNum.ToString("0000")
            chk_Name2(UBound(chk_Name2) - 1) = chk_Name(UBound(chk_Name2) - 1) + add_num
            AFN = Join(chk_Name2, ".")
            If MoToNum = 1000 Then
                MsgBox("ファイルが保存できませんでした")
                Exit Sub
            End If
        Next
        '文字コード等はコンフィグファイル依存
        Dim ENC As System.Text.Encoding = System.Text.Encoding.GetEncoding(GetCnf("Code", "shift_jis"))

        LogWrite("FilePath==>" + AFN)

        Dim Lines() As String = Split(varData, vbCrLf)
        Dim Trimmed As New List(Of String)
        For Each i In Lines
            Trimmed.Add(Trim(i))
        Next
        ' Style ON or 1 respaces every line; style 2 also indents with a tab, except lines
        ' starting with O, N or %; any other value writes the trimmed lines as they are.
        Select Case GetCnf("NCD_Style", "1")
            Case "ON", "1"
                System.IO.File.WriteAllText(AFN, FormatNCD(Join(Trimmed.ToArray, vbCrLf)), ENC)
            Case "2"
                System.IO.File.WriteAllText(AFN, FormatNCD(Join(Trimmed.ToArray, vbCrLf), "", vbTab, "ON%".ToCharArray.ToList), ENC)
            Case Else
                System.IO.File.WriteAllText(AFN, Join(Trimmed.ToArray, vbCrLf), ENC)
        End Select
        LogWrite("FileSave---Complete")


        If GetCnf("FileOpen", "ON") = "ON" Then
            OpenInTheEditor(AFN)
        End If

    End Sub
    ''' <summary>
    ''' Queues a file; Files_.Add ignores missing or already-queued paths and refuses files whose
    ''' program numbers clash.
    ''' </summary>
    Public Sub SetFile(varFullPath As String)
        LogWrite("SetFile --" + varFullPath)
        Files_.Add(varFullPath)
    End Sub

    ''' <summary>
    ''' Sends the whole queue, framed by SendStart and SendFinish, from inside the Status setter.
    ''' The first pass sends the Holding text (index -1). Each later pass always takes index 0 and
    ''' removes it afterwards, so files go out in queue order. Count is the last index and is read
    ''' once when the loop starts, so n queued files give n passes after the Holding pass.
    ''' </summary>
    Private Sub SendData(Optional VarTaisyou As String = "All")
        Select Case VarTaisyou
            Case "All"
                SendStart()
                For idex = -1 To Files_.Count()
                    Dim EasB As Integer = IIf(idex = -1, -1, 0)
                    Dim EasNcd As String
                    ' Colons become O and all line endings become CRLF, so O_Spl and SendNCD see
                    ' uniform headers and lines.
                    EasNcd = Replace(UCase(Files_.NCD(EasB)), ":", "O")
                    EasNcd = Replace(Replace(EasNcd, vbCrLf, vbLf), vbCr, vbLf)
                    EasNcd = Replace(EasNcd, vbLf, vbCrLf)
                    Dim EasName As String = Files_.DatName(EasB)
                    LogWrite("Current Item ----" + EasName)
                    If Len(EasNcd) = 0 Then
                    Else
                        Dim EasO() As String = O_Spl(EasNcd)
                        For i = 0 To UBound(EasO)
                            ' SendNCD returns an empty string on success, or the first line of the
                            ' block where sending stopped.
                            Dim ErrorKaisyo As String = SendNCD(EasO(i))
                            If Len(ErrorKaisyo) = 0 Then
                            Else
                                ' On a stop, the stopped block and every later block of the same
                                ' item are joined back together. From Holding they replace the
                                ' Holding text; from a file they are appended to Holding and the
                                ' file leaves the queue, so a resumed send starts with the unsent
                                ' rest. SendFinish is skipped, so no closing % or DC4 goes out.
                                Dim EasSaigoSend1 As String = ""
                                For II = i To UBound(EasO)
                                    If EasSaigoSend1 = "" Then
                                        EasSaigoSend1 = EasO(II)
                                    Else
                                        EasSaigoSend1 += vbCrLf + EasO(II)
                                    End If
                                Next
                                If EasB = -1 Then
                                    Files_.NakedStr = EasSaigoSend1
                                Else
                                    Files_.AddHolding = EasSaigoSend1
                                    Files_.RemoveID(EasB)
                                End If
                                Dim SendErrorMessage As String
                                SendErrorMessage = "送信は " + EasName + " の " + ErrorKaisyo + "で停止しました"
                                LogWrite(SendErrorMessage)
                                If BreakMessage Then
                                    MsgBox(SendErrorMessage)
                                End If
                                Exit Sub
                            End If
                        Next
                    End If
                    ' A fully sent item is removed; for index -1 this empties Holding.
                    Files_.RemoveID(EasB)
                Next
                SendFinish()
            Case "Holding"
                MsgBox("工事中")
            Case Else
                MsgBox("工事中")
        End Select

    End Sub
    ''' <summary>
    ''' Sends one program block line by line. Each line is compressed with CompressClm and ended
    ''' with CR only. The text always ends with CRLF, so the last split element is empty and goes
    ''' out as zero bytes. Pending input is handled before each line, so a DC3 can change Status; a
    ''' line is written only while Status is still "送信中", otherwise the block's first line is
    ''' returned. Example: "O1" CRLF "G0" sends "O1" CR, then "G0" CR.
    ''' </summary>
    Private Function SendNCD(varData As String) As String
        If Strings.Right(varData, 2) <> vbCrLf Then
            varData += vbCrLf
        End If
        Dim EasO() As String = Split(varData, vbCrLf)
        Dim Max_EasO As Integer = UBound(EasO)
        Dim EasMoto As String = ""
        For i = 0 To Max_EasO
            Dim EasC As String = EasO(i)
            Dim EasC2 As String = CompressClm(EasC) + vbCr
            Select Case i
                Case 0
                    EasMoto = EasC
                    LogWrite(EasMoto + "--送信中")
                Case Max_EasO
                    EasC2 = Replace(EasC2, vbCr, "")
            End Select
            If S_Port.BytesToRead <> 0 Then
                MojiReceive()
            End If
            Dim nega As Integer = Len(EasC2) - 1
            Dim bytes(nega) As Byte
            For ii = 0 To nega
                ' Each character is mapped by MyEnc.AIC and narrowed with CByte, which throws for
                ' a result outside 0 to 255.
                bytes(ii) = CByte(MyEnc.AIC(EasC2.Substring(ii, 1)))
            Next
            ' The wait for an empty output buffer polls in 50 ms steps and blocks the calling
            ' thread.
            If Status = "送信中" Then
                Do While S_Port.BytesToWrite <> 0
                    Thread.Sleep(50)
                Loop
                S_Port.Write(bytes, 0, bytes.Length)
            Else
                Return EasMoto
            End If
        Next

        Return ""
    End Function
    ''' <summary>
    ''' Sends a single character, or a marker name such as "[DC2]", as one byte through MyEnc.AIC,
    ''' and logs it unless TgrLog is False; CR is logged as "[CR]" so the log line stays readable.
    ''' </summary>
    Private Sub C_Send(varMoji As String, Optional TgrLog As Boolean = True)
        Dim bytes() As Byte = Nothing
        ReDim bytes(0)
        bytes(0) = CByte(MyEnc.AIC(varMoji))
        S_Port.Write(bytes, 0, bytes.Length)
        If varMoji = vbCr Then varMoji = "[CR]"
        If TgrLog = True Then LogWrite("制御文字送信　: " + varMoji)
    End Sub
    ''' <summary>
    ''' Opening frame of a transmission: DC2, then %, then CR.
    ''' </summary>
    Private Sub SendStart()
        C_Send("[DC2]") '送信開始
        C_Send("%")
        C_Send(vbCr)
    End Sub
    ''' <summary>
    ''' Closing frame: %, then DC4. Status becomes "送信終了" between them, and Timer1_Tick later turns
    ''' that into "待機" or "終了待機".
    ''' </summary>
    Private Sub SendFinish()
        C_Send("%")
        Status = "送信終了"
        C_Send("[DC4]") '送信終了
    End Sub
    ''' <summary>
    ''' Reads the bytes available when the loop starts and maps each through MyEnc.IAC to a marker
    ''' name or a text character. Markers go to the DC and % handlers. Text goes into MyReceive and
    ''' moves Status to "受信中B" unless it is already "受信中". It is called from Timer1_Tick and, during
    ''' a send, from SendNCD; a DC1 handled here can run a whole send before the loop continues.
    ''' </summary>
    Private Sub MojiReceive()
        If FormActive = True Then Activate()
        Dim ReStr As String
        For i = 0 To S_Port.BytesToRead - 1
            ReStr = MyEnc.IAC(S_Port.ReadByte())
            Select Case ReStr
                Case "[DC1]"
                    DC1_Receive()
                Case "[DC2]"
                    DC2_Receive()
                Case "[DC3]"
                    DC3_Receive()
                Case "[DC4]"
                    DC4_Receive()
                Case "%"
                    Percent_Receive()
                ' An empty mapping is dropped.
                Case "", Nothing
                Case Else
                    AddReceive(ReStr)
                    If Status <> "受信中" Then
                        Status = "受信中B"
                    End If
            End Select
        Next
    End Sub
#Region "通信制御"
    ''' <summary>
    ''' DC1 starts sending when anything is queued; otherwise it waits in "送信待機" until Timer1_Tick
    ''' sees data. A DC1 that arrives during a send finds Status already "送信中", so the setter does
    ''' nothing.
    ''' </summary>
    Private Sub DC1_Receive()  '送信中にコマンドを受信した時の動作
        LogWrite("[DC1]---Received")
        LastDC = 1
        If Files_.SendReady = True Then
            Status = "送信中"
        Else
            Status = "送信待機"
        End If

    End Sub
    ''' <summary>
    ''' DC2 prepares for receiving; the % framing or plain text then moves the state on.
    ''' </summary>
    Private Sub DC2_Receive() '受信する動作
        LogWrite("[DC2]---Received")
        LastDC = 2
        Status = "受信待機"
    End Sub
    ''' <summary>
    ''' DC3 during a send becomes "送信停止", which makes SendNCD stop before its next line. In "送信待機"
    ''' or "送信停止" it returns to "待機"; in every other state it is only recorded in LastDC.
    ''' </summary>
    Private Sub DC3_Receive()
        LogWrite("[DC3]---Received")
        LastDC = 3
        Select Case Status
            Case "送信中"
                Status = "送信停止"
                Exit Sub
            Case "送信待機", "送信停止"
            Case Else
                Exit Sub
        End Select
        Status = "待機"
    End Sub
    ''' <summary>
    ''' DC4 ends a reception from any receiving state, and entering "受信終了" saves the buffer. In
    ''' other states only LastDC changes.
    ''' </summary>
    Private Sub DC4_Receive()
        LogWrite("[DC4]---Received")
        LastDC = 4
        Select Case Status
            Case "受信待機", "受信中", "受信", "受信中B"
                Status = "受信終了"
            Case Else
        End Select
    End Sub
    ''' <summary>
    ''' With % control on, % toggles receiving: from "受信", "受信待機" or "待機" it enters "受信中", and a %
    ''' while in "受信中" returns to "受信待機" and appends CRLF. In other states, such as "受信中B", the % is
    ''' dropped. With % control off it is kept as text. Example: DC2, %, program text, %, DC4 goes
    ''' through 受信待機, 受信中, 受信待機, 受信終了.
    ''' </summary>
    Private Sub Percent_Receive() '受信中に%記号を受信した時の動作
        If pChk = True Then
            LogWrite("[%]-----Received")
            Select Case Status
                Case "受信", "受信待機", "待機"
                    Status = "受信中"
                    Exit Sub
                Case "受信中"
                Case Else
                    Exit Sub
            End Select
            Status = "受信待機"
            AddReceive(vbCrLf)
        Else
            AddReceive("%")
        End If
    End Sub
#End Region
#End Region

#Region "制御詳細"
    ''' <summary>
    ''' Startup order matters. MyCnf is created before Syokika reads any setting, and the original
    ''' TextBox1 colors are captured before the first status change. Files_ gets its ListBox before
    ''' command-line files are queued, since Add writes to that list. Argument 0 is the program
    ''' itself, so files start at index 1.
    ''' </summary>
    Private Sub FormMain_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        Dim AppName As String = Application.ProductName
        Me.Text = AppName
        Label3.Text = AppName
        Label3.Left = (Me.Width - Label3.Width) / 2
        MyCnf = New FormConfig
        MyCnf.Owner = Me
        MyCnf.FilePath_ = GetFullPath("Config.ini")
        BB_Color = TextBox1.BackColor
        BF_Color = TextBox1.ForeColor
        ' Starting offline means the PortOpen call in Syokika moves to "待機" without the go-online
        ' prompt, because the port is already open by then.
        Status = "オフライン"

        Syokika()
        LogWrite("初期化---完了")
        Files_ = New SousinnData
        Files_.List1 = ListBox1
        Dim Args() As String = System.Environment.GetCommandLineArgs
        If UBound(Args) > 0 Then
            For i As Integer = 1 To UBound(Args)
                SetFile(Args(i))
            Next
        End If



        DropTip = New ToolTip
        DropTip.IsBalloon = True
        DropTip.SetToolTip(ListBox1, "送信するファイルをドロップしてください")

    End Sub
    ''' <summary>
    ''' Closes the port, which sets Status to "オフライン", then stores the window position for the next
    ''' start and saves the configuration.
    ''' </summary>
    Private Sub FormMain_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        PortOpen = False
        MyCnf.AddData("Left", CStr(Me.Left), "")
        MyCnf.AddData("Top", CStr(Me.Top), "")
        MyCnf.DataSaveing()
    End Sub
    Private Sub FormMain_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        MyLog.LogWrite("Application--Closed")
        MyLog.LogWrite("-------------------")
    End Sub
    Private Sub LogFileToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles LogFileToolStripMenuItem1.Click
        OpenInTheEditor(MyLog.FilePath)
    End Sub
#End Region

#Region "ドラッグドロップ関係"
    Private MyDropFilter() As String
    Private Sub ListBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListBox1.SelectedIndexChanged

    End Sub
    ''' <summary>
    ''' Converts the selected ListBox row to a Files_ index. ListActRev puts a "Holding" row first
    ''' whenever Holding text exists, so rows shift by one: with Holding present, row 0 gives -1 and
    ''' row 2 gives file 1.
    ''' </summary>
    Private Function GetDataIndex()
        Dim rtn As Integer = ListBox1.SelectedIndex
        If Len(Files_.NakedStr) <> 0 Then
            rtn -= 1
        End If
        Return rtn
    End Function
    ''' <summary>
    ''' Dropped files are queued when their extension passes CheckExt, and a dropped folder
    ''' contributes only its top-level files. Dropped text is checked by NCD_CHeck and, unless
    ''' cancelled, appended to Holding.
    ''' </summary>
    Private Sub ListBox1_DragDrop(sender As Object, e As DragEventArgs) Handles ListBox1.DragDrop
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim files() As String = e.Data.GetData(DataFormats.FileDrop, False)
            For Each file As String In files
                If System.IO.Directory.Exists(file) Then
                    Dim ip As String() = System.IO.Directory.GetFiles(file, "*", IO.SearchOption.TopDirectoryOnly)
                    For Each ii In ip
                        If CheckExt(ii) = True Then
                            SetFile(ii)
                        End If
                    Next
                ElseIf CheckExt(file) Then
                    SetFile(file)
                End If
            Next
            Exit Sub
        End If

        If e.Data.GetDataPresent(GetType(System.String)) Then
            Dim EasStr As String
            EasStr = e.Data.GetData(GetType(System.String))
            EasStr = NCD_CHeck(EasStr)
            If EasStr <> "" Then
                LogWrite("DataDrop")
                Files_.AddHolding = EasStr
            Else
                Exit Sub
            End If
        End If
    End Sub
    ''' <summary>
    ''' Only file lists and plain text are accepted as drops.
    ''' </summary>
    Private Sub ListBox1_DragEnter(sender As Object, e As DragEventArgs) Handles ListBox1.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        ElseIf e.Data.GetDataPresent(GetType(System.String)) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub
    ''' <summary>
    ''' Compares the extension, without its dot and ignoring case, with each DropFilter entry.
    ''' Example: "part.NCD" gives "NCD", which matches "ncd" in the default filter.
    ''' </summary>
    Private Function CheckExt(VarFileName As String) As Boolean
        Dim AP As String = System.IO.Path.GetExtension(VarFileName)
        AP = Replace(AP, ".", "")
        For i = 0 To UBound(MyDropFilter)
            If LCase(MyDropFilter(i)) = LCase(AP) Then
                Return True
            End If
        Next
        Return False
    End Function
#End Region
    ''' <summary>
    ''' Number of the last DC marker received; Timer1_Tick uses a value of 3 to leave "送信終了" at
    ''' once.
    ''' </summary>
    Private LastDC As Integer
    ''' <summary>
    ''' Runs every Interval milliseconds and drives everything time-based. It polls the port, and
    ''' states with timeouts count ticks in Static counters that persist between calls. It also puts
    ''' the status name back into TextBox1 after a message has stayed unchanged for a while.
    ''' TcMoToStatus holds the status seen at the end of the previous tick, so comparing with it
    ''' tells whether this is the first tick in a state.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Static TcCount0 As Integer
        Static TcMoToStatus As String
        Static TcCount2 As Integer
        Static TcLenR As Integer
        Static TcCount4 As Integer
        Static TcCountSent As Integer
        Static TcCountEnd As Integer
        Static TcMoToR As String
        Static TcCountText As Integer

        ' TcCount0 counts consecutive ticks that start in the same status and resets on a change.
        If TcMoToStatus <> Status Then
            TcCount0 = 0
        Else
            TcCount0 += 1
        End If

        Dim ReceiveTgr As Boolean = False
        If PortOpen Then
            ReceiveTgr = (S_Port.BytesToRead <> 0)
        End If
        If ReceiveTgr Then
            MojiReceive()
        End If
        Dim ChangeTgr As Boolean

        Select Case Status

            Case "待機"
                ' While idle with data queued and ActiveSend on, DC2 is sent on every tick,
                ' without logging.
                If Files_.SendReady = True And ActiveSend = True Then
                    C_Send("[DC2]", False)
                End If
            ' Receive timeout: TcCount2 counts ticks with an unchanged buffer length and resets
            ' when the length changes or is 0. The twelfth unchanged tick, about 3.6 seconds at
            ' the default 300 ms, ends the reception.
            Case "受信中", "受信中B"
                Dim RcvLen As Integer = Len(MyReceive)
                Select Case RcvLen
                    Case 0
                        TcCount2 = 0
                    Case TcLenR
                        If TcCount2 > 10 Then
                            LogWrite("Receive---TimeOut")
                            Status = "受信終了"
                        End If
                        TcCount2 += 1
                    Case Else
                        TcCount2 = 0
                End Select
                TcLenR = RcvLen
            ' After a reception, and likewise after a finished send below, the state holds for 10
            ' further ticks, then moves to "終了待機" with AutoClose or back to "待機".
            Case "受信終了"
                If Status <> TcMoToStatus Then
                    TcCount4 = 0
                Else
                    TcCount4 += 1
                    If TcCount4 >= 10 Then
                        If TgrClose = True Then
                            Status = "終了待機"
                        Else
                            Status = "待機"
                        End If
                    End If
                End If
            Case "送信中"
            Case "送信停止"
                ' A stopped send returns to "待機" after 10 ticks in that state.
                If TcCount0 >= 10 Then
                    Status = "待機"
                End If
            Case "送信待機"
                ' While waiting for data, sending starts through the Status setter as soon as
                ' anything is queued.
                If Files_.SendReady = True Then Status = "送信中"
            Case "送信終了"
                If Status <> TcMoToStatus Then
                    TcCountSent = 0
                Else
                    TcCountSent += 1
                    If TcCountSent >= 10 Then
                        If TgrClose = True Then
                            Status = "終了待機"
                        Else
                            Status = "待機"
                        End If
                    End If
                End If
                ' If the last marker was DC3, "送信終了" is left on this tick without the 10-tick
                ' wait.
                If LastDC = 3 Then
                    LogWrite("Wait-Break")
                    If TgrClose Then
                        Status = "終了待機"
                    Else
                        Status = "待機"
                    End If
                End If
            Case "オフライン"
                If TcCount0 = 0 Then
                End If
            ' Close countdown: the form closes after 20 ticks in "終了待機", 6 seconds at the default
            ' interval.
            Case "終了待機"
                If Status <> TcMoToStatus Then
                    TcCountEnd = 0
                Else
                    TcCountEnd += 1
                    If TcCountEnd >= 20 Then
                        Me.Close()
                    End If
                End If
        End Select

        ' A log message shown in TextBox1 stays for more than 10 unchanged ticks before the status
        ' name replaces it.
        If TcMoToR = TextBox1.Text Then
            TcCountText += 1
        Else
            TcCountText = 0
        End If
        ChangeTgr = (TextBox1.Text <> Status)
        If TcCountText > 10 And ChangeTgr = True Then
            TextBox1.Text = Status
        End If
        TcMoToR = TextBox1.Text


        ' Keeps the counter well inside the Integer range while the text stays unchanged.
        If TcCountText > 30000 Then TcCountText = 0
        TcMoToStatus = Status
    End Sub
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Close()
    End Sub
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.WindowState = FormWindowState.Minimized
    End Sub
    ''' <summary>
    ''' Index -1 from GetDataIndex is treated as the Holding entry and cleared only after
    ''' confirmation; any other index removes that queued file.
    ''' </summary>
    Private Sub リストから除去ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles リストから除去ToolStripMenuItem.Click
        Dim dataidx As Integer = GetDataIndex()
        If dataidx = -1 Then
            If MsgBox("メモリをクリアしてもイイですか？", vbYesNo, "HoldingClear?") = MsgBoxResult.Yes Then
                Files_.NakedStr = ""
            End If
        Else
            Files_.RemoveID(dataidx)
        End If


    End Sub

    Private Sub FormMain_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Me.ActiveControl = Nothing
        ' TipShown limits the drop hint to the first activation; it shows for 1600 ms.
        If TipShown = False Then
            DropTip.Show("送信するファイルをドロップしてください", ListBox1, 50, 10, 1600)
            TipShown = True
        End If
    End Sub

    ''' <summary>
    ''' Outgoing queue. MyNaked is free text called Holding, MyArr holds queued file paths in send
    ''' order, PgmArr keeps each file's header lines joined by tabs, and Tgt1 is the ListBox that
    ''' ListActRev rebuilds. Empty arrays are Nothing rather than zero-length, and members test for
    ''' that.
    ''' </summary>
    Private Structure SousinnData
        Dim Tgt1 As ListBox
        Dim MyNaked As String
        Dim MyArr() As String
        Dim PgmArr() As String
        ''' <summary>表示先のListBox</summary>
        Public WriteOnly Property List1() As ListBox
            Set(VT1 As ListBox)
                Tgt1 = VT1
            End Set
        End Property
#Region "Holdingメモリへの動作"
        ''' <summary>
        ''' 送信準備ができているかを Boolean で返します
        ''' </summary>
        Public ReadOnly Property SendReady() As Boolean
            Get
                ' True when any file is queued or Holding has text; Len treats Nothing as 0.
                Return Not (MyArr Is Nothing And Len(MyNaked) = 0)
            End Get
        End Property
        ''' <summary>
        ''' 現在のID番号のデータのIDを１上げます
        ''' </summary>
        Public Sub UpID(ByVal VarID As Integer)
            Dim EasO As String()
            EasO = MyArr.Clone()
            Dim OtherID As Integer = VarID - 1
            MyArr(OtherID) = EasO(VarID)
            MyArr(VarID) = EasO(OtherID)
            ListActRev()
        End Sub
        ''' <summary>
        ''' 現在のID番号のデータのIDを１下げます
        ''' </summary>
        Public Sub DnID(ByVal VarID As Integer)
            Dim EasO As String()
            EasO = MyArr.Clone()
            Dim OtherID As Integer = VarID + 1
            MyArr(OtherID) = EasO(VarID)
            MyArr(VarID) = EasO(OtherID)
            ListActRev()
        End Sub
        ''' <summary>
        ''' Returns the last index, not the number of files: -1 when empty and 0 for one file.
        ''' SendData's loop bound relies on this.
        ''' </summary>
        Public ReadOnly Property Count As Integer
            Get
                If MyArr Is Nothing Then
                    Return -1
                Else
                    Return UBound(MyArr)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Holdingメモリを更新します
        ''' </summary>
        Public Property NakedStr As String
            Set
                MyNaked = Value
                ListActRev()
            End Set
            Get
                Return MyNaked
            End Get
        End Property
        Public ReadOnly Property HoldingStr As String
            Get
                Return NakedStr
            End Get
        End Property
        ''' <summary>
        ''' Holdingメモリに追記します
        ''' </summary>
        Public WriteOnly Property AddHolding As String
            Set
                ' Empty values are ignored; otherwise the text is appended on a new line after any
                ' existing Holding text.
                If Value <> "" Then
                    If NakedStr = "" Then
                        NakedStr = Value
                    Else
                        NakedStr = NakedStr & vbCrLf & Value
                    End If
                End If
            End Set
        End Property
        ''' <summary>
        ''' Queues one file. Missing or already-queued paths are ignored without a message. The file
        ''' is refused with a message when two of its own headers share a program number, or when
        ''' any of its numbers already appears in Holding or another queued file. Line endings are
        ''' normalized only for this check.
        ''' </summary>
        Public Sub Add(varItem As String)
            If CheckFilePath(varItem) = False Then
                Exit Sub
            End If
            Dim ReadNew As String = Replace(System.IO.File.ReadAllText(varItem), vbCrLf, vbLf)
            ReadNew = Replace(ReadNew, vbCr, vbLf)
            ReadNew = Replace(ReadNew, vbLf, vbCrLf)
            Dim TestO() As String = Search_O(ReadNew)

            If TestO Is Nothing = False Then
                Dim UBB1 As Integer = UBound(TestO)
                ' Same pairwise number check as NCD_CHeck, but with no offer to edit.
                If UBB1 > 0 Then
                    For i = 1 To UBB1
                        For ii = 0 To UBB1
                            If Get_O(TestO(i)) = Get_O(TestO(ii)) And ii <> i Then
                                MsgBox(TestO(i) + " はファイル内で重複定義されています (T_T)")
                                Exit Sub
                            End If
                        Next
                    Next
                End If
                Dim ObB As String = AllStr
                If Len(ObB) = 0 Then
                Else
                    Dim OBf() As String = Search_O(ObB)
                    If OBf Is Nothing = False Then
                        For i = 0 To UBound(TestO)
                            For ii = 0 To UBound(OBf)
                                If Get_O(TestO(i)) = Get_O(OBf(ii)) Then
                                    MsgBox(TestO(i) + " は既に定義されています (T_T)")
                                    Exit Sub
                                End If
                            Next
                        Next
                    End If
                End If
            End If

            ' The arrays grow by one, and the new path goes to the last index.
            If MyArr Is Nothing = True Then
                ReDim MyArr(0)
                ReDim PgmArr(0)
            Else
                ReDim Preserve MyArr(MyArr.Length)
                ReDim Preserve PgmArr(MyArr.Length)
            End If
            Dim ID_M As Integer = UBound(MyArr)
            MyArr(ID_M) = varItem
            PgmArr(ID_M) = Join(TestO, vbTab)

            Tgt1.Items.Add(varItem)
        End Sub
        ''' <summary>
        ''' Holding text followed by every queued file read from disk, all joined by CRLF with
        ''' endings normalized; used to find program numbers that are already taken. On Error Resume
        ''' Next keeps the loop going past a file that cannot be read.
        ''' </summary>
        Public ReadOnly Property AllStr As String
            Get
                Dim Naked As String = NakedStr
                If MyArr Is Nothing = True Then
                    Return Naked
                End If
                On Error Resume Next
                For i = 0 To UBound(MyArr)
                    Dim tmp As String = System.IO.File.ReadAllText(MyArr(i))
                    tmp = Replace(tmp, vbCrLf, vbLf)
                    tmp = Replace(tmp, vbCr, vbLf)
                    tmp = Replace(tmp, vbLf, vbCrLf)
                    If Naked = "" Then
                        Naked = tmp
                    Else
                        Naked += vbCrLf + tmp
                    End If
                Next
                Return Naked
            End Get
        End Property
        ''' <summary>
        ''' Text to send for an id: -1 is Holding, while a missing array, an id past the end or a
        ''' missing file gives an empty string. Files are read as stored, so SendData normalizes
        ''' their endings.
        ''' </summary>
        Public Function NCD(varID As Integer) As String
            If varID = -1 Then
                Return NakedStr
            End If
            If MyArr Is Nothing = True Then
                Return ""
            End If
            If varID > UBound(MyArr) Then
                Return ""
            End If
            If System.IO.File.Exists(MyArr(varID)) = True Then
                Return System.IO.File.ReadAllText(MyArr(varID))
            Else
                Return ""
            End If
        End Function
        ''' <summary>
        ''' Name for logs: "Holding" for -1, otherwise the full path. The id must be valid, as there
        ''' is no bounds check here.
        ''' </summary>
        Public Function DatName(varID As Integer) As String
            If varID = -1 Then
                Return "Holding"
            End If
            Return MyArr(varID)
        End Function
        ''' <summary>
        ''' Removes one item: -1 empties Holding, and any other id is dropped by copying every other
        ''' entry. Removing the last file sets MyArr back to Nothing, so SendReady and Count see an
        ''' empty queue; an id outside the array leaves the entries unchanged.
        ''' </summary>
        Public Sub RemoveID(VarID As Integer)
            If VarID = -1 Then
                NakedStr = ""
            Else
                If MyArr Is Nothing = True Then
                    Exit Sub
                End If

                If UBound(MyArr) = 0 AndAlso VarID = 0 Then
                    MyArr = Nothing
                Else
                    Dim Remaining() As String = Nothing
                    For i = 0 To UBound(MyArr)
                        If i = VarID Then
                        Else
                            If Remaining Is Nothing = True Then
                                ReDim Remaining(0)
                            Else
                                ReDim Preserve Remaining(UBound(Remaining) + 1)
                            End If
                            Remaining(UBound(Remaining)) = MyArr(i)
                        End If
                    Next
                    MyArr = Remaining
                End If
            End If
            ListActRev()
        End Sub

        ''' <summary>
        ''' Returns and removes data: -2 takes everything from AllStr and empties the queue, -1
        ''' takes only Holding, and a file index takes that file's text and removes it. An index
        ''' past the end returns an empty string and changes nothing.
        ''' </summary>
        Public Function PayOut(Optional TgtID As Integer = -2) As String
            Dim PO As String = ""
            Select Case TgtID
                Case -2
                    PO = AllStr
                    NakedStr = ""
                    MyArr = Nothing
                Case -1
                    PO = HoldingStr
                    NakedStr = ""
                Case Else '0以上/不正を除く基本動作
                    If MyArr Is Nothing = True Then
                        PO = ""
                    ElseIf TgtID > UBound(MyArr) Then
                        PO = ""
                    Else
                        PO = System.IO.File.ReadAllText(MyArr(TgtID))

                        Dim Remaining() As String = Nothing
                        For i = 0 To UBound(MyArr)
                            If i = TgtID Then
                            Else
                                If Remaining Is Nothing = True Then
                                    ReDim Remaining(0)
                                Else
                                    ReDim Preserve Remaining(UBound(Remaining) + 1)
                                End If
                                Remaining(UBound(Remaining)) = MyArr(i)
                            End If
                        Next
                        MyArr = Remaining
                    End If
            End Select
            ListActRev()
            Return PO
        End Function
#End Region

        ''' <summary>
        ''' Rebuilds the ListBox from scratch: a "Holding" row first when Holding has text, then
        ''' each queued file by name only. GetDataIndex depends on this row order, and Tgt1 must be
        ''' set first.
        ''' </summary>
        Public Sub ListActRev()
            Tgt1.Items.Clear()
            If MyNaked <> "" Then
                Tgt1.Items.Add("Holding")
            End If
            If MyArr Is Nothing = False Then
                For i = 0 To UBound(MyArr)
                    Tgt1.Items.Add(GetRightName(MyArr(i)))
                Next
            End If
        End Sub
        ''' <summary>
        ''' Accepts a path only if the file exists and the exact same string is not already queued;
        ''' the comparison is case-sensitive.
        ''' </summary>
        Private Function CheckFilePath(VarPath As String) As Boolean
            '重複があればFALSE
            If DatChk(VarPath) = False Then
                Return False
            End If
            If MyArr Is Nothing = True Then
                Return True
            End If
            For i = 0 To UBound(MyArr)
                If MyArr(i) = VarPath Then
                    Return False
                End If
            Next
            Return True

        End Function

        Private Function DatChk(VarDat As String) As Boolean
            Return System.IO.File.Exists(VarDat)
        End Function
        ''' <summary>
        ''' File name part after the last backslash; a path without one is returned whole.
        ''' </summary>
        Private Function GetRightName(VarPath As String) As String
            Dim EasO() As String = Split(VarPath, "\")
            Return EasO(UBound(EasO))
        End Function

        ''' <summary>
        ''' Header lines of a text, by the same rule as FormMain.O_Search: a non-empty line starting
        ''' with O, o or a colon. Returns Nothing when there are none.
        ''' </summary>
        Private Function Search_O(VarNCD As String) As String()
            Dim EasO() As String = Nothing
            Dim EasO_Temp As String = ""
            Dim EasO_TemP2() As String
            EasO_TemP2 = Split(VarNCD, vbCrLf)
            For i = 0 To UBound(EasO_TemP2)
                If EasO_TemP2(i) <> "" Then
                    EasO_Temp = EasO_TemP2(i).Substring(0, 1)
                    Select Case EasO_Temp
                        Case "O", "o", ":"
                            If EasO Is Nothing = True Then
                                ReDim EasO(0)
                            Else
                                ReDim Preserve EasO(UBound(EasO) + 1)
                            End If
                            EasO(UBound(EasO)) = EasO_TemP2(i)
                    End Select
                End If
            Next


            Return EasO
        End Function

        ''' <summary>
        ''' Program number of a header line, computed as in FormMain.Get_O: the digits after the
        ''' first character up to the first non-digit, or -1 for one character or less. Example:
        ''' ":0020" gives 20.
        ''' </summary>
        Private Function Get_O(varO As String) As Integer
            Dim LenOdata As Integer = Len(varO)
            If LenOdata <= 1 Then
                Return -1
            End If
            Dim CutOdata As String = ""
            For i = 1 To LenOdata - 1
                Dim StrO As String = varO.Substring(i, 1)
                Select Case StrO
                    Case "0" To "9"
                        CutOdata += StrO
                    Case Else
                        Exit For
                End Select
            Next
            Return Val(CutOdata)
        End Function

    End Structure
End Class
