Option Strict On
Option Explicit On


Namespace Web
Partial Public Class Online
End Class
End Namespace
