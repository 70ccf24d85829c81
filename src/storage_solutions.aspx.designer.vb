Option Strict On
Option Explicit On


Partial Public Class storage_solutions
End Class
