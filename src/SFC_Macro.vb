' Implements a macro step that drives an inner SFC_UserControl panel and only completes once that
' panel reports ProStop. Each Active event from the base looks at the inner panel's run state and
' starts, pauses, works or stops it. The step stays Active until OnTransmDownComplete raises
' TransmDownComplete, either because no panel is assigned or because the inner panel reached
' ProStop. That event's handler resets the controls in InAnchor to Idle and activates the outputs
' with the same Num rule as the initial step, while StopEx handles the last output slot alone.
Imports System.ComponentModel
<System.ComponentModel.DefaultEvent("Active")> Public Class SFC_Macro
    Inherits SFC_Base

    <Browsable(False)> _
    Public Event StopExActive(ByVal sender As Object)
    Private _MarkUpRegion As System.Drawing.Rectangle
    Private _MarkDownRegion As System.Drawing.Rectangle
    Private _TransmUpRegion As System.Drawing.Rectangle
    Private _TransmDownRegion As System.Drawing.Rectangle

    <Browsable(False)> _
    <EditorBrowsable(EditorBrowsableState.Never)> Public Property StopExAnchor() As SFC_Base
        Get
            ' The value lives in the base; the wrapper only adds the attributes that hide it from
            ' the designer and IntelliSense.
            Return MyBase.StopExAnchor
        End Get
        Set(ByVal Value As SFC_Base)
            MyBase.StopExAnchor = Value
        End Set
    End Property

    <Browsable(False)> _
    <EditorBrowsable(EditorBrowsableState.Never)> Public ReadOnly Property MarkUpRegion() As System.Drawing.Rectangle
        Get
            Return _MarkUpRegion
        End Get
    End Property

    <Browsable(False)> _
    <EditorBrowsable(EditorBrowsableState.Never)> Public ReadOnly Property MarkDownRegion() As System.Drawing.Rectangle
        Get
            Return _MarkDownRegion
        End Get
    End Property

    <Browsable(False)> _
    <EditorBrowsable(EditorBrowsableState.Never)> Public ReadOnly Property TransmUpRegion() As System.Drawing.Rectangle
        Get
            Return _TransmUpRegion
        End Get
    End Property

    <Browsable(False)> _
    <EditorBrowsable(EditorBrowsableState.Never)> Public ReadOnly Property TransmDownRegion() As System.Drawing.Rectangle
        Get
            Return _TransmDownRegion
        End Get
    End Property

    Sub New()
        ' Tags the instance with ControlType.Macro through the base constructor.
        MyBase.New(ControlType.Macro)


    End Sub

    ''' <summary>
    ''' Raised only through OnTransmDownComplete; this class handles it itself in
    ''' SFC_Macro_TransmDownComplete to finish the step.
    ''' </summary>
    <Browsable(False)> _
    <System.ComponentModel.Category("流程控制"), _
    System.ComponentModel.Description("下传输完成事件")> Public Event TransmDownComplete(ByVal sender As Object)


    '宏SFC容器。
    <Browsable(True), Category("流程控制"), _
    Description("宏容器盘")> Public Property MacroPanl() As SFC_UserControl
        Get
            Return MyMacroPanl
        End Get
        Set(ByVal value As SFC_UserControl)
            ' Compared by reference, so assigning the panel already held changes nothing.
            If value IsNot MyMacroPanl Then
                '对控件原始值进行操作
                MyMacroPanl = value
            End If
        End Set
    End Property
    Private MyMacroPanl As SFC_UserControl
    ''' <summary>
    ''' Sets Active rather than Complete because completion happens only in the TransmDownComplete
    ''' handler. Each Active event that arrives meanwhile takes the branch for the inner panel's
    ''' current state.
    ''' </summary>
    Private Sub SFC_Macro_Action(ByVal sender As Object) Handles MyBase.Active
        Me.State = StateType.Active

        If MacroPanl IsNot Nothing Then

            ' Stop starts the inner panel once Init succeeds. Run forwards a Wait from Panl before
            ' calling Work. Wait resumes the inner panel only while Panl is in Run. ProStop stops
            ' the panel and finishes this step. Any other state does nothing.
            Select Case MacroPanl.SfC_Panl1.State
                Case SFC_Panle.RunStateType.Stop
                    '如果下传升级成功，则启动控件，否则不启动。
                    If MacroPanl.SfC_Panl1.Init = False Then Exit Sub
                    MacroPanl.SfC_Panl1.Start()

                Case SFC_Panle.RunStateType.Run
                    If Panl IsNot Nothing Then
                        If Panl.State = SFC_Panle.RunStateType.Wait Then
                            ' Puts the inner panel into Wait while Panl is waiting; Work is still
                            ' called afterwards either way.
                            MacroPanl.SfC_Panl1.Wait()
                        End If
                    End If
                    MacroPanl.SfC_Panl1.Work()
                Case SFC_Panle.RunStateType.Wait
                    If Panl IsNot Nothing Then
                        If Panl.State = SFC_Panle.RunStateType.Run Then
                            ' A missing Panl, or one not in Run, leaves the inner panel waiting.
                            MacroPanl.SfC_Panl1.Start()
                        End If
                    End If
                Case SFC_Panle.RunStateType.ProStop
                    MacroPanl.SfC_Panl1.Stop()
                    ' Stop is called before the event, so the inner panel is already halted when
                    ' the outputs are activated.
                    Me.OnTransmDownComplete()
            End Select
        Else
            ' With no panel assigned, the macro completes at once and passes activation straight
            ' on.
            Me.OnTransmDownComplete()
        End If
    End Sub

    Public Sub OnTransmDownComplete()
        RaiseEvent TransmDownComplete(Me)
    End Sub

    ''' <summary>
    ''' Same forced-stop routine as the initial step: only the last output slot is used, and a
    ''' Nothing there leaves the state untouched. Example: Me.Num = 4 with a target Num of 2 runs
    ''' the target through OnActive; a target Num of 9 only marks it Active.
    ''' </summary>
    Private Sub SFC_Macro_StopEx(ByVal sender As Object) Handles MyBase.StopEx
        If Me.MyOutAnchor(Me.MyOutAnchor.Length - 1) IsNot Nothing Then
            Me.State = StateType.Complete

            Dim TransmActionTarget As SFC_TransmAction
            Dim TransmActTranTarget As SFC_TransmActTran
            Dim Target As SFC_Base

            Select Case True
                Case TypeOf Me.MyOutAnchor(Me.MyOutAnchor.Length - 1) Is SFC_TransmAction
                    TransmActionTarget = Me.MyOutAnchor(Me.MyOutAnchor.Length - 1)
                    Me.OutState(Me.MyOutAnchor.Length - 1) = StateType.Complete
                    If Me.Num > TransmActionTarget.Num Then
                        TransmActionTarget.OnActive()
                    Else
                        TransmActionTarget.State = StateType.Active
                    End If
                Case TypeOf Me.MyOutAnchor(Me.MyOutAnchor.Length - 1) Is SFC_TransmActTran
                    TransmActTranTarget = Me.MyOutAnchor(Me.MyOutAnchor.Length - 1)
                    Me.OutState(Me.MyOutAnchor.Length - 1) = StateType.Complete
                    If Me.Num > TransmActTranTarget.Num Then
                        TransmActTranTarget.OnActive()
                    Else
                        TransmActTranTarget.State = StateType.Active
                    End If
                Case TypeOf Me.MyOutAnchor(Me.MyOutAnchor.Length - 1) Is SFC_Base
                    Target = Me.MyOutAnchor(Me.MyOutAnchor.Length - 1)
                    Me.OutState(Me.MyOutAnchor.Length - 1) = StateType.Complete
                    If Me.Num > Target.Num Then
                        Target.OnActive()
                    Else
                        Target.State = StateType.Active
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Finishes the macro step. It first releases the controls in InAnchor, then activates outputs
    ''' 0 to Length - 2, keeping the last slot for StopEx.
    ''' </summary>
    Private Sub SFC_Macro_TransmDownComplete(ByVal sender As Object) Handles Me.TransmDownComplete
        Dim TransmActionTarget As SFC_TransmAction
        Dim TransmActTranTarget As SFC_TransmActTran
        Dim Target As SFC_Base
        Me.State = StateType.Complete

        '执行入口操作
        For j As Integer = 0 To Me.InAnchor.Count - 1
            ' Each InAnchor control goes Idle. The scan below then resets only the first of its
            ' output slots that points back to this macro, so a control that lists it twice keeps
            ' the later slot's state.
            Me.InAnchor(j).State = StateType.Idle
            For i As Integer = 0 To Me.InAnchor(j).MyOutAnchor.Length - 1
                If Me.InAnchor(j).MyOutAnchor(i) Is Me Then
                    Me.InAnchor(j).OutState(i) = StateType.Idle
                    Exit For
                End If
            Next
        Next

        '执行出口操作
        For i As Integer = 0 To Me.MyOutAnchor.Length - 2
            ' The first matching TypeOf wins, so the transfer types stay ahead of SFC_Base; a
            ' Nothing slot matches none and is skipped.
            Select Case True
                Case TypeOf Me.MyOutAnchor(i) Is SFC_TransmAction
                    TransmActionTarget = Me.MyOutAnchor(i)
                    Me.OutState(i) = StateType.Complete
                    If Me.Num > TransmActionTarget.Num Then
                        TransmActionTarget.OnActive()
                        ' Stops visiting further outputs when a directly run transfer action is
                        ' already Complete, as in the initial step.
                        If TransmActionTarget.State = StateType.Complete Then Exit For
                    Else
                        TransmActionTarget.State = StateType.Active
                    End If
                Case TypeOf Me.MyOutAnchor(i) Is SFC_TransmActTran
                    TransmActTranTarget = Me.MyOutAnchor(i)
                    Me.OutState(i) = StateType.Complete
                    If Me.Num > TransmActTranTarget.Num Then
                        TransmActTranTarget.OnActive()
                        ' Likewise stops when a directly run transfer target ends in TransmUp;
                        ' targets that are only set to Active never stop the walk.
                        If TransmActTranTarget.State = StateType.TransmUp Then Exit For
                    Else
                        TransmActTranTarget.State = StateType.Active
                    End If
                Case TypeOf Me.MyOutAnchor(i) Is SFC_Base
                    Target = Me.MyOutAnchor(i)
                    Me.OutState(i) = StateType.Complete
                    If Me.Num > Target.Num Then
                        Target.OnActive()
                    Else
                        Target.State = StateType.Active
                    End If
            End Select
        Next
    End Sub

End Class
