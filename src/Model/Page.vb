Imports System.Web

Namespace Model

''' <summary>
''' 分页条。页面先设 PageIndex、PageSize、RecordCount、Other，再用 ShowPage() 取得翻页的 HTML。
''' 链接写成 "?Page=n&amp;" &amp; Other，即指向当前页面本身。
''' </summary>
Public Class Page

#Region "当前页码"
    Public PageIndex As Integer = 1
#End Region

#Region "每页记录数"
    Public PageSize As Integer = 20
#End Region

#Region "总记录数"
    ''' <summary>
    ''' 总记录数。各页只在它大于 0 时才调 ShowPage()。
    ''' </summary>
    Public RecordCount As Integer = 0
#End Region

#Region "附加的查询字符串"
    ''' <summary>
    ''' 链接里 Page 参数之后的查询字符串，如 "BoardID=3&amp;Type=Digest"（不带开头的 ? 或 &amp;）。
    ''' 从没设过（Nothing）时，沿用当前请求的查询字符串（去掉 Page）。
    ''' </summary>
    Public Other As String
#End Region

#Region "跳转框名称"
    ''' <summary>
    ''' 页码跳转输入框的名称前缀（页面设为 "Pages"），输入框的 id 为 PageJs &amp; "_Go"。
    ''' </summary>
    Public PageJs As String = "Pages"
