' Defines the Action step of an SFC chart. When Active fires, the step completes itself, returns
' its predecessors to Idle and hands control to its successors. StopEx instead hands control to
' the successor in its last out slot. That last MyOutAnchor slot is reserved for StopEx, so the
' Active path walks only slots 0 to Length-2. A successor is started at once with OnActive when
' its Num is lower than this step's; otherwise it is only flagged Active.
Imports System.ComponentModel

<System.ComponentModel.DefaultEvent("Active")> _
Public Class SFC_Action
    Inherits SFC_Base
    '无跳转区域：动作控制块的区域分上区域和下区域，如图
    Private _TransmUpRegion As Rectangle

    '无跳转区域：动作控制块的区域分上区域和下区域，如图
    Private _TransmDownRegion As Rectangle

    Sub New()
        MyBase.New(SFC_Base.ControlType.Action)
    End Sub

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> Public ReadOnly Property TransmUpRegion() As Rectangle
        Get
            Return _TransmUpRegion
        End Get
    End Property

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> Public ReadOnly Property TransmDownRegion() As Rectangle
        Get
            Return _TransmDownRegion
        End Get
    End Property

    Private Sub SFC_Action_StopEx(sender As Object) Handles Me.StopEx
        ' Nothing in the last slot means there is no StopEx target, so the step keeps its current
        ' state.
        If MyOutAnchor(MyOutAnchor.Length - 1) Is Nothing Then Exit Sub

        State = StateType.Complete

        ' Select Case True takes the first Case whose TypeOf test is true, so the SFC_Base branch
        ' handles only targets that are neither of the two transfer types.
        Select Case True
            Case TypeOf MyOutAnchor(MyOutAnchor.Length - 1) Is SFC_TransmAction
                Dim myObj As SFC_TransmAction = MyOutAnchor(MyOutAnchor.Length - 1)
                OutState(MyOutAnchor.Length - 1) = StateType.Complete
                ' For example, this Num 5 with target Num 3 calls OnActive now; with target Num 7
                ' the target only gets State Active.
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
    Private Sub SFC_Action_Action(sender As Object) Handles Me.Active
        State = StateType.Complete
        '动作完成，只能转换下行，设置SFC_Action及其父节点状态
        '设置所有父节点为空闲状态
        Dim i As Integer
        Dim j As Integer

        ' Because of Exit For, only the first out slot of each predecessor that references this
        ' step is reset to Idle.
        For i = 0 To InAnchor.Count - 1
            InAnchor(i).State = StateType.Idle
            For j = 0 To InAnchor(i).MyOutAnchor.Length - 1
                If InAnchor(i).MyOutAnchor(j) Is Me Then
                    InAnchor(i).OutState(j) = StateType.Idle
                    Exit For
                End If
            Next
        Next


        ' With Length 1 the loop runs no iterations; a Nothing slot matches no Case and is
        ' skipped.
        For i = 0 To MyOutAnchor.Length - 2
            '只能取下行，不能取行间
            Select Case True
                Case TypeOf MyOutAnchor(i) Is SFC_TransmAction
                    Dim myObj As SFC_TransmAction = MyOutAnchor(i)
                    OutState(i) = StateType.Complete
                    If Num > myObj.Num Then
                        myObj.OnActive()
                        ' If the SFC_TransmAction is Complete right after OnActive, the remaining
                        ' successors are left untouched.
                        If myObj.State = StateType.Complete Then Exit Sub '跳转失败，不再继续
                    Else
                        myObj.State = StateType.Active
                    End If

                Case TypeOf MyOutAnchor(i) Is SFC_TransmActTran
                    Dim myObj As SFC_TransmActTran = MyOutAnchor(i)
                    OutState(i) = StateType.Complete
                    If Num > myObj.Num Then
                        myObj.OnActive()
                        ' For SFC_TransmActTran the stop condition is State TransmUp rather than
                        ' Complete.
                        If myObj.State = StateType.TransmUp Then Exit Sub '跳转失败，不再继续
                    Else
                        myObj.State = StateType.Active
                    End If

                Case TypeOf MyOutAnchor(i) Is SFC_Base
                    Dim myObj As SFC_Base = MyOutAnchor(i)
                    OutState(i) = StateType.Complete
                    If Num > myObj.Num Then myObj.OnActive() Else myObj.State = StateType.Active

            End Select
        Next i
    End Sub
    <Browsable(False)> Public Event StopExActive(sender As Object)

    ''' <summary>
    ''' Forwards to the base StopExAnchor while hiding it from the property grid and IntelliSense.
    ''' </summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
Public Property StopExAnchor() As SFC_Base
        Get
            Return MyBase.StopExAnchor
        End Get
        Set(value As SFC_Base)
            MyBase.StopExAnchor = value
        End Set
    End Property

End Class
