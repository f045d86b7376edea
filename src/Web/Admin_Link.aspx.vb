Imports ObvoTor.Forum.Components

Namespace Web
	''' <summary>
	''' Admin page for the friend-link list. It renders every link as one editable batch form, saves
	''' that form by deleting all links and inserting them again, adds a single link from the server
	''' controls, and deletes one link by id. Each change clears the "Link" cache entry and writes
	''' to the admin log.
	''' </summary>
	Public Class Admin_Link
		Inherits System.Web.UI.Page
        Public BBS As New [Admin_Publics]()
        ''' <summary>
        ''' Markup built by LinkInfo for the page to output. It is left empty for Action=Add, so
        ''' only the add form is shown.
        ''' </summary>
        Public LinkInfoHTML As String

		'注意: 下面的占位符声明是 Web 窗体设计器所必需的。
		'不要删除或移动它。
		Private designerPlaceholderDeclaration As Object
		Protected WithEvents LinkName As System.Web.UI.HtmlControls.HtmlInputText
		Protected WithEvents LinkURL As System.Web.UI.HtmlControls.HtmlInputText
		Protected WithEvents Logo As System.Web.UI.HtmlControls.HtmlInputText
		Protected WithEvents Introduce As System.Web.UI.HtmlControls.HtmlInputText
		Protected WithEvents Submit1 As System.Web.UI.HtmlControls.HtmlInputButton
#Region " Web 窗体设计器生成的代码 "
		'该调用是 Web 窗体设计器所必需的。
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub

		'注意: 不要删除或移动下面的 Private Sub Page_Init。 
		'可以使用 Web 窗体设计器修改它。
		'不要使用代码编辑器修改它。
        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            '在此处放置用户代码以初始化页面
            InitializeComponent()
            'CODEGEN: Web 窗体设计器需要此方法调用
        End Sub
