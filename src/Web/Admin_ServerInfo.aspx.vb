' Builds an admin page that reports the web server's machine, request, runtime, CPU, memory, drive
' and time-zone details, and which COM components can be created. Each load runs MakeInfo, which
' fills the labels from server variables, the Environment class, two kernel32 calls that fill
' CPU_INFO and MEMORY_INFO, and CreateObject probes through GetObj and CheckObject. The
' per-processor table is built only when Button1 posts back: MakeRep queries WMI into a DataTable
' bound to Repeater1. Submit1 tests one ProgID typed by the user with the same CheckObject probe.
' BTime is set when the page object is built and times the work shown in UseTime.
Imports ObvoTor.Forum.Components
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Globalization
Imports System.Diagnostics
Imports System.IO
Imports System.Management
Imports System.Drawing

Namespace Web
Public Class Admin_ServerInfo
	Inherits System.Web.UI.Page
    ''' <summary>
    ''' Both structures are passed ByRef, so the native call writes into the caller's variable in
    ''' place, and MakeInfo reads the fields only after each call returns.
    ''' </summary>
    Declare Sub GetSystemInfo Lib "kernel32" (ByRef cpuinfo As CPU_INFO)
    Declare Sub GlobalMemoryStatus Lib "kernel32" (ByRef meminfo As MEMORY_INFO)
    ''' <summary>
    ''' A new instance is made for every page object; Page_Load calls its Head before any label is
    ''' filled.
    ''' </summary>
    Public BBS As New Admin_Publics

    ''' <summary>
    ''' The field initializer runs when the page object is constructed, before Init and Load, so the
    ''' elapsed time shown in UseTime covers the whole page pipeline up to the end of MakeInfo.
    ''' Timer is seconds since midnight as a Double.
    ''' </summary>
    Private BTime As Double = Timer

#Region "Web 窗体设计器生成的代码"
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub
    Protected WithEvents MachineName As System.Web.UI.WebControls.Label
    Protected WithEvents Serv_Name As System.Web.UI.WebControls.Label
    Protected WithEvents IP As System.Web.UI.WebControls.Label
    Protected WithEvents Port As System.Web.UI.WebControls.Label
    Protected WithEvents EnglishName As System.Web.UI.WebControls.Label
    Protected WithEvents Net_Version As System.Web.UI.WebControls.Label
    Protected WithEvents Ser_Time As System.Web.UI.WebControls.Label
    Protected WithEvents OS As System.Web.UI.WebControls.Label
    Protected WithEvents IE As System.Web.UI.WebControls.Label
    Protected WithEvents IIS As System.Web.UI.WebControls.Label
    Protected WithEvents TickCount As System.Web.UI.WebControls.Label
    Protected WithEvents Ser_TimeOut As System.Web.UI.WebControls.Label
    Protected WithEvents Su_PATH As System.Web.UI.WebControls.Label
    Protected WithEvents Exec_PATH As System.Web.UI.WebControls.Label
    Protected WithEvents SystemRoot As System.Web.UI.WebControls.Label
    Protected WithEvents ProgramFiles As System.Web.UI.WebControls.Label
    Protected WithEvents Cpu_Count As System.Web.UI.WebControls.Label
    Protected WithEvents Cpu_Type As System.Web.UI.WebControls.Label
    Protected WithEvents Cpu_Level As System.Web.UI.WebControls.Label
    Protected WithEvents Cpu_OEMID As System.Web.UI.WebControls.Label
    Protected WithEvents Cpu_Pagesize As System.Web.UI.WebControls.Label
    Protected WithEvents Memory_OnUse As System.Web.UI.WebControls.Label
    Protected WithEvents Memory_Count As System.Web.UI.WebControls.Label
    Protected WithEvents Memory_CanUse As System.Web.UI.WebControls.Label
    Protected WithEvents Memory_J_Count As System.Web.UI.WebControls.Label
    Protected WithEvents Memory_J_Can As System.Web.UI.WebControls.Label
    Protected WithEvents Memory_Su As System.Web.UI.WebControls.Label
    Protected WithEvents Memory_Su_CanUse As System.Web.UI.WebControls.Label
    Protected WithEvents Ser_area As System.Web.UI.WebControls.Label
    Protected WithEvents UseMonery As System.Web.UI.WebControls.Label
    Protected WithEvents Lj_Dir As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Clicking this posts back and runs MakeRep, the only place Repeater1 gets data.
    ''' </summary>
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    Protected WithEvents Repeater1 As System.Web.UI.WebControls.Repeater
    Protected WithEvents Access As System.Web.UI.WebControls.Label
    Protected WithEvents FSO As System.Web.UI.WebControls.Label
    Protected WithEvents Jmail As System.Web.UI.WebControls.Label
    Protected WithEvents CDONTS As System.Web.UI.WebControls.Label
    Protected WithEvents AspEmail As System.Web.UI.WebControls.Label
    Protected WithEvents SmtpMail As System.Web.UI.WebControls.Label
    Protected WithEvents LyfUpload As System.Web.UI.WebControls.Label
    Protected WithEvents AspUpload As System.Web.UI.WebControls.Label
    Protected WithEvents AspCN As System.Web.UI.WebControls.Label
    Protected WithEvents UseTime As System.Web.UI.WebControls.Label
    Protected WithEvents CkObj As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Holds a free-text ProgID that Submit1_ServerClick passes to CheckObject.
    ''' </summary>
    Protected WithEvents ObjID As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents Submit1 As System.Web.UI.HtmlControls.HtmlInputButton

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: 该方法调用是 Web 窗体设计器所必需的
		'不要使用代码编辑器修改它
		InitializeComponent()
    End Sub
#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        BBS.Head(1)
        ' Runs on every request, including the postbacks from Button1 and Submit1, so all labels
        ' and component probes are refreshed before either click handler runs.
        MakeInfo()
    End Sub

    Private Sub MakeInfo()
        MachineName.Text = System.Environment.MachineName
        Serv_Name.Text = Request.ServerVariables("SERVER_NAME")
        IP.Text = Request.ServerVariables("LOCAL_ADDR")                                      '服务器信息 ip
        Port.Text = Request.ServerVariables("SERVER_PORT")                                   '服务器端口
        EnglishName.Text = System.Globalization.CultureInfo.InstalledUICulture.EnglishName   '系统语言
        ' The four Version parts are joined with dots; concatenation with & turns each integer
        ' into text.
        Net_Version.Text = System.Environment.Version.Major & "." & System.Environment.Version.Minor & "." & System.Environment.Version.Build & "." & System.Environment.Version.Revision '.Net 版本
        ' Assigning a Date to the String property converts it with the current culture's date and
        ' time format.
        Ser_Time.Text = Date.Now                                                             '服务器时间
        OS.Text = SysVS()                                    '操作系统
        IE.Text = IE_Version()                             'IE版本
        IIS.Text = Request.ServerVariables("Server_SoftWare") 'IIS版本
        ' The Stopwatch timestamp counts from the system start in 64 bits (TickCount, 32-bit, wraps
        ' after 24.9 days), so timestamp / frequency / 3,600 gives hours of uptime: 90,000 s shows as 25.00.
        TickCount.Text = (Stopwatch.GetTimestamp() / Stopwatch.Frequency / (60 * 60)).ToString("N2")
        Ser_TimeOut.Text = Server.ScriptTimeout               '脚本超时时间
        Su_PATH.Text = Request.ServerVariables("APPL_PHYSICAL_PATH") '程序所在文件位置
        Exec_PATH.Text = Request.ServerVariables("PATH_TRANSLATED")  '执行程序所在文件位置
        ' If a variable is not defined, ExpandEnvironmentVariables leaves the %...% token
        ' unchanged, so the label shows the raw token.
        SystemRoot.Text = System.Environment.ExpandEnvironmentVariables("%SystemRoot%") 'Windows目录所在驱动器及目录的名称
        ProgramFiles.Text = System.Environment.ExpandEnvironmentVariables("%ProgramFiles%")  '程序文件目录的名称，以及其中包括的Common Files目录的名称

        '以下需要调用API
        Dim CpuInfo As New CPU_INFO, MemoryInfo As New MEMORY_INFO
        GetSystemInfo(CpuInfo)      'Cpu 内存管理的信息
        ' Each field is read only after GetSystemInfo has filled CpuInfo; before the call they are
        ' all zero.
        Cpu_Count.Text = CpuInfo.dwNumberOfProcessors.ToString    'CPU 处理器数
        Cpu_Type.Text = CpuInfo.dwProcessorType.ToString           '当前处理器类型
        Cpu_Level.Text = CpuInfo.wProcessorLevel.ToString          '系统的处理器的级别
        Cpu_OEMID.Text = CpuInfo.dwOemId.ToString                  '处理器体系结构
        Cpu_Pagesize.Text = CpuInfo.dwPageSize.ToString            '页面大小及由操作系统的页面大小

        GlobalMemoryStatus(MemoryInfo) '内存使用情况
        ' dwMemoryLoad is already a percentage, so 37 shows as "37%".
        Memory_OnUse.Text = MemoryInfo.dwMemoryLoad.ToString & "%"  '已使用内存的百分比
        ' The UIntPtr fields go through ToString and CLng because VB has no arithmetic on
        ' them. Dividing by 1,048,576 turns bytes into MB, so 536,870,912 shows as
        ' 512.00.
        Memory_Count.Text = (CLng(MemoryInfo.dwTotalPhys.ToString) / (1024 * 1024)).ToString("N2")          '总物理内存数（单位：MB）
        Memory_CanUse.Text = (CLng(MemoryInfo.dwAvailPhys.ToString) / (1024 * 1024)).ToString("N2")          '可使用物理内存数
        Memory_J_Count.Text = (CLng(MemoryInfo.dwTotalPageFile.ToString) / (1024 * 1024)).ToString("N2")     '交换文件总大小
        Memory_J_Can.Text = (CLng(MemoryInfo.dwAvailPageFile.ToString) / (1024 * 1024)).ToString("N2")       '可使用交换文件总大小
        Memory_Su.Text = (CLng(MemoryInfo.dwTotalVirtual.ToString) / (1024 * 1024)).ToString("N2")           '总虚拟内存数（单位：MB）
        Memory_Su_CanUse.Text = (CLng(MemoryInfo.dwAvailVirtual.ToString) / (1024 * 1024)).ToString("N2")   '可使用虚拟内存

        ' Drive roots come back as "C:\". The separator becomes a space and &nbsp; joins the
        ' drives, because the label text is rendered as HTML. "C:\" and "D:\" become "C: &nbsp;D:
        ' ".
        Lj_Dir.Text = String.Join("&nbsp;", Directory.GetLogicalDrives).Replace(Path.DirectorySeparatorChar, " ") '分区信息

        ' DateDiff counts whole hours from UTC to local time, and only a positive offset gets a
        ' "+" prefix: UTC+8 gives "+8", UTC-5 gives "-5", UTC itself gives "0". IIf evaluates all
        ' three arguments, so DateDiff runs three times, each with fresh clock readings.
        Ser_area.Text = IIf(DateDiff("h", DateTime.UtcNow, DateTime.Now) > 0, "+" & DateDiff("h", DateTime.UtcNow, DateTime.Now).ToString, DateDiff("h", DateTime.UtcNow, DateTime.Now).ToString) '服务器时区，格林威治标准时间
        ' ----------------------------------------- 组件检测
        Access.Text = GetObj("AdoDB.RecordSet")
        ' Each probe returns HTML markup for the label, so the nine labels show a red check or a
        ' plain cross.
        FSO.Text = GetObj("Scripting.FileSystemObject")
        Jmail.Text = GetObj("JMail.SMTPMail")
        CDONTS.Text = GetObj("CDONTS.NewMail")
        AspEmail.Text = GetObj("Persits.MailSender")
        SmtpMail.Text = GetObj("SmtpMail.SmtpMail.1")
        LyfUpload.Text = GetObj("LyfUpload.UploadFile")
        AspUpload.Text = GetObj("Persits.Upload")
        AspCN.Text = GetObj("aspcn.Upload")

        ' GetTotalMemory(False) returns the managed heap's bytes without forcing a collection;
        ' dividing by 1,024 gives KB, so 2,097,152 shows as 2,048.00.
        UseMonery.Text = (GC.GetTotalMemory(False) / 1024).ToString("N2")
        ' Seconds are scaled to milliseconds and FormatNumber keeps two decimals: a 0.0156 s
        ' difference shows as 15.60.
        UseTime.Text = FormatNumber(((Timer() - BTime) * 1000), 2)  '页面执行时间（毫秒）
    End Sub


    ''' <summary>
    ''' Any exception from Server.CreateObject, whatever its cause, counts as the component being
    ''' unavailable. The created object is not kept; only success matters.
    ''' </summary>
    Private Function CheckObject(ByVal ProgID As String) As Boolean
        Try
            Server.CreateObject(ProgID)
            Return True
        Catch
            Return False
        End Try
    End Function
    '组建的检测
    Private Function GetObj(ByVal Obj As String) As String
        ' IIf returns Object, and the return converts it to String; the markup is rendered as HTML
        ' by the label.
        Return IIf(CheckObject(Obj), "<b><font color=red>√</font></b>", "<b>×</b>")
    End Function
    '系统名称
    Private Function SysVS() As String
        ' OSVersion supplies both the platform family and the version numbers that the nested
        ' Select Cases branch on.
        Dim po As OperatingSystem = Environment.OSVersion
        Dim osInfor As String
        Select Case po.Platform
            ' For the Win32Windows family the minor number picks the release; for example minor 10
            ' with build 2222 gives the Second Edition text.
            Case PlatformID.Win32Windows
                Select Case po.Version.Minor
                    Case 0
                        osInfor = "Microsoft Windows 95"
                    Case 10
                        If po.Version.Build = 2222 Then
                            osInfor = "Microsoft Windows 98 Second Edition"
                        Else
                            osInfor = "Windows 98"
                        End If
                    Case 90
                        osInfor = "Microsoft Windows Me"
                End Select

            ' For Win32NT the major number picks the release, and major 5 is split further by
            ' minor 0, 1 and 2. For example 5.1 maps to the XP text.
            Case PlatformID.Win32NT
                Select Case po.Version.Major
                    Case 3
                        osInfor = "Microsoft Windows NT 3.51"
                    Case 4
                        osInfor = "Microsoft Windows NT 4.0"
                    Case 5
                        If po.Version.Minor = 0 Then
                            osInfor = "Microsoft Windows 2000"
                        ElseIf po.Version.Minor = 1 Then
                            osInfor = "Microsoft Windows XP"
                        ElseIf po.Version.Minor = 2 Then
                            osInfor = "Microsoft Windows 2003"
                        End If
                End Select
        End Select
        ' Any platform or version not matched above leaves osInfor as Nothing, so the OS label
        ' renders empty.
        Return osInfor
    End Function

    '获取IE版本
    Private Function IE_Version() As String
        Dim myRegistryKey As Microsoft.Win32.RegistryKey
        myRegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey _
         ("SOFTWARE\Microsoft\Internet Explorer\Version Vector")
        ' The fallback text is used when the key or its "IE" value is absent.
        If myRegistryKey Is Nothing Then Return "未知浏览器"
        ' GetValue's second argument covers a key that exists but lacks the "IE" value.
        Dim ieversion As String = myRegistryKey.GetValue("IE", "未知浏览器").ToString()
        ' Close releases the registry handle once the value has been turned into a String.
        myRegistryKey.Close()
        Return ieversion
    End Function
    '获取Cpu信息
    Private Sub MakeRep()
        Try
            ' Reads every Win32_Processor instance through WMI, one per processor the system
            ' reports.
            Dim cimobject1 As New ManagementClass("Win32_Processor")
            Dim cimobjectcol As ManagementObjectCollection = cimobject1.GetInstances()

            Dim dt As New System.Data.DataTable
            Dim col As System.Data.DataColumn
            col = New System.Data.DataColumn
            ' CpuNum is the only Int32 column; the other six are String columns that hold the WMI
            ' values, so a numeric clock speed of 2400 is stored as "2400".
            col.DataType = System.Type.GetType("System.Int32")
            col.ColumnName = "CpuNum"
            ' The loop never sets CpuNum; with seed 1 and step 1, each new row gets the next
            ' number, so two processors are numbered 1 and 2.
            col.AutoIncrement = True   'AutoIncrement
            col.AutoIncrementSeed = 1 '指定默认开始值
            col.AutoIncrementStep = 1 '递增的步长
            dt.Columns.Add(col)

            Dim col2 As System.Data.DataColumn
            col2 = New System.Data.DataColumn
            col2.DataType = System.Type.GetType("System.String")
            col2.ColumnName = "ProcessorID"
            dt.Columns.Add(col2)

            Dim col3 As System.Data.DataColumn
            col3 = New System.Data.DataColumn
            col3.DataType = System.Type.GetType("System.String")
            col3.ColumnName = "Description"
            dt.Columns.Add(col3)

            Dim col4 As System.Data.DataColumn
            col4 = New System.Data.DataColumn
            col4.DataType = System.Type.GetType("System.String")
            col4.ColumnName = "CurrentClockSpeed"
            dt.Columns.Add(col4)

            Dim col5 As System.Data.DataColumn
            col5 = New System.Data.DataColumn
            col5.DataType = System.Type.GetType("System.String")
            col5.ColumnName = "MaxClockSpeed"
            dt.Columns.Add(col5)

            Dim col6 As System.Data.DataColumn
            col6 = New System.Data.DataColumn
            col6.DataType = System.Type.GetType("System.String")
            col6.ColumnName = "L2CacheSize"
            dt.Columns.Add(col6)

            Dim col7 As System.Data.DataColumn
            col7 = New System.Data.DataColumn
            col7.DataType = System.Type.GetType("System.String")
            col7.ColumnName = "L2CacheSpeed"
            dt.Columns.Add(col7)

            Dim processer As ManagementObjectCollection.ManagementObjectEnumerator = cimobjectcol.GetEnumerator()

            ' Each enumerated processor becomes one row, so the table has as many rows as WMI
            ' returned instances.
            While processer.MoveNext()
                Dim cimobjet As ManagementObject
                cimobjet = CType(processer.Current, ManagementObject)
                Dim dtrow As System.Data.DataRow
                dtrow = dt.NewRow
                ' Values are copied by WMI property name, and the column names match those names,
                ' so the repeater template can bind by the same names.
                dtrow("ProcessorID") = cimobjet("ProcessorID")
                dtrow("Description") = cimobjet("Description")
                dtrow("CurrentClockSpeed") = cimobjet("CurrentClockSpeed")
                dtrow("MaxClockSpeed") = cimobjet("MaxClockSpeed")
                dtrow("L2CacheSize") = cimobjet("L2CacheSize")
                dtrow("L2CacheSpeed") = cimobjet("L2CacheSpeed")
                dt.Rows.Add(dtrow)
            End While
            ' Binding happens only after every row is added, so the repeater shows the full set
            ' or, on an exception, is not bound at all.
            Repeater1.DataSource = dt
            Repeater1.DataBind()
        Catch ex As Exception
            ' Any failure, such as WMI being unreachable, is reported as a browser alert built
            ' from the exception message, and the method returns without binding.
            Response.Write("<script>alert('" & ex.Message & "')</script>")
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Runs after Page_Load on the postback, so the labels are already refreshed when the CPU table
    ''' is built.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        MakeRep()
    End Sub

    Private Sub Submit1_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Submit1.ServerClick
        ' The same CreateObject probe as the fixed component list is used, so a ProgID typed here
        ' and a listed one report the same way.
        If CheckObject(ObjID.Value) Then
            ' The label renders HTML, so the typed ProgID is encoded before echoing it; red
            ' matches the red check GetObj uses for supported components.
            CkObj.Text = "检测结果：支持组件&nbsp;&nbsp;" & Server.HtmlEncode(ObjID.Value)
            CkObj.ForeColor = Color.Red
        Else
            CkObj.Text = "检测结果：不支持组件&nbsp;&nbsp;" & Server.HtmlEncode(ObjID.Value)
            CkObj.ForeColor = Color.Black
        End If
    End Sub

    ''' <summary>
    ''' The structure is passed ByRef to GlobalMemoryStatus, so the field order and widths must
    ''' mirror the native memory status structure (the sizes are pointer-wide, SIZE_T).
    ''' Reordering the fields would shift every value.
    ''' </summary>
    Public Structure MEMORY_INFO
        ''' <summary>
        ''' dwLength is not set before GlobalMemoryStatus is called; only the fields after it are
        ''' read by MakeInfo.
        ''' </summary>
        Public dwLength As UInt32            '结构大小
        Public dwMemoryLoad As UInt32        '已使用内存的百分比
        ''' <summary>
        ''' The six UIntPtr fields map one to one, in this order, to the six MB labels filled in
        ''' MakeInfo.
        ''' </summary>
        Public dwTotalPhys As UIntPtr        '总物理内存数（单位：Byte）
        Public dwAvailPhys As UIntPtr        '可使用物理内存数
        Public dwTotalPageFile As UIntPtr    '交换文件总大小
        Public dwAvailPageFile As UIntPtr    '可使用交换文件总大小
        Public dwTotalVirtual As UIntPtr     '总虚拟内存数
        Public dwAvailVirtual As UIntPtr     '可使用虚拟内存
    End Structure

    ''' <summary>
    ''' The structure is passed ByRef to GetSystemInfo, so its fields are read by position, with
    ''' the native widths (pointers and the mask pointer-wide, level and revision 16-bit). The
    ''' order must not be changed.
    ''' </summary>
    Public Structure CPU_INFO
        ''' <summary>
        ''' MakeInfo shows this raw number in Cpu_OEMID without decoding it.
        ''' </summary>
        Public dwOemId As UInt32                  '与硬件密切相关的联合结构的保留域
        Public dwPageSize As UInt32               '页面大小及由操作系统的页面大小
        Public lpMinAppAddress As IntPtr          '指向最低内存地址的指针，一般为0x10000
        Public lpMaxAppAddress As IntPtr        '内存地址上址
        Public dwActiveProcessorMask As UIntPtr  '对称多处理器（SMP）系统中被配置处理器的有效掩码
        ''' <summary>
        ''' Cpu_Count shows this count as reported by GetSystemInfo, independent of the WMI rows
        ''' built in MakeRep.
        ''' </summary>
        Public dwNumberOfProcessors As UInt32  '处理器数
        Public dwProcessorType As UInt32        '当前处理器类型 386=386 486=486 Pentium=586
        Public dwAllocationGranularity As UInt32    '操作系统分配开始内存地址时使用的粒度
        Public wProcessorLevel As UInt16           '系统的处理器的级别
        Public wProcessorRevision As UInt16        '系统的处理器的版本
    End Structure

End Class
End Namespace
