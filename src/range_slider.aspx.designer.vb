Option Strict On
Option Explicit On
Partial Public Class range_slider
End Class
