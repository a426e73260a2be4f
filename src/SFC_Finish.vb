''' <summary>
''' 结束站点：激活时整个流程结束，所有站点及连线回到空闲，并发出面板的停止事件。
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
        Panl.OnStopEvente()
    End Sub
End Class