#End Region

    Public Function ShowPage() As String
        Dim Query As String = GetOther()
        Dim Size As Integer = PageSize
        ' A page size below 1 falls back to 20, so the division below never divides by zero.
        If Size < 1 Then Size = 20
        Dim Current As Integer = PageIndex
        If Current < 1 Then Current = 1
        Dim Str As New System.Text.StringBuilder()
        Dim i, StartNum, EndNum As Integer

        ' Rounds up: 45 records at 20 per page give (45 + 19) \ 20 = 3 pages. 0 records give 0
        ' pages, and the next line then pulls Current down to 0, so the bar shows page 0 of 0 with
        ' no page links.
        Dim Count As Integer = (RecordCount + Size - 1) \ Size
        If Current > Count Then Current = Count

        Str.Append("共 <b>" & RecordCount & "</b> 条记录&nbsp;")
        Str.Append("每页 <b>" & Size & "</b> 条&nbsp;")
        Str.Append("第 <b>" & Current & "</b>/<b>" & Count & "</b> 页&nbsp;&nbsp;")

        Str.Append(FirstPrev(Current, Query))

        ' 当前页前后各显示几个页码，一共最多 10 个。
        StartNum = Current - 4
        If StartNum < 1 Then StartNum = 1
        ' Worked window: Current 7 of 20 shows 3..12. Current 18 of 20 first gives 14..23, which
        ' is cut to end at 20 and shifted back to 11..20. With only 5 pages it shows 1..5.
        EndNum = StartNum + 9
        If EndNum > Count Then
            EndNum = Count
            StartNum = EndNum - 9
            If StartNum < 1 Then StartNum = 1
        End If
        If StartNum > 1 Then Str.Append("...&nbsp;")
        For i = StartNum To EndNum
            If i = Current Then
                Str.Append("<font color=red><b>" & i & "</b></font>&nbsp;")
            Else
                Str.Append(PageLink(i, CStr(i), Query) & "&nbsp;")
            End If
        Next
        If EndNum < Count Then Str.Append("...&nbsp;")

        If Current < Count Then
            Str.Append("[" & PageLink(Current + 1, "下一页", Query) & "]&nbsp;")
            Str.Append("[" & PageLink(Count, "尾页", Query) & "]")
        Else
            Str.Append("[下一页]&nbsp;[尾页]")
        End If

        If Count > 1 Then
            Dim BoxID As String = PageJs
            If BoxID = "" Then BoxID = "Pages"
            BoxID = BoxID & "_Go"
            ' The script reads the box, accepts only digits, and goes to ?Page=n plus the same
            ' query tail as the links. Return false keeps the button and the Enter key from doing
            ' anything more. A number past the last page is not refused here; ShowPage only clamps
            ' the number it displays.
            Dim Script As String = "var n=document.getElementById(" & JsString(BoxID) & ").value;" & _
                "if(/^[0-9]+$/.test(n)){location.href='?Page='+n" & JsTail(Query) & ";}return false;"
            ' The script is escaped twice. JsString first escapes it for JavaScript strings, then
            ' HtmlAttributeEncode escapes it because it sits inside a double-quoted attribute; the
            ' browser undoes the HTML layer before running it.
            Str.Append("&nbsp;&nbsp;转到第 <input type=""text"" id=""" & HttpUtility.HtmlAttributeEncode(BoxID) & """ size=""3"" value=""" & Current & """" & _
                " onkeydown=""if(event.keyCode==13){" & HttpUtility.HtmlAttributeEncode(Script) & "}""> 页 " & _
                "<input type=""button"" value=""GO"" onclick=""" & HttpUtility.HtmlAttributeEncode(Script) & """>")
        End If
        Return Str.ToString()
    End Function

    ' 首页、上一页（在第一页时不是链接）。
    Private Function FirstPrev(ByVal Current As Integer, ByVal Query As String) As String
        If Current > 1 Then Return "[" & PageLink(1, "首页", Query) & "]&nbsp;[" & PageLink(Current - 1, "上一页", Query) & "]&nbsp;"
        Return "[首页]&nbsp;[上一页]&nbsp;"
    End Function

    ' 一个页码链接。
    Private Function PageLink(ByVal Num As Integer, ByVal Caption As String, ByVal Query As String) As String
        Dim Url As String = "?Page=" & Num
        If Query <> "" Then Url &= "&" & Query
        Return "<a href=""" & HttpUtility.HtmlAttributeEncode(Url) & """>" & Caption & "</a>"
    End Function

    ' 跳转脚本里接在页码后的部分：+'&Other'。
    Private Function JsTail(ByVal Query As String) As String
        If Query = "" Then Return ""
        ' Example: Query "BoardID=3" gives +'&BoardID=3', which the script appends after the typed
        ' page number.
        Return "+" & JsString("&" & Query)
    End Function

    ' 写成 JavaScript 单引号字符串。
    Private Function JsString(ByVal S As String) As String
        ' Backslashes are doubled first so that the backslashes added by the later replacements
        ' are not doubled again. < and > become \x3c and \x3e so the string cannot close an
        ' enclosing tag.
        S = S.Replace("\", "\\").Replace("'", "\'").Replace("<", "\x3c").Replace(">", "\x3e")
        S = S.Replace(vbCr, "\r").Replace(vbLf, "\n")
        Return "'" & S & "'"
    End Function

    ' Other 去掉开头的 ? 和 &amp;；没设过时取当前请求的查询字符串（Page 除外）。
    Private Function GetOther() As String
        Dim Query As String = Other
        ' Only Nothing makes this read the request; an Other of "" means no extra query at all.
        If Query Is Nothing Then
            Query = ""
            Dim Context As HttpContext = HttpContext.Current
            If Not Context Is Nothing Then
                Dim Qs As System.Collections.Specialized.NameValueCollection = Context.Request.QueryString
                Dim Key As String
                Dim Value As String
                For Each Key In Qs.AllKeys
                    ' Page is dropped in any letter case. A key of Nothing comes from an item
                    ' written without = (as in ?abc), and it is written back as a bare value.
                    If Key Is Nothing OrElse String.Compare(Key, "Page", True) <> 0 Then
                        For Each Value In Qs.GetValues(Key)
                            If Query <> "" Then Query &= "&"
                            If Key Is Nothing Then
                                Query &= HttpUtility.UrlEncode(Value)
                            Else
                                ' Values come decoded from QueryString and are encoded again, so
                                ' ?BoardID=3&Page=2&Type=a%20b yields BoardID=3&Type=a+b. A key
                                ' repeated in the request yields one pair per value.
                                Query &= HttpUtility.UrlEncode(Key) & "=" & HttpUtility.UrlEncode(Value)
                            End If
                        Next
                    End If
                Next
            End If
        End If
        ' Strips every leading ? and & character, so "?&BoardID=3" becomes "BoardID=3".
        Query = Query.TrimStart("?"c, "&"c)
        Return Query
    End Function

End Class
End Namespace