#End Region

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            '在此处放置用户代码以初始化页面
            BBS.Head(8)
            ' Del and SaveEdit perform their action and end on a message page. Add suppresses the
            ' list, and any other value, including none, renders it.
            Select Case Request("Action")
                Case "Del"
                    DelLink()
                Case "SaveEdit"
                    SaveEdit()
                Case "Add"
                    LinkInfoHTML = ""
                Case Else
                    LinkInfoHTML = LinkInfo()
            End Select
        End Sub
        ''//*************************************************************************************
        ''//函数名称：LinkInfo()
        ''//函数功能：友情连接信息
        ''//*************************************************************************************
        Private Function LinkInfo() As String
            Dim LinkListRe, LinkListReTop, LinkListReBottom, LinkListString As String
            Dim LinkListReV, LinkListReTopV As String
            Dim I As Integer
            ' Opens the table and a form that posts the whole list back with action=SaveEdit.
            LinkListReTopV = "<table width='95%' border='0' cellspacing='1' cellpadding='3' align='center' class='tableBorder'>"
            LinkListReTopV = LinkListReTopV & "<form action='Admin_Link.aspx?action=SaveEdit' method='post'>"
            LinkListReTopV = LinkListReTopV & "<tr>"
            LinkListReTopV = LinkListReTopV & "<th height='22' colspan='4'>友情链接列表批量修改 </th>"
            LinkListReTopV = LinkListReTopV & "</tr>"
            LinkListReTopV = LinkListReTopV & "<tr>"
            LinkListReTopV = LinkListReTopV & "<td height='22' colspan='4' class='forumrowhighlight'><b>注意事项：</b><li>"
            LinkListReTopV = LinkListReTopV & "您可以编辑所有友情链接信息然后一次性提交。</li>"
            LinkListReTopV = LinkListReTopV & "<li>其中序号部分可以按照您的需要修改，不能有重复。</li>"
            LinkListReTopV = LinkListReTopV & "<li>其他内容尽量避免使用引号，以免破坏页面代码执行。</li>"
            LinkListReTopV = LinkListReTopV & "</td>"
            LinkListReTopV = LinkListReTopV & "</tr>"

            ' Row template for one link. {变量} becomes the row index, so the fields post as
            ' LinkName0, LinkURL1 and so on. Every id input shares the name 'id', so the browser
            ' posts all ids as one comma-separated value in document order.
            LinkListReV = "<tr align='left'>"
            LinkListReV = LinkListReV & "<td height='21' class='forumrow'><b>序号：</b>"
            LinkListReV = LinkListReV & "<input type='text' name='id' size='4' value='{$ID}'></td>"
            LinkListReV = LinkListReV & "<td class='forumrow'><b>名称：</b><input type='text' name='LinkName{变量}' size='30' value='{$LinkName}'></td>"
            LinkListReV = LinkListReV & " <td class='forumrow'><b>URL：</b> "
            LinkListReV = LinkListReV & "<input type='text' name='LinkURL{变量}' size='35' value='{$LinkURL}' /></td>"
            LinkListReV = LinkListReV & "<td class='forumrow' align=center><a href='Admin_Link.aspx?Action=Del&id={$ID}'>删除</a></td>"
            LinkListReV = LinkListReV & "</tr>"

            LinkListReV = LinkListReV & "<tr>"
            LinkListReV = LinkListReV & " <td class='forumrow'>&nbsp;</td>"
            ' The field name 'logo' is lowercase, but SaveEdit still finds it as "Logo" & I,
            ' because form keys are matched without regard to case.
            LinkListReV = LinkListReV & "	<td class='forumrow'><b>logo：</b><input type='text' name='logo{变量}' size='30' value='{$Logo}'></td>"
            LinkListReV = LinkListReV & "<td class='forumrow' colspan='4'><b>简介：</b><input type='text' name='Introduce{变量}' size='35' value='{$Introduce}'></td>"
            LinkListReV = LinkListReV & "</tr>"

            ' The bottom row with the submit button is appended only when at least one link
            ' exists.
            LinkListReBottom = "<tr>"
            LinkListReBottom = LinkListReBottom & "<th height='1' colspan='4'>"
            LinkListReBottom = LinkListReBottom & "</th>"
            LinkListReBottom = LinkListReBottom & "</tr>"
            LinkListReBottom = LinkListReBottom & "<tr>"
            LinkListReBottom = LinkListReBottom & "	<td height='25' colspan='4' align='center'>"
            LinkListReBottom = LinkListReBottom & "	<input type='submit' name='Submit' value='批量更新'></td>"
            LinkListReBottom = LinkListReBottom & "</tr>"

            LinkListRe = "</form></table><br>"

            Dim trs() As DataRow
            ' Columns are read by position: 0 id, 1 name, 2 URL, 3 logo, 4 introduction.
            trs = BBS.[Admin_Link]()
            If trs.Length = 0 Then
                LinkListString = "<tr><td height=""25"" colspan=4 align=""center"" class=forumrowhighlight>尚未添加友情论坛</td></tr>"
            Else
                For I = 0 To trs.Length - 1
                    Dim tmp As String
                    tmp = Replace(LinkListReV, "{变量}", I)
                    tmp = Replace(tmp, "{$ID}", trs(I)(0))
                    ' Text values are HTML-encoded before they go into the quoted value
                    ' attributes. The id is inserted as it stands.
                    tmp = Replace(tmp, "{$LinkName}", Server.HtmlEncode(trs(I)(1)))
                    tmp = Replace(tmp, "{$LinkURL}", Server.HtmlEncode(trs(I)(2)))
                    tmp = Replace(tmp, "{$Logo}", Server.HtmlEncode(trs(I)(3)))
                    tmp = Replace(tmp, "{$Introduce}", Server.HtmlEncode(trs(I)(4)))
                    LinkListString = LinkListString & tmp
                Next
                LinkListString = LinkListString & LinkListReBottom
            End If

            LinkInfo = LinkListReTopV & LinkListString & LinkListRe
        End Function

        ''//*************************************************************************************
        ''//函数名称：SaveEdit()
        ''//函数功能：保存编辑
        ''//*************************************************************************************
        Private Sub SaveEdit()
            ' Validates the posted ids, then replaces the entire link table with the posted rows
            ' and clears the cache.
            Dim I As Integer
            Dim ErrMsg As String
            Dim ErrBoo As Boolean = False
            '判断序号是否重复
            Dim ID As String = Replace(Request.Form("ID"), " ", "")
            ' Wrapping the list in commas lets each id match only as a whole token. For example,
            ' ",3,1,2," contains ",1," but not ",12,".
            Dim DelimitedIDs As String = "," & ID & ","
            Dim IDs() As String = Split(ID, ",")
            Dim DelimitedID As String
            For I = 0 To IDs.Length - 1
                If Not Forum.Model.Text.IsNumeric(IDs(I)) Then
                    ErrMsg = "序号只能是数字：" & Server.HtmlEncode(IDs(I)) & ",请返回仔细检查。"
                    ErrBoo = True
                    Exit For
                End If
                DelimitedID = "," & IDs(I) & ","
                If InStr(DelimitedIDs, DelimitedID) > 0 Then
                    ' The second search starts at the trailing comma of the first match, so an
                    ' adjacent repeat still matches. For example, in ",3,1,3," the first ",3," is
                    ' at 1, the search restarts at 1 + 3 - 1 = 3, and it finds ",3," at 5, which
                    ' is a duplicate.
                    If InStr(Len(DelimitedID) - 1 + InStr(DelimitedIDs, DelimitedID), DelimitedIDs, DelimitedID) > 0 Then
                        ErrMsg = "发现相同的序号：" & IDs(I) & ",请返回仔细检查。"
                        ErrBoo = True
                        Exit For
                    End If
                End If
            Next
            If ErrBoo = True Then
                BBS.ErrMsg = ErrMsg
                BBS.BBS_Error()
            End If
            ' All existing links are deleted first. Each posted id is then inserted with the
            ' fields of the same index, so the new ids come from the edited 序号 boxes.
            BBS.Admin_Link_Del()
            For I = 0 To IDs.Length - 1

                Dim strLinkName As String = Request.Form("LinkName" & I)
                Dim strLinkURL As String = Request.Form("LinkURL" & I)
                Dim strLogo As String = Request.Form("Logo" & I)
                ' Request checks the query string as well as the form, unlike the Request.Form
                ' calls above.
                Dim strIntroduce As String = Request("Introduce" & I)
                BBS.Admin_Link_Insert(CInt(IDs(I)), strLinkName, strLinkURL, strLogo, strIntroduce)
            Next
            ' Removes the cached link list so that later reads load the updated rows.
            BBS.Cache.DelCache("Link")
            BBS.InsertLog("批量更新友情连接")
            BBS.SuccMsg = "友情连接批量更新成功"
            BBS.BBS_Success()
        End Sub

        ''//*************************************************************************************
        ''//函数名称：Submit1_ServerClick()
        ''//函数功能：添加友情连接
        ''//*************************************************************************************
        Private Sub Submit1_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Submit1.ServerClick
            ' All four fields are required before the link is added.
            If LinkName.Value = "" Or LinkURL.Value = "" Or Logo.Value = "" Or Introduce.Value = "" Then
                BBS.ErrMsg = "请输入完整友情连接信息。"
                BBS.BBS_Error()
            End If
            BBS.Admin_Link_Add(LinkName.Value, LinkURL.Value, Logo.Value, Introduce.Value)
            BBS.Cache.DelCache("Link")
            BBS.InsertLog("添加友情连接，站名为：" & LinkName.Value)
            BBS.SuccMsg = "更新成功，请继续其他操作。"
            BBS.BBS_Success()
        End Sub

        ''//*************************************************************************************
        ''//函数名称：DelLink()
        ''//函数功能：删除友情连接
        ''//*************************************************************************************
        Private Sub DelLink()
            ' The id comes from the delete link that LinkInfo builds. CInt throws if the value is
            ' not numeric.
            Dim ID As String = Request.QueryString("ID")
            BBS.Admin_Link_Del(CInt(ID))
            BBS.Cache.DelCache("Link")
            BBS.InsertLog("删除友情连接，原编号为" & ID)
            ' The message starts with "<li>", so the message page is expected to output it as
            ' markup.
            BBS.SuccMsg = "<li>删除成功，请继续其他操作。"
            BBS.BBS_Success()
        End Sub

    End Class
End Namespace
