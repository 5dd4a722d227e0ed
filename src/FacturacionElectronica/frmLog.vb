''' <summary>
''' Form with an empty load handler and no other code.
''' </summary>
Public Class frmLog
    Private Sub frmLog_Load(sender As Object, e As EventArgs) Handles Me.Load
    End Sub

End Class
