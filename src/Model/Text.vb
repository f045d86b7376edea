Namespace Model

''' <summary>
''' 字符串处理的共用函数。成员都是 Shared 的，可以写 Text.CheckStr(...)，也可以 New 一个实例来用。
''' </summary>
Public Class Text

#Region "字节长度"
    ''' <summary>
    ''' 按字节计的长度：编码大于 255 的字符（如汉字）算 2，其余算 1。Nothing 或 DBNull 为 0。
    ''' </summary>
    Public Shared Function Length(ByVal Str As Object) As Integer
        Dim S As String = ToStr(Str)
        Dim i, Num As Integer
        Num = 0
        For i = 0 To S.Length - 1
            If AscW(S.Chars(i)) > 255 Then
                Num += 2
            Else
                Num += 1
            End If
        Next
        Return Num
    End Function
#End Region

#Region "按字节截取"
    ''' <summary>
    ''' 从左边截取不超过 Num 个字节（汉字算 2）的字符串；截到半个汉字时，那个汉字不要。
    ''' </summary>
    Public Shared Function Left(ByVal Str As Object, ByVal Num As Integer) As String
        Dim S As String = ToStr(Str)
        Dim i, Total, CharLen As Integer
        Total = 0
        For i = 0 To S.Length - 1
            If AscW(S.Chars(i)) > 255 Then CharLen = 2 Else CharLen = 1
            If Total + CharLen > Num Then Return S.Substring(0, i)
            Total += CharLen
        Next
        Return S
    End Function
#End Region

#Region "HTML编码"
    ''' <summary>
    ''' 把 &lt; &gt; 和双引号换成实体，使文字不能成为标签，也不能跳出用双引号括起的属性值。
    ''' &amp; 与单引号不动：编码两次结果不变，CheckStr 加倍的单引号也照样留给 SQL。
    ''' Nothing 或 DBNull 得到 ""。
    ''' </summary>
    Public Shared Function HTMLEnCode(ByVal Str As Object) As String
        Dim S As String = ToStr(Str)
        If S = "" Then Return ""
        S = S.Replace("<", "&lt;")
        S = S.Replace(">", "&gt;")
        S = S.Replace("""", "&quot;")
        Return S
    End Function
#End Region

#Region "SQL字符串过滤"
    ''' <summary>
    ''' 使表单值可以放进 SQL 里单引号括起的字符串：单引号加倍。Nothing 或 DBNull 得到 ""。
    ''' </summary>
    Public Shared Function CheckStr(ByVal Str As Object) As String
        Dim S As String = ToStr(Str)
        If S = "" Then Return ""
        Return S.Replace("'", "''")
    End Function
#End Region

#Region "是否为数字"
    ''' <summary>
    ''' 只有非空、全部由 0-9 组成的字符串才是 True；Nothing、""、负号、小数点、空格都为 False。
    ''' </summary>
    Public Shared Function IsNumeric(ByVal Str As Object) As Boolean
        Dim S As String = ToStr(Str)
        If S.Length = 0 Then Return False
        Dim i As Integer
        For i = 0 To S.Length - 1
            If S.Chars(i) < "0"c Or S.Chars(i) > "9"c Then Return False
        Next
        Return True
    End Function
#End Region

#Region "引用脚本文件"
    ''' <summary>
    ''' 引用 Images 目录下的脚本文件，如 JavaScript("Online") 得到
    ''' &lt;script language="javascript" src="Images/Online.js"&gt;&lt;/script&gt;。
    ''' </summary>
    Public Shared Function JavaScript(ByVal FileName As String) As String
        Return "<script language=""javascript"" src=""Images/" & FileName & ".js""></script>" & vbCrLf
    End Function
#End Region

    Private Shared Function ToStr(ByVal Str As Object) As String
        If Str Is Nothing OrElse TypeOf Str Is DBNull Then Return ""
        Return CStr(Str)
    End Function

End Class
End Namespace
