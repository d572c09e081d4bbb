Option Strict On
Option Explicit On


Partial Public Class ADCOMInfo

End Class
