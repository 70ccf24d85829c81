Option Strict On
Option Explicit On


Partial Public Class handles_and_knobs

End Class
