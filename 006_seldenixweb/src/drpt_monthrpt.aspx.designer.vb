Option Strict Off
Option Explicit On

Partial Public Class drpt_monthrpt
End Class
