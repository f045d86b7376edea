Imports System.Text.RegularExpressions

Namespace Model

''' <summary>
''' 页面里不加限定直接调用的函数（Imports ObvoTor.Forum.Model 后可用）。
''' </summary>
Public Module Functions

#Region "HTML编码"
    ''' <summary>
    ''' 同 Text.HTMLEnCode：&lt; &gt; 双引号换成实体，Nothing 得到 ""。
    ''' </summary>
    Public Function HTMLEnCode(ByVal Str As Object) As String
        Return Text.HTMLEnCode(Str)
    End Function
#End Region

#Region "过滤脏话"
    ''' <summary>
    ''' 把 Str 里的每个不良词语换成 ***。BadWords 是后台“论坛环境变量设置”里填的词语列表，
    ''' 词语之间用 | 分隔（也接受英文逗号），前后空格不算，空项跳过；英文不分大小写。
    ''' Str 可以是 HTML：只替换标签以外的文字，标签本身（如 &lt;a href=...&gt;）不动。
    ''' Str 为 Nothing 时得到 ""。
    ''' </summary>
    Public Function ChkBadWords(ByVal Str As Object, ByVal BadWords As Object) As String
        Dim S As String
        If Str Is Nothing OrElse TypeOf Str Is DBNull Then Return ""
        S = CStr(Str)
        If S = "" Then Return ""
        If BadWords Is Nothing OrElse TypeOf BadWords Is DBNull Then Return S
        ' Both | and , separate words, so a bad word can never contain either character; "fool|
        ' ,damn" yields "fool" and "damn" after trimming and dropping the empty item.
        Dim Words() As String = CStr(BadWords).Split(New Char() {"|"c, ","c})
        Dim Pattern As String = ""
        Dim Word As String
        For Each Word In Words
            Word = Word.Trim()
            If Word <> "" Then
                If Pattern <> "" Then Pattern &= "|"
                ' Regex.Escape makes each word match literally. Alternatives are tried in list
                ' order, so with "ab|abc" the text "abc" becomes "***c".
                Pattern &= Regex.Escape(Word)
            End If
        Next
        If Pattern = "" Then Return S
        Dim WordReg As New Regex(Pattern, RegexOptions.IgnoreCase)
        ' 按标签切开：奇数段是标签，偶数段是文字。
        Dim Parts() As String = Regex.Split(S, "(<[^>]*>)")
        Dim Result As New System.Text.StringBuilder(S.Length)
        Dim Part As String
        For Each Part In Parts
            ' A stray "<" with no closing ">" is not split off, so it stays inside a text item and
            ' that text is still filtered.
            If Part.StartsWith("<") And Part.EndsWith(">") Then
                Result.Append(Part)
            Else
                Result.Append(WordReg.Replace(Part, "***"))
            End If
        Next
        Return Result.ToString()
    End Function
#End Region

End Module
End Namespace
