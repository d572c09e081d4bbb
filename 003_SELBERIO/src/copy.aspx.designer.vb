Option Strict On
Option Explicit On
Partial Public Class copy
End Class
