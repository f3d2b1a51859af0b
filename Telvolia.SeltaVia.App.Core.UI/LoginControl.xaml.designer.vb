Option Strict On
Option Explicit On


Partial Public Class LoginControl
End Class
