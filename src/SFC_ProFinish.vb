''' <summary>
''' End-after-pause step: when activated it completes as SFC_Action does, then leaves the panel in
''' ProStop and raises its StopEvent.
''' </summary>
<System.ComponentModel.DefaultEvent("Active")> _
Public Class SFC_ProFinish
    Inherits SFC_Base

    Sub New()
        MyBase.New(ControlType.ProFinish)
    End Sub

    Private Sub SFC_ProFinish_Action(sender As Object) Handles Me.Active
        State = StateType.Complete
        '设置所有父节点为空闲状态
        For i As Integer = 0 To InAnchor.Count - 1
            InAnchor(i).State = StateType.Idle
            For j As Integer = 0 To InAnchor(i).MyOutAnchor.Length - 1
                If InAnchor(i).MyOutAnchor(j) Is Me Then
                    InAnchor(i).OutState(j) = StateType.Idle
                    Exit For
                End If
            Next
        Next
        If Panl Is Nothing Then Exit Sub
        Panl.State = SFC_Panle.RunStateType.ProStop
        Panl.OnStopEvent()
    End Sub
End Class
