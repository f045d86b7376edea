Option Strict Off
Option Explicit On

Namespace Web
    Partial Public Class Admin_SystemLog

    End Class
End Namespace
