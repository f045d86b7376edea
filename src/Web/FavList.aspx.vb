Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports ObvoTor.Forum.Model

Namespace Web
Public Class FavList
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shared by every method in the class for the whole request; Del disposes it before
    ''' redirecting, and Page_Load disposes it otherwise.
    ''' </summary>
    Dim BBS As New Components.Publics
    Public HTML As String

#Region "Web 窗体设计器生成的代码"
    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置使用代码以初始化页
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置使用代码以初始化页面
        BBS.Stats = "用户控制面版"
        ' Action is also written into the {动作名称} placeholder by Main.
        BBS.Action = "收藏夹"
        BBS.Nav()

        HTML = BBS.Head

        HTML += RHTML()

        HTML += BBS.Footer
        BBS.Dispose()
        BBS = Nothing
    End Sub

    ''' <summary>
    ''' A visitor who is not logged in gets error 9. After that the query-string Action picks the
    ''' branch: "Add" adds one favourite, "Del" deletes posted ones, and any other value, including
    ''' none, lists the user's favourites.
    ''' </summary>
    Private Function RHTML() As String
        If BBS.FoundUser = False Then
            BBS.GoToErr(9)
        End If
        Dim Action As String
        Action = Request.QueryString("Action")
        Select Case Action
            Case "Add"
                Return AddFav()
            Case "Del"
                Del()
            Case Else
                Return Main()
        End Select
    End Function

    Private Function AddFav() As String
        ' The favourite needs a numeric thread ID from the query string and a non-zero BoardID;
        ' BoardID comes from BBS and is not set on this page.
        If Text.IsNumeric(Request.QueryString("ID")) = False Or BBS.BoardID = 0 Then
            BBS.GoToErr(1)
        End If
        Dim ID As Integer
        ID = CInt(Request.QueryString("ID"))
        ' A FavListAdd result of 1 raises error 67, which is the "do not favourite the same post
        ' twice" text in _Error. A result of 2 raises error 5. Any other value falls through to
        ' the success message.
        Select Case BBS.FavListAdd(BBS.MemberName, BBS.BoardID, ID)
            Case 1
                BBS.GoToErr(67)
            Case 2
                BBS.GoToErr(5)
        End Select


        Dim Temp1 As String
        Dim Temp2 As String
        ' PageName is switched before each ReadTemplate call: the outer prompt frame is read from
        ' Main and the inner text from FavList.
        BBS.Template.PageName = "Main"
        Temp1 = BBS.Template.ReadTemplate("提示信息")

        BBS.Template.PageName = "FavList"
        Temp2 = BBS.Template.ReadTemplate("提示信息")

        ' The FavList prompt is nested inside the generic Main frame through {提示内容}, and then the
        ' forum name and page name are filled in.
        Temp1 = Replace(Temp1, "{提示内容}", Temp2)
        Temp1 = Replace(Temp1, "{论坛名称}", BBS.BBSName)
        Temp1 = Replace(Temp1, "{页面名称}", BBS.Stats)
        Return Temp1
    End Function

    ''' <summary>
    ''' A posted request is required, and the posted ID field may hold several favourite IDs
    ''' separated by commas.
    ''' </summary>
    Private Sub Del()
        If Not BBS.ChkPost Then
            BBS.GoToErr(4)
        End If
        Dim ID As String
        Dim UserName As String
        Dim FavCount As Integer
        Dim OwnedID As String
        Dim FavID As String
        Dim MyDataRow() As DataRow
        Dim i As Integer
        ' Quotes and spaces are stripped from the ID list, so a posted "3, 7" becomes "3,7". A
        ' field that is empty after this raises error 1.
        ID = Replace(Replace(Request.Form("ID"), "'", ""), " ", "")
        If ID = "" Then
            BBS.GoToErr(1)
        End If

        ' The same three character sequences are stripped from the member name before it reaches
        ' the favourite queries, as in Main.
        UserName = Replace(BBS.MemberName, "'", "")
        UserName = Replace(UserName, "--", "")
        UserName = Replace(UserName, ";", "")

        OwnedID = ""
        ' All of the user's favourites are fetched as one page (page 1, page size equal to the
        ' count). Only submitted IDs that match column 0 of those rows are kept. For example, a
        ' post of "3,7,9" from a user who owns 3 and 9 gives OwnedID "3,9".
        FavCount = BBS.FavListCount(UserName)
        If FavCount > 0 Then
            MyDataRow = BBS.FavListData(UserName, 1, FavCount)
            For Each FavID In Split(ID, ",")
                For i = 0 To MyDataRow.Length - 1
                    If FavID = CStr(MyDataRow(i).Item(0)) Then
                        If OwnedID <> "" Then
                            OwnedID += ","
                        End If
                        OwnedID += FavID
                        Exit For
                    End If
                Next
            Next
        End If
        ' If nothing matched, error 1 is raised; this includes the case where the user has no
        ' favourites at all.
        If OwnedID = "" Then
            BBS.GoToErr(1)
        End If
        BBS.FavListDel(OwnedID)
        BBS.Dispose()
        ' Once the owned IDs are deleted, the browser is sent back to the list.
        Response.Redirect("FavList.aspx")
    End Sub

    ''' <summary>
    ''' Builds the control-panel favourites list. The navigation bar comes from the Main set, and
    ''' the list and row templates come from FavList.
    ''' </summary>
    Private Function Main() As String
        Dim TempStr As String
        Dim UserName As String
        Dim FavCount As Integer
        Dim Temp As String
        Dim TempModel As String
        Dim RowModel As String
        Dim NavBar As String
        Dim MyDataRow() As DataRow
        Dim i As Integer

        UserName = Replace(BBS.MemberName, "'", "")
        UserName = Replace(UserName, "--", "")
        UserName = Replace(UserName, ";", "")


        BBS.Template.PageName = "Main"
        NavBar = BBS.Template.ReadTemplate("控制面版导航")
        BBS.Template.PageName = "FavList"
        TempModel = BBS.Template.ReadTemplate("收藏夹列表")
        RowModel = BBS.Template.ReadTemplate("循环收藏夹列表")
        TempModel = Replace(TempModel, "{控制面版导航}", NavBar)
        TempModel = Replace(TempModel, "{论坛名称}", BBS.BBSName)
        TempModel = Replace(TempModel, "{页面名称}", BBS.Stats)
        TempModel = Replace(TempModel, "{动作名称}", BBS.Action)

        '''''''-----------生成循环收藏夹列表部分 开始-------------''''''''
        Dim Page As String
        ' A Page value that is missing or not numeric falls back to page 1.
        Page = Request.QueryString("Page")
        If Text.IsNumeric(Page) Then
            BBS.Pages.PageIndex = CInt(Page)
        Else
            BBS.Pages.PageIndex = 1
        End If
        ' Twenty rows go on each page. The total count is given to the pager before FavListData
        ' fetches the requested page.
        BBS.Pages.PageSize = 20
        BBS.Pages.PageJs = "Pages"
        FavCount = BBS.FavListCount(UserName)
        BBS.Pages.RecordCount = FavCount
        MyDataRow = BBS.FavListData(UserName, BBS.Pages.PageIndex, BBS.Pages.PageSize)
        ' When there are no favourites, or the requested page returns no rows, no rows are built.
        If FavCount <= 0 Or MyDataRow.Length = 0 Then
        Else
            For i = 0 To MyDataRow.Length - 1
                ' Column order in each row: 0 favourite ID, 1 title, 2 board ID, 3 post ID, 4
                ' time.
                Temp = Replace(RowModel, "{贴子标题}", MyDataRow(i).Item(1))
                Temp = Replace(Temp, "{版块ID}", MyDataRow(i).Item(2))
                Temp = Replace(Temp, "{贴子ID}", MyDataRow(i).Item(3))
                Temp = Replace(Temp, "{收藏ID}", MyDataRow(i).Item(0))
                Temp = Replace(Temp, "{时间}", MyDataRow(i).Item(4))
                TempStr += Temp
            Next
        End If
        '''''''-----------生成循环收藏夹列表部分 结束-------------''''''''

        Dim Pages As String
        Pages = ""
        ' Pager links are rendered only when the user has at least one favourite.
        If FavCount > 0 Then
            Pages = BBS.Pages.ShowPage
        End If
        TempModel = Replace(TempModel, "{循环收藏夹列表}", TempStr)
        TempModel = Replace(TempModel, "{翻页}", Pages)

        Return TempModel
    End Function
End Class
End Namespace
