''' <summary>
''' End step: when activated the run is over. Every step and link goes back to Idle, and the
''' panel raises its StopEvent.
''' </summary>
<System.ComponentModel.DefaultEvent("Active")> _
Public Class SFC_Finish
    Inherits SFC_Base

    Sub New()
        MyBase.New(ControlType.Finish)
    End Sub

    Private Sub SFC_Finish_Action(sender As Object) Handles Me.Active
        If Panl Is Nothing Then Exit Sub
        Panl.Stop()
        Panl.OnStopEvent()
    End Sub
End Class
