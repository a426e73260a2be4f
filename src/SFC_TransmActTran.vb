''' <summary>
''' 上下传输控件
''' </summary>
<System.ComponentModel.DefaultEvent("ActionUp")> _
Public Class SFC_TransmActTran
    Inherits SFC_Base

    ''' <summary>
    ''' 上动作事件（向上传输 动作触发时）
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.Description("上动作事件")> _
    <System.ComponentModel.Category("流程控制")> _
    Public Event ActionUp(ByVal sender As Object)
    ''' <summary>
    ''' 上动作事件（向上传输 动作触发时）
    ''' </summary>
    Public Sub OnActionUp()
        ' Called from the Active handler once the node has entered TransmUp; being public, outside
        ' code can also raise ActionUp directly without any state change.
        RaiseEvent ActionUp(Me)
    End Sub

    ''' <summary>
    ''' 下动作事件（向下传输 动作触发时）
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.Description("下动作事件")> _
    <System.ComponentModel.Category("流程控制")> _
    Public Event ActionDown(ByVal sender As Object)
    ''' <summary>
    ''' 下动作事件
    ''' </summary>
    Public Sub OnActionDown()
        ' Raised from the TransmUpComplete handler after predecessors are reset, so ActionDown
        ' listeners see this node in TransmDown.
        RaiseEvent ActionDown(Me)
    End Sub

    ''' <summary>
    ''' 上传输完成事件（向上传输处理完成 触发时）
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.Description("上传输完成事件")> _
    <System.ComponentModel.Category("流程控制")> _
    Public Event TransmUpComplete(ByVal sender As Object)
    ''' <summary>
    ''' 上传输完成事件(向上传输处理完成 触发时)
    ''' </summary>
    Public Sub OnTransmUpComplete()
        ' Calling this is what moves the node from upward to downward transfer, because this class
        ' handles its own TransmUpComplete event.
        RaiseEvent TransmUpComplete(Me)
    End Sub

    ''' <summary>
    ''' 下传输完成事件（向下传输处理完成 触发时）
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.Description("下传输完成事件")> _
    <System.ComponentModel.Category("流程控制")> _
    Public Event TransmDownComplete(ByVal sender As Object)
    ''' <summary>
    ''' 下传输完成事件（向下传输处理完成 触发时）
    ''' </summary>
    Public Sub OnTransmDownComplete()
        ' Calling this runs this class's own handler, which completes the node and fires its
        ' downstream links.
        RaiseEvent TransmDownComplete(Me)
    End Sub

    Public Sub New()
        MyBase.New(ControlType.TranActionTran)
    End Sub

    ''' <summary>
    ''' With InMerge set, any predecessor not yet Complete makes the handler return with state
    ''' unchanged, so a later Active event must pass the check again; without InMerge the node
    ''' starts its upward transfer at once.
    ''' </summary>
    Private Sub SFC_TransmActTran_Action(ByVal sender As Object) Handles Me.Active
        ' Merge waits on all predecessors; an empty InAnchor list passes the check.
        If InMerge Then
            For i As Integer = 0 To InAnchor.Count - 1
                If InAnchor(i).State <> StateType.Complete Then
                    Exit Sub
                End If
            Next
        End If
        State = StateType.TransmUp
        OnActionUp()
    End Sub
    ''' <summary>
    ''' Acts only when the last out-anchor slot holds a link; that slot is reserved here, since the
    ''' TransmDownComplete loop never visits it.
    ''' </summary>
    Private Sub SFC_TransmActTran_StopEx(sender As Object) Handles Me.StopEx
        If MyOutAnchor(MyOutAnchor.Length - 1) IsNot Nothing Then
            State = StateType.Complete
            ' On each predecessor, links pointing to this node get OutState Idle, while any other
            ' SFC_Base link has both its OutState and its target reset to Idle, clearing sibling
            ' branches.
            For InAnchorNum As Integer = 0 To InAnchor.Count - 1
                For OutAnchorNum As Integer = 0 To InAnchor(InAnchorNum).MyOutAnchor.Length - 1
                    If InAnchor(InAnchorNum).MyOutAnchor(OutAnchorNum) IsNot Nothing Then
                        If InAnchor(InAnchorNum).MyOutAnchor(OutAnchorNum) Is Me Then
                            InAnchor(InAnchorNum).OutState(OutAnchorNum) = StateType.Idle
                            Continue For
                        End If
                        If TypeOf InAnchor(InAnchorNum).MyOutAnchor(OutAnchorNum) Is SFC_Base Then
                            InAnchor(InAnchorNum).OutState(OutAnchorNum) = StateType.Idle
                            InAnchor(InAnchorNum).MyOutAnchor(OutAnchorNum).State = StateType.Idle
                        End If
                    End If
                Next
            Next
            ' Type tests run from the specific classes down to SFC_Base; SFC_TransmActTran derives
            ' from SFC_Base, so testing SFC_Base first would catch it.
            If TypeOf MyOutAnchor(MyOutAnchor.Length - 1) Is SFC_TransmAction Then
                Dim Target As SFC_TransmAction = CType(MyOutAnchor(MyOutAnchor.Length - 1), SFC_TransmAction)
                OutState(MyOutAnchor.Length - 1) = StateType.Complete
                ' A target numbered below this node is fired at once. For example, with Num 5
                ' and Target.Num 3, OnActive runs now. With Target.Num 7 the target is only marked
                ' Active.
                If Num > Target.Num Then
                    Target.OnActive()
                Else
                    Target.State = StateType.Active
                End If
            ElseIf TypeOf MyOutAnchor(MyOutAnchor.Length - 1) Is SFC_TransmActTran Then
                Dim Target As SFC_TransmActTran = CType(MyOutAnchor(MyOutAnchor.Length - 1), SFC_TransmActTran)
                OutState(MyOutAnchor.Length - 1) = StateType.Complete
                ' Same numbering rule as the SFC_TransmAction branch.
                If Num > Target.Num Then
                    Target.OnActive()
                Else
                    Target.State = StateType.Active
                End If
            ElseIf TypeOf MyOutAnchor(MyOutAnchor.Length - 1) Is SFC_Base Then
                Dim Target As SFC_Base = MyOutAnchor(MyOutAnchor.Length - 1)
                OutState(MyOutAnchor.Length - 1) = StateType.Complete
                If Num > Target.Num Then
                    Target.OnActive()
                Else
                    Target.State = StateType.Active
                End If
            End If
            ' Predecessors are idled only after the target has been handed control.
            For InAnchorNum As Integer = 0 To InAnchor.Count - 1
                InAnchor(InAnchorNum).State = StateType.Idle
            Next
        End If
    End Sub

    ''' <summary>
    ''' Repeats the sibling reset used by StopEx, then idles all predecessors before raising
    ''' ActionDown; the state is set to TransmDown first so ActionDown handlers observe it.
    ''' </summary>
    Private Sub SFC_TransmActTran_TransmUpComplete(sender As Object) Handles Me.TransmUpComplete
        State = StateType.TransmDown
        For InAnchorNum As Integer = 0 To InAnchor.Count - 1
            For OutAnchorNum As Integer = 0 To InAnchor(InAnchorNum).MyOutAnchor.Length - 1
                If InAnchor(InAnchorNum).MyOutAnchor(OutAnchorNum) IsNot Nothing Then
                    If InAnchor(InAnchorNum).MyOutAnchor(OutAnchorNum) Is Me Then
                        InAnchor(InAnchorNum).OutState(OutAnchorNum) = StateType.Idle
                        Continue For
                    End If
                    If TypeOf InAnchor(InAnchorNum).MyOutAnchor(OutAnchorNum) Is SFC_Base Then
                        InAnchor(InAnchorNum).OutState(OutAnchorNum) = StateType.Idle
                        InAnchor(InAnchorNum).MyOutAnchor(OutAnchorNum).State = StateType.Idle
                    End If
                End If
            Next
        Next
        For InAnchorNum As Integer = 0 To InAnchor.Count - 1
            InAnchor(InAnchorNum).State = StateType.Idle
        Next
        OnActionDown()
    End Sub

    ''' <summary>
    ''' Fires every out-anchor slot except the last; with four slots the loop visits indices 0 to 2,
    ''' and with one slot it visits none.
    ''' </summary>
    Private Sub SFC_TransmActTran_TransmDownComplete(sender As Object) Handles Me.TransmDownComplete
        State = StateType.Complete
        For OutAnchorNum As Integer = 0 To Me.MyOutAnchor.Length - 2
            ' Empty slots match none of the TypeOf tests and are skipped.
            If TypeOf MyOutAnchor(OutAnchorNum) Is SFC_TransmAction Then
                Dim Target As SFC_TransmAction = CType(MyOutAnchor(OutAnchorNum), SFC_TransmAction)
                OutState(OutAnchorNum) = StateType.Complete
                If Num > Target.Num Then
                    Target.OnActive()
                    ' A lower-numbered target runs synchronously inside OnActive; if it already
                    ' reports Complete, the remaining slots are left unfired.
                    If Target.State = StateType.Complete Then
                        Exit Sub
                    End If
                Else
                    Target.State = StateType.Active
                End If
            ElseIf TypeOf MyOutAnchor(OutAnchorNum) Is SFC_TransmActTran Then
                Dim Target As SFC_TransmActTran = CType(MyOutAnchor(OutAnchorNum), SFC_TransmActTran)
                OutState(OutAnchorNum) = StateType.Complete
                If Num > Target.Num Then
                    Target.OnActive()
                    ' TransmUp here means the target passed its merge check and began upward
                    ' transfer, which also stops the loop.
                    If Target.State = StateType.TransmUp Then
                        Exit Sub
                    End If
                Else
                    Target.State = StateType.Active
                End If
            ElseIf TypeOf MyOutAnchor(OutAnchorNum) Is SFC_Base Then
                Dim Target As SFC_Base = MyOutAnchor(OutAnchorNum)
                OutState(OutAnchorNum) = StateType.Complete
                ' Plain SFC_Base targets never stop the loop, whatever state OnActive leaves them
                ' in.
                If Num > Target.Num Then
                    Target.OnActive()
                Else
                    Target.State = StateType.Active
                End If
            End If
        Next
    End Sub

End Class
