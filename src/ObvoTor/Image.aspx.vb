Imports ObvoTor.Forum
Imports System
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls


Namespace Global.ObvoTor
    ''' <summary>
    ''' Each request to this page creates a fresh ValidateCode and calls its DrawImage from the load
    ''' handler; this class builds no page output of its own.
    ''' </summary>
    Public Class Image_1
        Inherits System.Web.UI.Page

#Region "Web 窗体设计器生成的代码"
        '该调用是 Web 窗体设计器所必需的。
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub

        '注意: 以下占位符声明是 Web 窗体设计器所必需的。
        '不要删除或移动它。
        Private designerPlaceholderDeclaration As System.Object

        ''' <summary>
        ''' InitializeComponent is empty, so the Init handler does no setup beyond calling it.
        ''' </summary>
        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            '在此处放置使用代码以初始化页
            InitializeComponent()
        End Sub

#End Region

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            '在此处放置使用代码以初始化页面
            Dim ValidateCode As New ValidateCode
            ' Whatever the response carries comes from DrawImage; nothing is written to it before
            ' or after that call.
            ValidateCode.DrawImage()
        End Sub

    End Class
End Namespace
