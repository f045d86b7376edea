Imports ObvoTor.Forum
Imports System.IO


Namespace Global.ObvoTor
''' <summary>
''' Saves one posted file under UploadFiles, in a folder for each year and month, under a
''' timestamp-plus-random name that keeps the file's lowercased extension. The drop-down's selected
''' index picks which extensions are accepted. Each branch checks the extension, refuses to
''' overwrite an existing file, then calls SaveAs. Every outcome is reported by writing a small
''' script into the response, usually an alert box. A saved image also gets an [IMG] tag with its
''' path appended to the Content field of the parent window's form.
''' </summary>
Public Class UploadFiles
    Inherits System.Web.UI.Page
    Protected WithEvents bntimgFtp As System.Web.UI.WebControls.Button
    Protected WithEvents File1 As System.Web.UI.HtmlControls.HtmlInputFile
    Protected WithEvents DropDownList1 As System.Web.UI.WebControls.DropDownList

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
    End Sub

    Private Sub bntimgFtp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntimgFtp.Click
        ' The name joins the year, month, day, hour, minute and second without padding, then adds
        ' a non-negative random integer. Month 1 with day 11 and month 11 with day 1 both give
        ' "111", so uniqueness rests on the random suffix and the existence checks below.
        Dim rndid As New Random
        Dim newFileName As String = _
        DateTime.Now.Year & DateTime.Now.Month & _
        DateTime.Now.Day & Trim(Now.Hour) & _
        Trim(Now.Minute) & Trim(Now.Second) & _
        rndid.Next
        Dim newdir As String
        Dim fileExtend As String
        Dim OldPath As String
        ' The folder name is the year, a hyphen and the unpadded month, so month 3 yields a folder
        ' ending in "-3".
        newdir = Now.Year & "-" & Now.Month
        ' The folder is created on every click, before the method checks whether a file was chosen
        ' at all.
        If IO.Directory.Exists(Server.MapPath("UploadFiles/" & newdir)) = False Then
            IO.Directory.CreateDirectory(Server.MapPath("UploadFiles/" & newdir))
        End If

        ' An empty client-side file name means nothing was chosen, so only the prompt alert in the
        ' Else branch is written.
        If File1.Value <> "" Then
            ' GetExtension keeps only the last dot segment, so "a.tar.gz" gives ".gz". LCase makes
            ' every comparison below case-insensitive, so ".JPG" passes as ".jpg".
            fileExtend = LCase(System.IO.Path.GetExtension(File1.Value))
            ' Index 0 accepts images and 1 to 6 accept .rm/.rmvb, .avi, .swf, .flv, .zip and .rar,
            ' while 7 accepts other types. An index outside 0 to 7 matches no case, so nothing is
            ' saved, yet the success alert after End Select is still written.
            Select Case DropDownList1.SelectedIndex

                Case 0
                    If fileExtend = ".gif" Or fileExtend = ".jpeg" Or fileExtend = ".jpg" Or fileExtend = ".bmp" Then
                        OldPath = "UploadFiles/" & newdir & "/" & newFileName & fileExtend
                        ' Each branch refuses to overwrite a file. If the generated name already
                        ' exists, an alert asks the user to refresh and the method exits before
                        ' the success alert.
                        If IO.File.Exists(Server.MapPath(OldPath)) = False Then
                            File1.PostedFile.SaveAs(Server.MapPath("UploadFiles/" & newdir & "/" & newFileName & fileExtend))
                            ' Only the image branch writes this script. It appends an [IMG] tag
                            ' holding the relative path to Form1's Content field in the parent
                            ' window, so the script only has an effect when this page is shown in
                            ' a frame under that form.
                            Response.Write("<script lanuguage='javascript'>parent.Form1.document.Content.Value=parent.Form1.document.Content.Value + '[IMG]UploadFiles/" & newdir & "/" & newFileName & fileExtend & "[/IMG]'</script>")
                        Else
                            Response.Write("<script lanuguage='javascript'>alert('图片名称重复，请刷新后再上传！');</script>")
                            Exit Sub
                        End If
                    Else
                        ' A wrong extension for the chosen type writes an alert and exits, and the
                        ' month folder created above stays in place.
                        Response.Write("<script lanuguage='javascript'>alert('请选择.jpg/.gif/.jpeg/.bmp扩展名的文件上传！');</script>")
                        Exit Sub
                    End If
                Case 1
                    ' Cases 1 to 6 follow the image branch's check-then-save pattern but write no
                    ' script back to the parent window after saving.
                    If fileExtend = ".rm" Or fileExtend = ".rmvb" Then
                        OldPath = "UploadFiles/" & newdir & "/" & newFileName & fileExtend
                        If IO.File.Exists(Server.MapPath(OldPath)) = False Then
                            File1.PostedFile.SaveAs(Server.MapPath("UploadFiles/" & newdir & "/" & newFileName & fileExtend))
                        Else
                            Response.Write("<script lanuguage='javascript'>alert('RM文件名称重复，请刷新后再上传！');</script>")
                            Exit Sub
                        End If
                    Else
                        Response.Write("<script lanuguage='javascript'>alert('请选择.rm扩展名的文件上传！');</script>")
                        Exit Sub
                    End If
                Case 2
                    If fileExtend = ".avi" Then
                        OldPath = "UploadFiles/" & newdir & "/" & newFileName & fileExtend
                        If IO.File.Exists(Server.MapPath(OldPath)) = False Then
                            File1.PostedFile.SaveAs(Server.MapPath("UploadFiles/" & newdir & "/" & newFileName & fileExtend))
                        Else
                            Response.Write("<script lanuguage='javascript'>alert('AVI文件名称重复，请刷新后再上传！');</script>")
                            Exit Sub
                        End If
                    Else
                        Response.Write("<script lanuguage='javascript'>alert('请选择.avi扩展名的文件上传！');</script>")
                        Exit Sub
                    End If
                Case 3
                    If fileExtend = ".swf" Then
                        OldPath = "UploadFiles/" & newdir & "/" & newFileName & fileExtend
                        If IO.File.Exists(Server.MapPath(OldPath)) = False Then
                            File1.PostedFile.SaveAs(Server.MapPath("UploadFiles/" & newdir & "/" & newFileName & fileExtend))
                        Else
                            Response.Write("<script lanuguage='javascript'>alert('FLASH文件名称重复，请刷新后再上传！');</script>")
                            Exit Sub
                        End If
                    Else
                        Response.Write("<script lanuguage='javascript'>alert('请选择.swf扩展名的文件上传！');</script>")
                        Exit Sub
                    End If
                Case 4
                    If fileExtend = ".flv" Then
                        OldPath = "UploadFiles/" & newdir & "/" & newFileName & fileExtend
                        If IO.File.Exists(Server.MapPath(OldPath)) = False Then
                            File1.PostedFile.SaveAs(Server.MapPath("UploadFiles/" & newdir & "/" & newFileName & fileExtend))
                        Else
                            Response.Write("<script lanuguage='javascript'>alert('FLV文件名称重复，请刷新后再上传！');</script>")
                            Exit Sub
                        End If
                    Else
                        Response.Write("<script lanuguage='javascript'>alert('请选择.flv扩展名的文件上传！');</script>")
                        Exit Sub
                    End If
                Case 5
                    If fileExtend = ".zip" Then
                        OldPath = "UploadFiles/" & newdir & "/" & newFileName & fileExtend
                        If IO.File.Exists(Server.MapPath(OldPath)) = False Then
                            File1.PostedFile.SaveAs(Server.MapPath("UploadFiles/" & newdir & "/" & newFileName & fileExtend))
                        Else
                            Response.Write("<script lanuguage='javascript'>alert('ZIP文件名称重复，请刷新后再上传！');</script>")
                            Exit Sub
                        End If
                    Else
                        Response.Write("<script lanuguage='javascript'>alert('请选择.zip扩展名的文件上传！');</script>")
                        Exit Sub
                    End If
                Case 6
                    If fileExtend = ".rar" Then
                        OldPath = "UploadFiles/" & newdir & "/" & newFileName & fileExtend
                        If IO.File.Exists(Server.MapPath(OldPath)) = False Then
                            File1.PostedFile.SaveAs(Server.MapPath("UploadFiles/" & newdir & "/" & newFileName & fileExtend))
                        Else
                            Response.Write("<script lanuguage='javascript'>alert('rar文件名称重复，请刷新后再上传！');</script>")
                            Exit Sub
                        End If
                    Else
                        Response.Write("<script lanuguage='javascript'>alert('请选择.rar扩展名的文件上传！');</script>")
                        Exit Sub
                    End If
                ' The pattern also accepts an empty extension, so a file without a dot is saved
                ' under the bare generated name. The pipes around both the list and the probed
                ' extension make InStr match whole entries only, so ".as" is not taken as part of
                ' "|.asp|".
                Case 7
                    ' Files the web server would run as code are refused; an extension is letters and digits only.
                    If Not System.Text.RegularExpressions.Regex.IsMatch(fileExtend, "^(\.[a-z0-9]+)?$") Or InStr("|.asp|.aspx|.asa|.asax|.ascx|.ashx|.asmx|.axd|.cdx|.cer|.config|.cs|.vb|.master|.php|.rem|.soap|.svc|.shtml|.shtm|.stm|.cshtml|.vbhtml|", "|" & fileExtend & "|") > 0 Then
                        Response.Write("<script lanuguage='javascript'>alert('不能上传此类文件！');</script>")
                        Exit Sub
                    End If
                    OldPath = "UploadFiles/" & newdir & "/" & newFileName & fileExtend
                    If IO.File.Exists(Server.MapPath(OldPath)) = False Then
                        File1.PostedFile.SaveAs(Server.MapPath("UploadFiles/" & newdir & "/" & newFileName & fileExtend))
                    Else
                        Response.Write("<script lanuguage='javascript'>alert('文件名称重复，请刷新后再上传！');</script>")
                        Exit Sub
                    End If
            End Select
            ' This is reached only when no branch exited early, which means after a successful
            ' save or when the index matched no case.
            Response.Write("<script lanuguage='javascript'>alert('文件已经上传，请不要修改文件名及路径！');</script>")
        Else
            Response.Write("<script lanuguage='javascript'>alert('请选择要上传的文件!');</script>")
        End If
    End Sub
End Class
End Namespace
