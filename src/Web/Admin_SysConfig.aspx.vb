' Admin page that loads the forum's system settings into a form and saves edits back. BBS.Head(2)
' runs on every request. On first load, Page_Load copies the first row from BBS.SysConfigData into
' the text boxes and radio buttons. Submit1_ServerClick reads the same controls back and runs one
' parameterized UPDATE on SysConfig. It then removes the "SysConfig" cache key, writes a log entry
' and shows a success message.
Namespace Web
    Public Class Admin_SysConfig
        Inherits System.Web.UI.Page

#Region "Web FormDesigner Generated Code"

        'This call is required by the Web Form Designer.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub
        Protected WithEvents Requiredfieldvalidator1 As System.Web.UI.WebControls.RequiredFieldValidator
        Protected WithEvents BBSName As System.Web.UI.HtmlControls.HtmlInputText
        Protected WithEvents BBSLogo As System.Web.UI.HtmlControls.HtmlInputText
        Protected WithEvents Copyright As System.Web.UI.HtmlControls.HtmlInputText
        Protected WithEvents Radio1 As System.Web.UI.HtmlControls.HtmlInputRadioButton
        Protected WithEvents Radio2 As System.Web.UI.HtmlControls.HtmlInputRadioButton
        Protected WithEvents BadWords As System.Web.UI.HtmlControls.HtmlInputText
        Protected WithEvents Submit1 As System.Web.UI.HtmlControls.HtmlInputButton

        'NOTE: The following placeholder declaration is required by the Web Form Designer.
        'Do not delete or move it.
        Private designerPlaceholderDeclaration As System.Object

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()
        End Sub

#End Region
        Public BBS As New Components.Admin_Publics
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            '在此处放置初始化页的用户代码
            BBS.Head(2)
            ' Fill only on the first GET. Refilling on postback would overwrite the user's edits
            ' before Submit1_ServerClick reads them.
            If Not IsPostBack Then
                Dim ConfigRows() As DataRow
                ConfigRows = BBS.SysConfigData()
                BBSName.Value = ConfigRows(0)("BBSName")
                BBSLogo.Value = ConfigRows(0)("BBSLogo")
                Copyright.Value = ConfigRows(0)("Copyright")
                ' Radio2 means open (IsOpen = 1), and any other stored value checks Radio1. The
                ' submit handler maps back the same way, so a value of 1 or 0 round-trips
                ' unchanged.
                If ConfigRows(0)("IsOpen") = 1 Then
                    Radio2.Checked = True
                Else
                    Radio1.Checked = True
                End If
                BadWords.Value = ConfigRows(0)("BadWords")
            End If
        End Sub

        Private Sub Submit1_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Submit1.ServerClick
            ' Returns without writing when a validator on the page, such as
            ' Requiredfieldvalidator1, has failed.
            If Not IsValid Then Exit Sub
            Dim BBSSql As New Data.SqlDatabase
            Dim IsOpen As Integer
            If Radio2.Checked = True Then
                IsOpen = 1
            Else
                IsOpen = 0
            End If
            ' The statement has no WHERE clause, so the five columns are set on every SysConfig
            ' row. Page_Load reads only row 0.
            Dim SqlStr As String = "Update SysConfig Set BBSName=@BBSName,BBSLogo=@BBSLogo,Copyright=@Copyright,IsOpen=@IsOpen,BadWords=@BadWords"
            BBSSql.ParametersSQL = SqlStr
            BBSSql("@BBSName", SqlDbType.NVarChar) = BBSName.Value
            BBSSql("@BBSLogo", SqlDbType.NVarChar) = BBSLogo.Value
            BBSSql("@Copyright", SqlDbType.NVarChar) = Copyright.Value
            ' The Int parameter is given the text form of the flag, "1" or "0".
            BBSSql("@IsOpen", SqlDbType.Int) = CStr(IsOpen)
            BBSSql("@BadWords", SqlDbType.NText) = BadWords.Value
            BBSSql.ParametersUpdate()
            ' The cache key is removed only after ParametersUpdate has run.
            BBS.Cache.DelCache("SysConfig")
            BBS.InsertLog("论坛环境变量设置成功")
            BBS.SuccMsg = "<li>论坛环境变量设置成功！"
            BBS.BBS_Success()
        End Sub

    End Class
End Namespace
