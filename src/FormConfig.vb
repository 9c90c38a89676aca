''' <summary>
''' The settings store. The file is UTF-8 text, one Key=Value a line; the key is everything before
''' the first =, kept exactly as written. Lines that are no entry (; comments, blanks) and the order
''' of the entries survive a save. The form is never shown.
''' </summary>
Public Class FormConfig
    Inherits Form

    Dim MyPath As String
    Dim MyLines As New List(Of String)

    ''' <summary>Setting the path loads that file. A missing file is an empty store.</summary>
    Public Property FilePath_ As String
        Get
            Return MyPath
        End Get
        Set(value As String)
            MyPath = value
            MyLines.Clear()
            If IO.File.Exists(value) Then
                MyLines.AddRange(IO.File.ReadAllLines(value))
            End If
        End Set
    End Property

    ''' <summary>The line index of the key's entry, -1 when the key is absent.</summary>
    Private Function FindKey(varKey As String) As Integer
        For i = 0 To MyLines.Count - 1
            Dim p As Integer = MyLines(i).IndexOf("="c)
            If p = Len(varKey) AndAlso Strings.Left(MyLines(i), 1) <> ";" AndAlso Strings.Left(MyLines(i), p) = varKey Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>The stored value; "" when the key is absent.</summary>
    Public Function CheckData(varKey As String) As String
        Return SearchData(varKey, "")
    End Function

    ''' <summary>The stored value; varDef when the key is absent.</summary>
    Public Function SearchData(varKey As String, varDef As String) As String
        Dim i As Integer = FindKey(varKey)
        If i = -1 Then
            Return varDef
        End If
        Return MyLines(i).Substring(Len(varKey) + 1)
    End Function

    ''' <summary>Sets the key's value. A new key goes at the end, with the note as a ; line above it.</summary>
    Public Sub AddData(varKey As String, varValue As String, varNote As String)
        Dim i As Integer = FindKey(varKey)
        If i <> -1 Then
            MyLines(i) = varKey + "=" + varValue
            Exit Sub
        End If
        If varNote <> "" Then
            MyLines.Add(";" + varNote)
        End If
        MyLines.Add(varKey + "=" + varValue)
    End Sub

    ''' <summary>Writes the store back to FilePath_.</summary>
    Public Sub DataSaveing()
        IO.File.WriteAllLines(MyPath, MyLines)
    End Sub
End Class
