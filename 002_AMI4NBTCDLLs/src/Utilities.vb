Imports System.Text

''' <summary>
''' Hex conversions between the text ChkInfoCard keeps and the bytes the card reader takes.
''' </summary>
Public Class Utilities

    ''' <summary>
    ''' Fills bytes from the hex text, two digits a byte, and sets length to the number of bytes,
    ''' so "A000000054480001" gives 8 bytes.
    ''' </summary>
    Public Sub Str2Bin(ByVal hex As String, ByVal bytes() As Byte, ByRef length As Integer)
        length = hex.Length \ 2
        For i As Integer = 0 To length - 1
            bytes(i) = Convert.ToByte(hex.Substring(i * 2, 2), 16)
        Next
    End Sub

    ''' <summary>
    ''' Gives the hex text of the first length bytes of the text, or of all of them if it is
    ''' shorter.
    ''' </summary>
    Public Function Bin2Str(ByVal text As String, ByVal length As Integer) As String
        Dim bytes() As Byte = Encoding.Default.GetBytes(text)
        Dim result As New StringBuilder
        For i As Integer = 0 To Math.Min(length, bytes.Length) - 1
            result.Append(bytes(i).ToString("X2"))
        Next
        Return result.ToString
    End Function

End Class
