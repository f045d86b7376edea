' Loads a template text from a column of the Template table, picked by TemplateID, keeps it in an
' AppCache entry, and extracts or rewrites the sections marked [Name]...[/Name] inside it. Set
' TemplateID and ReloadTime before PageName, because OpenFile uses both for the cache key and the
' query. ReadTemplate and EditTempLate then work on TemplateContent through IsFound and GetStr.
' Brackets inside section bodies are stored as {LFG}/{RFG}, so they are not taken for tags. Each
' error writes a message and ends the response.
Namespace Model

Public Class Template

#Region "模板内容"
    Public TemplateContent As String
#End Region

#Region "设置模板标识"
    Public TemplateID As Integer
#End Region

#Region "模板文件效期每隔多少秒后重载"
    ''' <summary>
    ''' Seconds handed to the cache as its reload time; it is read only when OpenFile runs.
    ''' </summary>
    Public ReloadTime As Integer = 200
#End Region

#Region "设置模板内容"
    Public WriteOnly Property PageName() As String
        Set(ByVal Value As String)
            OpenFile(Value)
        End Set
    End Property
#End Region

#Region "设置模版名称"
    Private TmName As String
    Public WriteOnly Property Name() As String
        Set(ByVal Value As String)
            TmName = Value
        End Set
    End Property
#End Region

    Dim Cache As New AppCache

    Public Sub OpenFile(ByVal PageTName As String)
        '先从缓存读起
        Cache.Name = "Template_" & PageTName & "_" & TemplateID
        Cache.Reloadtime = ReloadTime
        If Not Cache.ObjIsEmpty Then
            TemplateContent = Cache.Value
        Else
            Dim dao As New Data.SqlDatabase
            Dim sdr As SqlClient.SqlDataReader
            ' The column name is bracketed with any ] doubled, so PageTName names one column of
            ' the row whose ID equals TemplateID.
            sdr = dao.ExecuteReader("Select Top 1 [" & Replace(PageTName, "]", "]]") & "] From Template Where ID=" & TemplateID)
            If sdr.Read Then
                TemplateContent = sdr(0)
                Cache.Value = sdr(0)
            Else
                ShowMsg("1没有模版或已被删除了！<br><A HREF=Cookies.asp?TempID=0>请点这里更新您的Cookies</A>")
                dao.Dispose()
                ' Response.End stops the request here, so callers never go on with an unset
                ' TemplateContent.
                StopWrite()
            End If
            dao.Dispose()
        End If
    End Sub

    '读取模版内容
    Public Function ReadTemplate(ByVal TempName As String) As String
        ' IsFound only checks that both tags occur somewhere; StopWrite ends the response, so
        ' GetStr runs only when they do.
        If Not IsFound(TempName) Then
            ShowMsg("模版不存在")
            StopWrite()
        End If
        Return WriteReplace(GetStr(TempName))
    End Function
    Public Function ReadTemplate() As String
        If Not IsFound(TmName) Then
            ShowMsg("模版不存在")
            StopWrite()
        End If
        Return WriteReplace(GetStr(TmName))
    End Function

    Public Function EditTempLate(ByVal TempName, ByVal FileContent)
        If Not IsFound(TempName) Then
            ShowMsg("模版不存在")
            StopWrite()
        End If
        Dim Str
        Str = GetStr(TempName)
        ' Gives back the whole template with this section's body replaced by escaped content
        ' between CRLFs; TemplateContent itself is not changed.
        Str = Replace(TemplateContent, "[" & TempName & "]" & Str & "[/" & TempName & "]", "[" & TempName & "]" & vbCrLf & SaveReplace(FileContent) & vbCrLf & "[/" & TempName & "]")
        Cache.DelCache("Template")
        Return Str
    End Function

    Private Function GetStr(ByVal TempName As String) As String
        Dim OpenTag, CloseTag, A, B, Temp
        OpenTag = "[" & TempName & "]"
        CloseTag = "[/" & TempName & "]"
        A = InStr(TemplateContent, OpenTag)
        B = InStr(A + Len(OpenTag), TemplateContent, CloseTag)
        Try
            ' Example: for "x[Head]abc[/Head]", A=2, the body starts at 8, B=11, and the length
            ' 11-2-6=3 yields "abc".
            Temp = Mid(TemplateContent, A + Len(OpenTag), (B - A) - Len(OpenTag))
        Catch
            ShowMsg("在处理[" & TempName & "]模版时出错")
            StopWrite()
        End Try
        Return Temp
    End Function

    Private Function IsFound(ByVal TempName As String) As Boolean
        Dim Temp As Boolean = False
        If InStr(TemplateContent, "[" & TempName & "]") > 0 And InStr(TemplateContent, "[/" & TempName & "]") > 0 Then
            Temp = True
        End If
        IsFound = Temp
    End Function

    Private Function WriteReplace(ByVal Str As String) As String
        Str = Replace(Str, "{LFG}", "[")
        Str = Replace(Str, "{RFG}", "]")
        Return Str
    End Function

    Private Function SaveReplace(ByVal Str As String) As String
        ' Reverses WriteReplace before content is stored, so brackets typed by a user can never
        ' form section tags.
        Str = Replace(Str, "[", "{LFG}")
        Str = Replace(Str, "]", "{RFG}")
        Return Str
    End Function

    Private Sub ShowMsg(ByVal Msg As String)
        System.Web.HttpContext.Current.Response.Write("<br><font style='font-size:12px;color:blue'>" & Msg & "</font>")
    End Sub

    Private Sub StopWrite()
        System.Web.HttpContext.Current.Response.Write("<br><font style='font-size:12px;color:red'>程序被终止</font><br><a href='javascript:history.go(-1);' style='font-size:12px'>返回上一页</a>")
        System.Web.HttpContext.Current.Response.End()
    End Sub

End Class
End Namespace
