' Defines an action step that, unlike SFC_Action, does not finish when Active fires. Active only
' marks it Active, and completion waits until a caller invokes OnTransmDownComplete. That call
' raises TransmDownComplete, whose handler completes the step, returns predecessors to Idle and
' starts successors in slots 0 to Length-2. StopEx drives the successor in the last slot.
' Successors with a lower Num than this step are started through OnActive; others are only flagged
' Active.
Imports System.ComponentModel

<System.ComponentModel.DefaultEvent("Active")> _
Public Class SFC_ActionTransm
    Inherits SFC_Base
    '无跳转区域：动作控制块的区域分上区域和下区域，如图
    Private _TransmUpRegion As Rectangle

    Sub New()
        MyBase.New(SFC_Base.ControlType.ActionTransm)
    End Sub

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> Public ReadOnly Property TransmUpRegion() As Rectangle
        Get
            Return _TransmUpRegion
        End Get
    End Property

    Private Sub SFC_ActionTransm_Action(sender As Object) Handles Me.Active
        ' Completion is deferred to the TransmDownComplete handler.
        State = StateType.Active
    End Sub
    Private Sub SFC_ActionTransm_StopEx(sender As Object) Handles Me.StopEx

        ' With no StopEx target in the last slot, the step stays unchanged.
        If MyOutAnchor(MyOutAnchor.Length - 1) Is Nothing Then Exit Sub

        State = StateType.Complete

        Select Case True
            Case TypeOf MyOutAnchor(MyOutAnchor.Length - 1) Is SFC_TransmAction
                Dim myObj As SFC_TransmAction = MyOutAnchor(MyOutAnchor.Length - 1)
                OutState(MyOutAnchor.Length - 1) = StateType.Complete
                ' Same Num rule as the other successors: a lower target Num means immediate
                ' OnActive; otherwise the target only waits as Active.
                If Num > myObj.Num Then
                    myObj.OnActive()
                Else
                    myObj.State = StateType.Active
                End If

            Case TypeOf MyOutAnchor(MyOutAnchor.Length - 1) Is SFC_TransmActTran
                Dim myObj As SFC_TransmActTran = MyOutAnchor(MyOutAnchor.Length - 1)
                OutState(MyOutAnchor.Length - 1) = StateType.Complete
                If Num > myObj.Num Then
                    myObj.OnActive()
                Else
                    myObj.State = StateType.Active
                End If

            Case TypeOf MyOutAnchor(MyOutAnchor.Length - 1) Is SFC_Base
                Dim myObj As SFC_Base = MyOutAnchor(MyOutAnchor.Length - 1)
                OutState(MyOutAnchor.Length - 1) = StateType.Complete
                If Num > myObj.Num Then
                    myObj.OnActive()
                Else
                    myObj.State = StateType.Active
                End If
            Case Else
        End Select

    End Sub
    ''' <summary>
    ''' Hidden from the property grid; raised only through OnTransmDownComplete in this class.
    ''' </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.Description("下传输完成事件"), System.ComponentModel.Category("流程控制")> Public Event TransmDownComplete(sender As Object)

    ''' <summary>
    ''' Public entry point that ends the step; RaiseEvent runs the handler synchronously, so the
    ''' handler below has finished when this returns.
    ''' </summary>
    Public Sub OnTransmDownComplete()
        RaiseEvent TransmDownComplete(Me)
    End Sub
    Private Sub SFC_ActionTransm_TransmDownComplete(sender As Object) Handles Me.TransmDownComplete
        State = StateType.Complete
        '设置所有父节点为空闲状态
        Dim i As Integer
        Dim j As Integer
        ' Each predecessor goes Idle, and its first out slot pointing at this step is reset to
        ' Idle.
        For i = 0 To InAnchor.Count - 1
            InAnchor(i).State = StateType.Idle
            For j = 0 To InAnchor(i).MyOutAnchor.Length - 1
                If InAnchor(i).MyOutAnchor(j) Is Me Then
                    InAnchor(i).OutState(j) = StateType.Idle
                    Exit For
                End If
            Next
        Next
        ' Slots are walked in index order, so a failed transfer at index i leaves the later
        ' successors inactive.
        For i = 0 To MyOutAnchor.Length - 2
            '只能取下行，不能取行间
            Select Case True
                Case TypeOf MyOutAnchor(i) Is SFC_TransmAction
                    Dim myObj As SFC_TransmAction = MyOutAnchor(i)
                    OutState(i) = StateType.Complete
                    If Num > myObj.Num Then
                        myObj.OnActive()
                        If myObj.State = StateType.Complete Then
                            Exit Sub '跳转失败，不再继续
                        End If
                    Else
                        myObj.State = StateType.Active
                    End If
                Case TypeOf MyOutAnchor(i) Is SFC_TransmActTran
                    Dim myObj As SFC_TransmActTran = MyOutAnchor(i)
                    OutState(i) = StateType.Complete
                    If Num > myObj.Num Then
                        myObj.OnActive()
                        ' A SFC_TransmActTran left in TransmUp after OnActive stops the walk, as
                        ' Complete does for SFC_TransmAction.
                        If myObj.State = StateType.TransmUp Then
                            Exit Sub '跳转失败，不再继续
                        End If
                    Else
                        myObj.State = StateType.Active
                    End If
                ' Nothing slots match no Case and are skipped.
                Case TypeOf MyOutAnchor(i) Is SFC_Base
                    Dim myObj As SFC_Base = MyOutAnchor(i)
                    OutState(i) = StateType.Complete
                    If Num > myObj.Num Then
                        myObj.OnActive()
                    Else
                        myObj.State = StateType.Active
                    End If
            End Select
        Next
    End Sub
End Class
