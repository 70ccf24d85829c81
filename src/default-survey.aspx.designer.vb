Option Strict On
Option Explicit On


Partial Public Class default_survey
End Class
