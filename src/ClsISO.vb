''' <summary>
''' The ISO tape code on the serial line: 7-bit ASCII with even parity in bit 8, LF as the end of
''' block.
''' </summary>
Public Class ClsISO
    ''' <summary>
    ''' One character, or a token "[DC1]" to "[DC4]", as its ISO code. vbCr goes out as LF, the end
    ''' of block. A character outside 7-bit ASCII gives a number over 255.
    ''' </summary>
    Public Function AIC(varMoji As String) As Integer
        Dim Code As Integer
        Select Case varMoji
            Case "[DC1]", "[DC2]", "[DC3]", "[DC4]"
                Code = &H10 + Val(Mid(varMoji, 4, 1))
            Case vbCr
                Code = &HA
            Case Else
                Code = AscW(varMoji)
                If Code > &H7F Then
                    Return Code + &H100
                End If
        End Select
        Dim Bits As Integer = 0
        For i = 0 To 6
            Bits += (Code >> i) And 1
        Next
        Return Code Or ((Bits Mod 2) << 7)
    End Function

    ''' <summary>
    ''' A byte read from the line as text, the parity bit dropped: "[DC1]" to "[DC4]", vbCrLf for
    ''' LF, "" for the other control codes, else the character.
    ''' </summary>
    Public Function IAC(varByte As Integer) As String
        Dim Code As Integer = varByte And &H7F
        Select Case Code
            Case &H11 To &H14
                Return "[DC" & (Code - &H10) & "]"
            Case &HA
                Return vbCrLf
            Case Is < &H20, &H7F
                Return ""
        End Select
        Return ChrW(Code)
    End Function
End Class
