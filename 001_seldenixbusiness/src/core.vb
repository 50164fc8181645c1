' The base class of daily; daily uses nothing of it.
Public Class core
End Class
