' Implements the initial step of a sequential function chart control. When the base raises Active,
' it marks itself Complete and hands activation to the controls held in MyOutAnchor. When the base
' raises StopEx, it does the same for the single control in the last MyOutAnchor slot. Both
' handlers treat each target the same way: they set the matching OutState slot to Complete, then
' run a target whose Num is lower than this control's Num through OnActive, and only give any
' other target the Active state. The anchor and region properties are read-only and hidden from
' the designer and IntelliSense.
Imports System.ComponentModel
<System.ComponentModel.DefaultEvent("Active")> Public Class SFC_Init
    Inherits SFC_Base
    Sub New()
        ' Tags the instance with ControlType.Init through the base constructor.
        MyBase.New(ControlType.Init)

    End Sub

    ''' <summary>
    ''' 输入点，用于程序自动连接。
    ''' </summary>
    <Browsable(False)> _
    <EditorBrowsable(EditorBrowsableState.Never)> Public ReadOnly Property InAnchorPos() As System.Drawing.PointF
        Get
            Return _InAnchorPos
        End Get
    End Property
    Private _InAnchorPos As System.Drawing.PointF

    <Browsable(False)> _
    <EditorBrowsable(EditorBrowsableState.Never)> Public ReadOnly Property InAnchor() As SFC_Base
        Get
            Return _InAnchor
        End Get
    End Property
    Private _InAnchor As SFC_Base

    ''' <summary>
    ''' 强制停止事件
    ''' </summary>
    <Browsable(False)> _
Public Event StopExActive(ByVal sender As Object)

    ''' <summary>
    ''' 强制停止事件锚点，连接该SFC控件，使用在控件与程序控制连接时。
    ''' </summary>
    <Browsable(False)> _
    <EditorBrowsable(EditorBrowsableState.Never)> Public Property StopExAnchor() As SFC_Base
        Get
            ' Reads and writes go straight to the base, so the attributes above only change how
            ' the member is shown, not where the value lives.
            Return MyBase.StopExAnchor
        End Get
        Set(ByVal Value As SFC_Base)
            MyBase.StopExAnchor = Value
        End Set
    End Property

    Private _InAnchorRegion As Rectangle
    ''' <summary>
    ''' 进入锚点，与PLC连接锚点区域
    ''' </summary>
    <Browsable(False)> _
    <EditorBrowsable(EditorBrowsableState.Never)> Public ReadOnly Property InAnchorRegion() As System.Drawing.Rectangle
        Get
            Return _InAnchorRegion
        End Get
    End Property

    ''' <summary>
    ''' 标记上矩形区域，与上一个控件连接。
    ''' </summary>
    <Browsable(False)> _
    <EditorBrowsable(EditorBrowsableState.Never)> Public ReadOnly Property MarkUpRegion() As System.Drawing.Rectangle
        Get
            Return _MarkUpRegion
        End Get
    End Property
    Private _MarkUpRegion As System.Drawing.Rectangle

    ''' <summary>
    ''' 传送上矩形域，与上一个控件连接。
    ''' </summary>
    <Browsable(False)> _
    <EditorBrowsable(EditorBrowsableState.Never)> Public ReadOnly Property TransmUpRegion() As System.Drawing.Rectangle
        Get
            Return _TransmUpRegion
        End Get
    End Property
    Private _TransmUpRegion As System.Drawing.Rectangle

    ''' <summary>
    ''' 传送下矩形域，与下一个控件连接。
    ''' </summary>
    <Browsable(False)> _
    <EditorBrowsable(EditorBrowsableState.Never)> Public ReadOnly Property TransmDownRegion() As System.Drawing.Rectangle
        Get
            Return _TransmDownRegion
        End Get
    End Property
    Private _TransmDownRegion As System.Drawing.Rectangle

    ''' <summary>
    ''' Handles the forced-stop path. Only the last MyOutAnchor slot is considered, and when that
    ''' slot is Nothing nothing happens, not even the Complete state. There is no early exit here
    ''' because only one target is visited.
    ''' </summary>
    Private Sub SFC_Init_StopEx(ByVal sender As Object) Handles MyBase.StopEx
        If Me.MyOutAnchor(Me.MyOutAnchor.Length - 1) IsNot Nothing Then
            Me.State = StateType.Complete

            Dim TransmActionTarget As SFC_TransmAction
            Dim TransmActTranTarget As SFC_TransmActTran
            Dim Target As SFC_Base

            ' Cases are tested top to bottom and the first TypeOf that matches wins, so the two
            ' transfer types must stay ahead of the SFC_Base case. The three branches otherwise
            ' run the same steps.
            Select Case True
                Case TypeOf Me.MyOutAnchor(Me.MyOutAnchor.Length - 1) Is SFC_TransmAction
                    TransmActionTarget = Me.MyOutAnchor(Me.MyOutAnchor.Length - 1)
                    Me.OutState(Me.MyOutAnchor.Length - 1) = StateType.Complete
                    ' Example: with Me.Num = 5 and a target Num of 3, OnActive runs the target
                    ' now; with a target Num of 7, the target is only put in the Active state and
                    ' is not run here.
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
    ''' Handles the base Active event. This step completes at once, then each output slot from 0 to
    ''' Length - 2 is activated in order, leaving the last slot to the forced-stop handler. Example:
    ''' with three slots, indexes 0 and 1 are visited and index 2 is not; with one slot the loop
    ''' body never runs.
    ''' </summary>
    Private Sub SFC_Init_Action(ByVal sender As Object) Handles MyBase.Active
        Dim TransmActionTarget As SFC_TransmAction
        Dim TransmActTranTarget As SFC_TransmActTran
        Dim Target As SFC_Base
        Me.State = StateType.Complete

        For i As Integer = 0 To Me.MyOutAnchor.Length - 2
            ' A slot holding Nothing matches no case and is skipped without touching its OutState.
            Select Case True
                Case TypeOf Me.MyOutAnchor(i) Is SFC_TransmAction
                    TransmActionTarget = Me.MyOutAnchor(i)
                    Me.OutState(i) = StateType.Complete
                    If Me.Num > TransmActionTarget.Num Then
                        TransmActionTarget.OnActive()
                        ' This check applies only after a direct OnActive call: if the transfer
                        ' action finished at once, the remaining outputs are not visited.
                        If TransmActionTarget.State = StateType.Complete Then Exit For
                    Else
                        TransmActionTarget.State = StateType.Active
                    End If
                Case TypeOf Me.MyOutAnchor(i) Is SFC_TransmActTran
                    TransmActTranTarget = Me.MyOutAnchor(i)
                    Me.OutState(i) = StateType.Complete
                    If Me.Num > TransmActTranTarget.Num Then
                        TransmActTranTarget.OnActive()
                        ' Likewise, a transfer target that ends in TransmUp after running stops
                        ' the walk over the remaining outputs.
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

        Next i

    End Sub

End Class
