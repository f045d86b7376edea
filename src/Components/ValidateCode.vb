Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Web

''' <summary>
''' 登录验证码（Image.aspx）：随机 4 位数字，记在 Session("CheckCode")，画成 PNG 图片写给浏览器。
''' 数字大而清楚（无衬线字体、深色、白底），只加少量浅色的干扰点与线。
''' </summary>
Public Class ValidateCode

    Private Const CodeLength As Integer = 4
    ''' <summary>
    ''' Shared by all requests; System.Random is not thread-safe, so every use of it below sits
    ''' inside SyncLock.
    ''' </summary>
    Private Shared ReadOnly Rand As New Random()

    ''' <summary>生成验证码、存入 Session("CheckCode")、把图片写到 Response 并结束请求。</summary>
    Public Sub DrawImage()
        Dim Context As HttpContext = HttpContext.Current
        Dim Code As String = ""
        Dim Offsets(CodeLength - 1) As Integer
        Dim Noise(59) As Integer
        Dim i As Integer
        ' All random values are drawn in one locked block, so the drawing that follows runs
        ' without holding the lock.
        SyncLock Rand
            For i = 0 To CodeLength - 1
                Code &= CStr(Rand.Next(0, 10))
                ' The upper bound of Next is exclusive, so each digit is shifted between -2 and 2
                ' pixels vertically.
                Offsets(i) = Rand.Next(-2, 3)
            Next
            For i = 0 To Noise.Length - 1
                ' 60 values in the range 0 to 999: the first 4 give the two line ends, and the
                ' remaining 56 give 28 dot positions.
                Noise(i) = Rand.Next(0, 1000)
            Next
        End SyncLock
        ' The code is stored before the image is drawn, so the session holds it even if drawing or
        ' writing fails.
        Context.Session("CheckCode") = Code

        Dim Width As Integer = 120
        Dim Height As Integer = 44
        Dim Bytes() As Byte
        Using Img As New Bitmap(Width, Height)
            Using G As Graphics = Graphics.FromImage(Img)
                G.Clear(Color.White)
                G.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
                G.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
                ' 浅色干扰：两条细线和一些点，颜色远浅于数字。
                Using NoisePen As New Pen(Color.FromArgb(225, 225, 235), 1)
                    ' Mod Height maps 0-999 onto rows 0-43, so each line runs from the left edge
                    ' to the right edge at random heights.
                    G.DrawLine(NoisePen, 0, Noise(0) Mod Height, Width, Noise(1) Mod Height)
                    G.DrawLine(NoisePen, 0, Noise(2) Mod Height, Width, Noise(3) Mod Height)
                End Using
                ' i = 4, 6, ..., 58 pairs Noise(i) as x (Mod 120) with Noise(i + 1) as y, giving
                ' 28 dots.
                For i = 4 To Noise.Length - 2 Step 2
                    Img.SetPixel(Noise(i) Mod Width, Noise(i + 1) Mod Height, Color.FromArgb(210, 210, 220))
                Next
                Using CodeFont As New Font(FontFamily.GenericSansSerif, 28, FontStyle.Bold, GraphicsUnit.Pixel)
                    Using CodeBrush As New SolidBrush(Color.FromArgb(20, 30, 90))
                        For i = 0 To CodeLength - 1
                            ' The digits start at x = 10, 36, 62 and 88, and at y between 4 and 8.
                            G.DrawString(Code.Substring(i, 1), CodeFont, CodeBrush, 10 + i * 26, 6 + Offsets(i))
                        Next
                    End Using
                End Using
            End Using
            ' The PNG is encoded into memory first, so Response receives only finished bytes.
            Using Stream As New IO.MemoryStream
                Img.Save(Stream, ImageFormat.Png)
                Bytes = Stream.ToArray()
            End Using
        End Using

        Dim Response As HttpResponse = Context.Response
        Response.Clear()
        Response.ContentType = "image/png"
        ' No-cache and no-store make every request fetch a fresh image and code.
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        Response.Cache.SetNoStore()
        Response.BinaryWrite(Bytes)
        ' End stops the request here, so nothing else is written after the image bytes.
        Response.End()
    End Sub

End Class
