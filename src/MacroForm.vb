''' <summary>
''' Form whose close handler clears its Controls collection; its Load handler does nothing.
''' </summary>
Public Class MacroForm

    Private Sub MacroForm_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Me.Controls.Clear()
    End Sub

    Private Sub MacroForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub
End Class
