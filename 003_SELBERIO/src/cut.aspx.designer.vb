Option Strict On
Option Explicit On


Partial Public Class cut
End Class
