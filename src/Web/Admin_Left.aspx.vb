Imports ObvoTor.Forum.Components

Namespace Web
	Public Class Admin_Left
		Inherits System.Web.UI.Page
        Public BBS As New [Admin_Publics]()

		'注意: 下面的占位符声明是 Web 窗体设计器所必需的。
		'不要删除或移动它。
		Private designerPlaceholderDeclaration As Object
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
            BBS.Dispose()
        End Sub

    End Class
End Namespace
