Imports System.Web.UI.Page

Namespace Web
Public Class FAQ
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' One Publics object serves the whole request; Page_Load disposes it and sets it to Nothing
    ''' only after head, body and footer are built, so RHTML must run before that point.
    ''' </summary>
    Dim BBS As New ObvoTor.Forum.Components.Publics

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
        BBS.BoardID = 0
        BBS.Stats = "论坛帮助"
        BBS.Nav()

        ' The page output is this one string, joined in the order head, FAQ body, footer.
        HTML = BBS.Head

        HTML += RHTML()

        HTML += BBS.Footer
        BBS.Dispose()
        BBS = Nothing

    End Sub

    Private Function RHTML() As String
        Dim Temp As String
        ' PageName chooses the template set that ReadTemplate reads from, so it has to be set
        ' before the "论坛帮助" block is read.
        BBS.Template.PageName = "FAQ"
        Temp = BBS.Template.ReadTemplate("论坛帮助")
        Temp = Replace(Temp, "{论坛名称}", BBS.BBSName)
        Temp = Replace(Temp, "{页面名称}", BBS.Stats)

        Return Temp
    End Function
End Class
End Namespace
