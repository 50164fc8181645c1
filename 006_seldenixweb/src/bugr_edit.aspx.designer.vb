Option Strict On
Option Explicit On


Partial Public Class bugr_edit

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub

End Class
