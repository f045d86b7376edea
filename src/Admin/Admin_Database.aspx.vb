Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports ObvoTor.Forum.Components
Namespace Admin
	''' <summary>
	''' Admin page that compresses the forum database with a stored procedure and writes a backup
	''' file to a path the admin enters. Every outcome is reported through the BBS helper's success
	''' or error page.
	''' </summary>
	Public Class Admin_Database
		Inherits System.Web.UI.Page
        ''' <summary>
        ''' Shared helper used here for the page header (Head), the admin log (InsertLog) and the
        ''' success and error message pages.
        ''' </summary>
        Public BBS As New [Admin_Publics]()
        Protected WithEvents Label1 As System.Web.UI.WebControls.Label

		'注意: 下面的占位符声明是 Web 窗体设计器所必需的。
		'不要删除或移动它。
		Private designerPlaceholderDeclaration As Object
#Region " Web 窗体设计器生成的代码 "
		'该调用是 Web 窗体设计器所必需的。
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub

		Protected WithEvents Submit1 As System.Web.UI.HtmlControls.HtmlInputButton
		Protected WithEvents Submit3 As System.Web.UI.HtmlControls.HtmlInputButton
		Protected WithEvents txtpath As System.Web.UI.WebControls.TextBox
		'注意: 不要删除或移动下面的 Private Sub Page_Init。 
		'可以使用 Web 窗体设计器修改它。
		'不要使用代码编辑器修改它。
        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            '在此处放置用户代码以初始化页面
            InitializeComponent()
            'CODEGEN: Web 窗体设计器需要此方法调用
        End Sub
#End Region

        ''' <summary>
        ''' Maps the Action query value to the number passed to BBS.Head. Any other value, or none,
        ''' leaves actionid at its default of 0.
        ''' </summary>
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Dim actionid As Integer
            Select Case Request("Action")
                Case "CompressData"
                    actionid = 14
                Case "BackupData"
                    actionid = 15
                Case "RestoreData"
                    actionid = 16
            End Select
            BBS.Head(actionid)
            Dim filefolder As String = "BBS"
            ' Creates the backup folder on each load, so the suggested default path always points
            ' into an existing directory.
            If Directory.Exists("D:/DataBak/" & filefolder) = False Then
                Directory.CreateDirectory("D:/DataBak/" & filefolder)
            End If
            ' The name is filled in only on the first load, so a path the admin edited survives
            ' the postback. The date and time parts are joined without padding or separators, so
            ' month 3 and day 5 give "35".
            If Not IsPostBack Then txtpath.Text = "D:/DataBak/" & filefolder & "/" & Now.Date.Year & Now.Month & Now.Day & Now.Hour & Now.Minute & Now.Second & ".bak"
            ' The client-side confirm returns false when the admin cancels, and that stops the
            ' button from posting back.
            Submit1.Attributes.Add("OnClick", "javascript:return confirm('压缩数据库前请先备份，避免压缩过程出错数据丢失，确定压缩吗？');")
        End Sub
        ''' <summary>
        ''' Returns the text after the first occurrence of bg. For "database=" it returns the whole
        ''' remainder, so the key must be the last one in the string. For example,
        ''' "server=x;database=forum" gives "forum". For any other key, the result is cut at the
        ''' next ";".
        ''' </summary>
        Function cut(ByVal str As String, ByVal bg As String, ByVal ed As String) As String
            ' 功能: 取出字符中两个字符中的内容 

            Dim ss As String
            ' bg 至末尾 
            ss = str.Substring(str.IndexOf(bg) + bg.Length)
            If bg = "database=" Then
                Return ss
            Else
                ss = ss.Substring(0, ss.IndexOf(";"))   '至bg后第一个";"处 
                Return ss
            End If
        End Function

        Private Sub Submit1_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Submit1.ServerClick
            Dim connstr As String = ConfigurationSettings.AppSettings("ConnectionString")
            Dim dataname As String = cut(connstr, "database=", ";")
            Try
                Dim data As New database()
                Dim Parm1(0) As SqlParameter
                Parm1(0) = data.MakeInParam("@DataName", SqlDbType.VarChar, 100, dataname)
                data.RunProc("ZipData", Parm1)
                data = Nothing
                BBS.InsertLog("数据库压缩")
                BBS.SuccMsg = "数据库压缩成功。"
                BBS.BBS_Success()
                BBS.Dispose()
            Catch ex As Exception When Not TypeOf ex Is System.Threading.ThreadAbortException   ' Response.End of the message pages
                ' Every failure except the thread abort shows the same fixed message, and the
                ' exception text is not shown.
                BBS.ErrMsg = "数据库压缩失败，可能数据库正在使用，请稍候再试。"
                BBS.BBS_Error()
                BBS.Dispose()
            End Try
        End Sub
        ''' <summary>
        ''' Backs up to the path in txtpath. An existing file is refused, DbBackup returning False
        ''' is reported as a bad path, and any exception message is shown to the admin.
        ''' </summary>
        Private Sub Submit3_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Submit3.ServerClick
            Dim bak As New BakDatabase()
            Try
                ' If the file already exists, only an alert script is written and the handler
                ' returns, so the page renders again with the path unchanged.
                If File.Exists(txtpath.Text) Then
                    Response.Write("<script lanuguage='javascript'>alert('此备份文件已经存在，请重新命名！');</script>")
                    Exit Sub
                End If
                If bak.DbBackup(txtpath.Text.Trim()) Then
                    BBS.InsertLog("备份数据库，您备份的数据库在服务器上的路径为：" & txtpath.Text.Trim())
                    BBS.SuccMsg = "备份数据库成功，您备份的数据库在服务器上的路径为" & txtpath.Text.Trim()
                    BBS.BBS_Success()
                Else
                    BBS.ErrMsg = "您输入的路径在服务器上可能不存在，备份数据库不成功！"
                    BBS.BBS_Error()
                End If
            Catch ex As Exception When Not TypeOf ex Is System.Threading.ThreadAbortException   ' Response.End of the message pages
                ' The exception text is HTML-encoded before it is placed in the error page.
                BBS.ErrMsg = "备份数据库不成功：" & Server.HtmlEncode(ex.Message)
                BBS.BBS_Error()
            End Try
        End Sub
    End Class
End Namespace
