''' <summary>
''' Models a transfer-action step in a sequential flow chart. When the base Active event fires and
''' all merge inputs are complete, it enters TransmUp and raises ActionUp for the host to handle.
''' Completion arrives either through OnTransmUpComplete or through the base StopEx event. Both
''' paths mark this step Complete, reset upstream slots that point to it, hand activation to
''' downstream steps, and then set every input step Idle.
''' </summary>
<System.ComponentModel.DefaultEventAttribute("ActionUp")>
Public Class SFC_TransmAction
    Inherits SFC_Base

    Public Sub New()
        MyBase.New(SFC_Base.ControlType.TransmAction)
    End Sub

#Region "自定义事件"
    <System.ComponentModel.BrowsableAttribute(True)>
    <System.ComponentModel.DescriptionAttribute("上动作事件")>
    <System.ComponentModel.CategoryAttribute("流程控制")>
    Public Event ActionUp(ByVal sender As Object) '上动作
    ''' <summary>
    ''' Raises ActionUp with this control as sender. The action handler calls it after the state has
    ''' already been set to TransmUp.
    ''' </summary>
    Public Sub OnActionUp()
        RaiseEvent ActionUp(Me)
    End Sub

    <System.ComponentModel.BrowsableAttribute(False)>
    <System.ComponentModel.DescriptionAttribute("上传输完成事件")>
    <System.ComponentModel.CategoryAttribute("流程控制")>
    Public Event TransmUpComplete(ByVal sender As Object) '上传输完成 
    ''' <summary>
    ''' Raises TransmUpComplete. The handler on this same class then finishes the step and activates
    ''' the non-final outputs.
    ''' </summary>
    Public Sub OnTransmUpComplete()
        RaiseEvent TransmUpComplete(Me)
    End Sub
#End Region

#Region "自定义属性"
#End Region

#Region "事件函数"
    Private _TransmDownRegion As Rectangle
    '指示方法、属性或事件是否可显示在 IntelliSense 中。
    <System.ComponentModel.BrowsableAttribute(False)>
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>
    Public ReadOnly Property TransmDownRegion() As Rectangle
        Get
            Return _TransmDownRegion
        End Get
    End Property

    ''' <summary>
    ''' In a merge, the step waits for every input to be Complete. With two inputs where only one is
    ''' Complete, it exits unchanged. With no inputs, the loop runs zero times and the step
    ''' proceeds.
    ''' </summary>
    Private Sub SFC_TransmAction_Action(ByVal sender As Object) Handles MyBase.Active '动作

        If InMerge = True Then '如果是合并

            For i As Integer = 0 To InAnchor.Count - 1

                If InAnchor.Item(i).State <> StateType.Complete Then

                    Exit Sub

                End If

            Next

        End If

        State = StateType.TransmUp '设置状态

        OnActionUp()

    End Sub

    Private Sub SFC_TransmAction_StopEx(sender As Object) Handles MyBase.StopEx
        ' If the final output slot is empty, the step returns before any state changes.
        If MyOutAnchor(MyOutAnchor.Length - 1) Is Nothing Then Exit Sub

        State = StateType.Complete

        '流程根节点测试
        For index1 As Integer = 0 To InAnchor.Count - 1
            For index2 As Integer = 0 To InAnchor.Item(index1).MyOutAnchor.Length - 1
                ' Select Case True takes the first matching case. An empty slot is skipped. A slot
                ' pointing to this step only resets the slot state. Any other step in the slot
                ' also has its own State reset to Idle.
                Select Case True
                    Case InAnchor.Item(index1).MyOutAnchor(index2) Is Nothing
                    Case InAnchor.Item(index1).MyOutAnchor(index2) Is Me
                        InAnchor.Item(index1).OutState(index2) = StateType.Idle
                    Case TypeOf InAnchor.Item(index1).MyOutAnchor(index2) Is SFC_Base
                        InAnchor.Item(index1).OutState(index2) = StateType.Idle
                        InAnchor.Item(index1).MyOutAnchor(index2).State = StateType.Idle
                    Case Else
                End Select
            Next
        Next

        ' All three branches do the same work. Each marks the final slot Complete and then hands
        ' activation to that target.
        Select Case True
            Case TypeOf MyOutAnchor(MyOutAnchor.Length - 1) Is SFC_TransmAction
                Dim Target As SFC_TransmAction = MyOutAnchor(MyOutAnchor.Length - 1)
                OutState(MyOutAnchor.Length - 1) = StateType.Complete
                ' A target with a lower Num is activated at once. For example, this Num 5 and
                ' target Num 3 calls OnActive. A target with Num 7 is only set to Active.
                If Num > Target.Num Then
                    Target.OnActive()
                Else
                    Target.State = StateType.Active
                End If
            Case TypeOf MyOutAnchor(MyOutAnchor.Length - 1) Is SFC_TransmActTran
                Dim Target As SFC_TransmActTran = MyOutAnchor(MyOutAnchor.Length - 1)
                OutState(MyOutAnchor.Length - 1) = StateType.Complete
                If Num > Target.Num Then
                    Target.OnActive()
                Else
                    Target.State = StateType.Active
                End If
            Case TypeOf MyOutAnchor(MyOutAnchor.Length - 1) Is SFC_Base
                Dim Target As SFC_Base = MyOutAnchor(MyOutAnchor.Length - 1)
                OutState(MyOutAnchor.Length - 1) = StateType.Complete
                If Num > Target.Num Then
                    Target.OnActive()
                Else
                    Target.State = StateType.Active
                End If
            Case Else
        End Select

        ' Inputs go Idle only after activation has been passed on.
        For index As Integer = 0 To InAnchor.Count - 1
            InAnchor.Item(index).State = StateType.Idle
        Next

    End Sub

    ''' <summary>
    ''' Uses the same reset logic as StopEx but sends activation to every output except the last.
    ''' </summary>
    Private Sub SFC_TransmAction_TransmUpComplete(sender As Object) Handles Me.TransmUpComplete

        State = StateType.Complete

        '流程根节点测试
        For index1 As Integer = 0 To InAnchor.Count - 1
            For index2 As Integer = 0 To InAnchor.Item(index1).MyOutAnchor.Length - 1
                Select Case True
                    Case InAnchor.Item(index1).MyOutAnchor(index2) Is Nothing
                    Case InAnchor.Item(index1).MyOutAnchor(index2) Is Me
                        InAnchor.Item(index1).OutState(index2) = StateType.Idle
                    Case TypeOf InAnchor.Item(index1).MyOutAnchor(index2) Is SFC_Base
                        InAnchor.Item(index1).OutState(index2) = StateType.Idle
                        InAnchor.Item(index1).MyOutAnchor(index2).State = StateType.Idle
                    Case Else
                End Select
            Next
        Next

        '除最后一个外，其他的激活判断。最后一个是结束的，在for后验证结束类型
        For index As Integer = 0 To MyOutAnchor.Length - 2
            ' The loop runs up to Length minus 2, so the final slot is never visited. With three
            ' slots, indices 0 and 1 are checked. With one slot, none are.
            Select Case True
                Case TypeOf MyOutAnchor(index) Is SFC_TransmAction
                    Dim Target As SFC_TransmAction = MyOutAnchor(index)
                    OutState(index) = StateType.Complete
                    If Num > Target.Num Then
                        Target.OnActive()
                        ' After an immediate activation, the loop moves to the next output while
                        ' the target is not yet Complete. A target that finished synchronously
                        ' ends the loop.
                        If Target.State <> StateType.Complete Then
                            '如果生成主动动作，但是动作未结束，继续循环。
                            Continue For
                        End If
                        Exit For
                    Else
                        Target.State = StateType.Active
                    End If
                Case TypeOf MyOutAnchor(index) Is SFC_TransmActTran
                    Dim Target As SFC_TransmActTran = MyOutAnchor(index)
                    OutState(index) = StateType.Complete
                    If Num > Target.Num Then
                        Target.OnActive()
                        ' For this target type, reaching TransmUp ends the loop. Any other state
                        ' continues to the next output.
                        If Target.State <> StateType.TransmUp Then
                            '如果生成主动动作，但是动作未结束，继续循环。
                            Continue For
                        End If
                        Exit For
                    Else
                        Target.State = StateType.Active
                    End If
                ' Plain steps never end the loop early.
                Case TypeOf MyOutAnchor(index) Is SFC_Base
                    Dim Target As SFC_Base = MyOutAnchor(index)
                    OutState(index) = StateType.Complete
                    If Num > Target.Num Then
                        Target.OnActive()
                    Else
                        Target.State = StateType.Active
                    End If
                Case Else
            End Select
        Next

        ' Runs even if the loop above exited early.
        For index As Integer = 0 To InAnchor.Count - 1
            InAnchor.Item(index).State = StateType.Idle
        Next

    End Sub

#End Region

End Class
