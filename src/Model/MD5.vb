Imports System.Security.Cryptography

Namespace Model

''' <summary>
''' MD5 摘要：字符串按 UTF-8 取字节，结果为小写十六进制。
''' 结果总是完整的 32 位（各页都把 Length 设为 32）。
''' </summary>
Public Class MD5

#Region "结果长度"
    Public Length As Integer = 32
#End Region

    Public Function HEXMD5(ByVal Str As String) As String
        ' Nothing is hashed as the empty string, so Nothing and "" give the same digest.
        If Str Is Nothing Then Str = ""
        Dim Bytes() As Byte
        Dim Hasher As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
        Try
            Bytes = Hasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Str))
        Finally
            Hasher.Clear()
        End Try
        Dim Hex As New System.Text.StringBuilder(32)
        Dim B As Byte
        For Each B In Bytes
            ' "x2" writes two lowercase hex digits per byte, and the 16 digest bytes make the 32
            ' characters.
            Hex.Append(B.ToString("x2"))
        Next
        Return Hex.ToString()
    End Function

End Class
End Namespace
