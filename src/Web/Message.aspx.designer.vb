Option Strict On
Option Explicit On


Namespace Web
Partial Public Class Message
End Class
End Namespace
