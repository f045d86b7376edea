Option Strict Off
Option Explicit On


Namespace Web
    Partial Public Class Admin_SysConfig

    End Class
End Namespace
