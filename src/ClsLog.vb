''' <summary>
''' The log: one file a day in the Files folder beside the exe, the date set before the extension
''' of FileName (Log.txt gives Log20261214.txt).
''' </summary>
Public Class ClsLog
    Public Property FileName As String = "Log.txt"
    ''' <summary>Each line also names the method that logged it.</summary>
    Public Property AdvancedMode As Boolean

    Private Function Folder() As String
        Return IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location), "Files")
    End Function

    Private Function DayName(varName As String, varDay As String) As String
        Return IO.Path.GetFileNameWithoutExtension(varName) + varDay + IO.Path.GetExtension(varName)
    End Function

    ''' <summary>The full path of today's file.</summary>
    Public ReadOnly Property FilePath As String
        Get
            Return IO.Path.Combine(Folder(), DayName(FileName, Now.ToString("yyyyMMdd")))
        End Get
    End Property

    Public Sub LogWrite(varText As String)
        Dim Line As String = Now.ToString("yyyy/MM/dd HH:mm:ss.fff") + " "
        If AdvancedMode Then
            ' The first frame that is not a LogWrite is the method that logged the line.
            Dim ST As New StackTrace()
            Dim i As Integer = 0
            Do While ST.GetFrame(i).GetMethod().Name = "LogWrite"
                i += 1
            Loop
            Line += "[" + ST.GetFrame(i).GetMethod().Name + "] "
        End If
        IO.Directory.CreateDirectory(Folder())
        IO.File.AppendAllText(FilePath, Line + varText + vbCrLf)
    End Sub

    ''' <summary>
    ''' Deletes the day files of the log named varName (FileName when empty) whose date is older than
    ''' varDays days.
    ''' </summary>
    Public Sub DeleteOldFile(varName As String, varDays As Integer)
        If varName = "" Then
            varName = FileName
        End If
        If Not IO.Directory.Exists(Folder()) Then
            Exit Sub
        End If
        Dim Limit As String = Today.AddDays(-varDays).ToString("yyyyMMdd")
        For Each OldFile In IO.Directory.GetFiles(Folder(), DayName(varName, "????????"))
            Dim Day As String = Mid(IO.Path.GetFileNameWithoutExtension(OldFile), Len(IO.Path.GetFileNameWithoutExtension(varName)) + 1)
            If Day Like "########" AndAlso Day < Limit Then
                IO.File.Delete(OldFile)
            End If
        Next
    End Sub
End Class
