Namespace Web
    ''' <summary>
    ''' Admin sign-in: checks the name and password against table Admin and puts IsAdmin,
    ''' AdminName and Authority into the session that Admin_Publics.Check reads.
    ''' </summary>
    Public Class admin_login
        Inherits System.Web.UI.Page

#Region "Web 窗体设计器生成的代码"

        '该调用是 Web 窗体设计器所必需的。
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub
        Protected WithEvents AdminName As System.Web.UI.HtmlControls.HtmlInputText
        Protected WithEvents Password As System.Web.UI.HtmlControls.HtmlInputPassword
        Protected WithEvents Submit1 As System.Web.UI.HtmlControls.HtmlInputButton
        Protected WithEvents ErrMsg As System.Web.UI.WebControls.Label

        '注意: 以下占位符声明是 Web 窗体设计器所必需的。
        '不要删除或移动它。
        Private designerPlaceholderDeclaration As System.Object

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: 此方法调用是 Web 窗体设计器所必需的
            '不要使用代码编辑器修改它。
            InitializeComponent()
        End Sub

#End Region

        Private Sub Submit1_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Submit1.ServerClick
            ' Only the name is trimmed; the password is hashed exactly as typed, spaces included.
            Dim Name As String = Trim(AdminName.Value)
            If Name = "" Or Password.Value = "" Then
                ErrMsg.Text = "请输入用户名和密码。"
                Exit Sub
            End If

            Dim md5 As New Model.MD5
            md5.Length = 32
            ' For this lookup to find the row, the Password column must hold the 32-character
            ' lowercase hex MD5 of the UTF-8 password.
            Dim PassMD5 As String = md5.HEXMD5(Password.Value)

            '按用户名和密码查找管理员
            Dim BBSSql As New Data.SqlDatabase
            ' The name and the hash reach the query as @AdminName and @Password rather than being
            ' pasted into the SQL text.
            BBSSql("@AdminName", SqlDbType.NVarChar) = Name
            BBSSql("@Password", SqlDbType.NVarChar) = PassMD5
            Dim Table As DataTable = BBSSql.ExecuteTable("Select AdminName,Authority From [Admin] Where AdminName=@AdminName And Password=@Password")
            ' The DataTable is already filled, so it stays usable after BBSSql is disposed.
            BBSSql.Dispose()

            If Table.Rows.Count = 0 Then
                ErrMsg.Text = "用户名或密码错误，请重新输入。"
                Exit Sub
            End If

            ' If several rows match, the first one is taken.
            Dim Row As DataRow = Table.Rows(0)
            Session("IsAdmin") = True
            Session("AdminName") = CStr(Row("AdminName"))
            ' A NULL Authority is stored as "" rather than DBNull.
            Session("Authority") = IIf(IsDBNull(Row("Authority")), "", Row("Authority"))

            ' Redirect ends this response, so nothing after it runs.
            Response.Redirect("Admin_Index.aspx")
        End Sub

    End Class
End Namespace
