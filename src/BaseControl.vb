' Draws and edits one block in a chart of linked controls. The ControlType passed to the
' constructor fixes the block's size, where its anchors, mark bands and transmission boxes sit,
' and how Paint draws them. Outgoing links live in an eleven-slot array: slots 0 to 9 back
' OutAnchor to OutAnchor9 and slot 10 backs StopExAnchor. AddControl keeps each target's InAnchor
' list in step with that array and enforces which target types may share the slots. MouseDown sets
' the selection flags, MouseMove and MouseDoubleClick act on them, and MouseUp, LostFocus and
' MouseLeave clear them. State chooses the colors and fills Paint uses.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.Design
Imports Garretor.App

''' <summary>
''' 基础显示控件
''' </summary>
<Designer(GetType(BaseDesigner))>
Public MustInherit Class BaseControl
    Inherits Control

    ''' <summary>
    ''' Holds the negated position of the last mouse press inside this control. MouseMove adds it to
    ''' the screen cursor position to get where the block's top-left corner belongs, so the block
    ''' keeps the same grip point while it is dragged.
    ''' </summary>
    Private mouse_offset As Point
    Friend MouseLoc As Point
    Friend f As MacroForm
    ''' <summary>
    ''' ParentChanged sets this to the parent when the parent is an SFC_Panl, and to Nothing
    ''' otherwise. AddControl calls OnCheckEvent on it after each link change and skips the call
    ''' while it is Nothing.
    ''' </summary>
    Public Panl As SFC_Panl
    ''' <summary>
    ''' These three flags back IsSelect, IsInSelect and IsOutSelect. MouseDown sets them from the
    ''' region that was hit, and MouseUp, LostFocus and MouseLeave clear them.
    ''' </summary>
    Private MyIsSelect As Boolean
    Private MyInIsSelect As Boolean
    Private MyOutIsSelect As Boolean
    ''' <summary>
    ''' The constructor fixes this value. The size limits, every region property, Paint and
    ''' MouseDown all branch on it.
    ''' </summary>
    Public ReadOnly [Type] As ControlType
    ''' <summary>
    ''' Stays at -1 until Num is first given a non-negative value. The setter never writes a
    ''' negative, so the value can't return to -1.
    ''' </summary>
    Private MyNum As Integer = -1
    ''' <summary>
    ''' A block starts Idle, which OutColor maps to black.
    ''' </summary>
    Private MyState As StateType = StateType.Idle
    ''' <summary>
    ''' Both line sides start as Right, and double-clicking an anchor flips the matching one.
    ''' </summary>
    Private MyDirSelect As LineType = LineType.Right
    Private MyOutDirSelect As LineType = LineType.Right
    ''' <summary>
    ''' Every block has this fixed width in pixels. The size limits pin Width to it, and the drawing
    ''' code centres on x = 50, which is half of it.
    ''' </summary>
    Friend Const TotalWidth As Integer = 100
    Friend Const AnchorWidth As Integer = 8
    Friend Const MarkWidth As Integer = 3
    ''' <summary>
    ''' Sets the alpha for the translucent fills of an active transmission box and of an out anchor
    ''' that has a stop-handling link. It is lighter than the 128 used for the mark bands.
    ''' </summary>
    Friend Const ColorAlpha As Integer = 75
    Private MyTextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    ''' <summary>
    ''' Holds the blocks whose output slots point at this block. Only AddControl on those blocks
    ''' adds or removes entries, so the list mirrors their MyOutAnchor arrays.
    ''' </summary>
    Private _InAnchor As New List(Of BaseControl)
    Friend ReadOnly InAnchorText As New List(Of String)
    Friend ReadOnly InAnchorColor As New List(Of Color)
    Friend ReadOnly OutAnchorText As New List(Of String)
    Friend ReadOnly OutAnchorColor As New List(Of Color)
    ''' <summary>
    ''' Eleven slots, indexes 0 to 10: 0 to 9 back OutAnchor to OutAnchor9, and 10 backs
    ''' StopExAnchor. Loops that run to Length - 2 cover only slots 0 to 9, so the stop-handling
    ''' link is left out of the counts and type checks.
    ''' </summary>
    Friend MyOutAnchor(10) As BaseControl
    Friend OutState(10) As StateType

    <Browsable(True), Description("选中"), Category("流程控制")>
    Public Property IsSelect As Boolean
        Get
            Return MyIsSelect
        End Get
        Friend Set(ByVal value As Boolean)
            ' Repaints only when the value changes. The mouse handlers assign these flags on every
            ' press, release and leave, and an unchanged assignment costs no redraw.
            If MyIsSelect <> value Then
                MyIsSelect = value
                Refresh()
            End If
        End Set
    End Property

    <Browsable(True), Description("输入锚点选中"), Category("流程控制")>
    Public Property IsInSelect As Boolean
        Get
            Return MyInIsSelect
        End Get
        Friend Set(ByVal value As Boolean)
            If MyInIsSelect <> value Then
                MyInIsSelect = value
                Refresh()
            End If
        End Set
    End Property

    <Browsable(True), Description("输出锚点选中"), Category("流程控制")>
    Public Property IsOutSelect As Boolean
        Get
            Return MyOutIsSelect
        End Get
        Friend Set(ByVal value As Boolean)
            If MyOutIsSelect <> value Then
                MyOutIsSelect = value
                Refresh()
            End If
        End Set
    End Property

    <Browsable(True), Description("激活事件"), Category("流程控制")>
    Public Event Active(ByVal sender As Object)

    ''' <summary>
    ''' Lets outside code raise Active for this block, passing the block itself as the sender.
    ''' </summary>
    Public Sub OnActive()
        RaiseEvent Active(Me)
    End Sub

    <Browsable(False), Description("停止处理事件")>
    Public Event StopEx(ByVal sender As Object)

    ''' <summary>
    ''' Lets outside code raise StopEx for this block, with the block as the sender.
    ''' </summary>
    Public Sub OnStopEx()
        RaiseEvent StopEx(Me)
    End Sub

    <Browsable(True), Description("状态改变事件"), Category("流程控制")>
    Public Event StateChange(ByVal sender As Object, ByVal State As StateType)

    ''' <summary>
    ''' Only the State setter calls this, after the field has changed, so a handler sees the same
    ''' new value in the argument and in State.
    ''' </summary>
    Friend Sub OnStateChange(ByVal State As StateType)
        RaiseEvent StateChange(Me, State)
    End Sub

    ''' <summary>
    ''' Protected Friend, so only derived types or this assembly can construct a block, and each
    ''' passes its own fixed ControlType.
    ''' </summary>
    Protected Friend Sub New(ByVal [Type] As ControlType)
        ' ResizeRedraw repaints on any size change, and OptimizedDoubleBuffer with
        ' AllPaintingInWmPaint keeps repaints during a drag from flickering.
        ' SupportsTransparentBackColor must be set before the next line, because WinForms rejects
        ' a transparent BackColor on a control without that style.
        SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        BackColor = Color.Transparent
        Me.[Type] = [Type]
        ' Minimum and maximum are set to the same value, which locks the size for each type. With
        ' TextHeight 33: Init, Finish and ProFinish get 33 + 12 + 1 = 46; Action and Macro get 33
        ' + 24 + 1 = 58; ActionTransm and TransmAction get 78.83, which CInt rounds to 79;
        ' TranActionTran gets 99.67, which rounds to 100.
        Select Case [Type]
            Case ControlType.Init
                MyBase.MaximumSize = New Size(TotalWidth, CInt(TextHeight + 12.0 + 1.0))
                MyBase.MinimumSize = New Size(TotalWidth, CInt(TextHeight + 12.0 + 1.0))
            Case ControlType.Finish, ControlType.ProFinish
                MyBase.MaximumSize = New Size(TotalWidth, CInt(TextHeight + 12.0 + 1.0))
                MyBase.MinimumSize = New Size(TotalWidth, CInt(TextHeight + 12.0 + 1.0))
            Case ControlType.Action
                MyBase.MaximumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 1.0))
                MyBase.MinimumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 1.0))
            Case ControlType.Macro
                MyBase.MaximumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 1.0))
                MyBase.MinimumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 1.0))
            Case ControlType.ActionTransm
                MyBase.MaximumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 12.5 + 8.333333333333334 + 1.0))
                MyBase.MinimumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 12.5 + 8.333333333333334 + 1.0))
            Case ControlType.TransmAction
                MyBase.MaximumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 12.5 + 8.333333333333334 + 1.0))
                MyBase.MinimumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 12.5 + 8.333333333333334 + 1.0))
            Case ControlType.TranActionTran
                MyBase.MaximumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 25.0 + 16.666666666666668 + 1.0))
                MyBase.MinimumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 25.0 + 16.666666666666668 + 1.0))
        End Select
    End Sub

    <Browsable(True), Description("排序后的编号"), Category("流程控制")>
    Public Property Num As Integer
        Get
            Return MyNum
        End Get
        Friend Set(ByVal value As Integer)
            ' Negative and unchanged values are ignored, so an invalid order number can't
            ' overwrite an existing one.
            If MyNum <> value AndAlso value >= 0 Then
                MyNum = value
            End If
        End Set
    End Property

    <Browsable(True), Description("暂停有效"), Category("流程控制")>
    Public Property WaitEnable As Boolean = True

    <Browsable(True), Description("输入锚点合并处理"), Category("流程控制")>
    Public ReadOnly Property InMerge As Boolean
        Get
            ' True when two or more blocks link into this one; with one predecessor or none it is
            ' False.
            Return InAnchor.Count > 1
        End Get
    End Property

    <Browsable(True), Description("状态"), Category("流程控制")>
    Public Property State As StateType
        Get
            Return MyState
        End Get
        Friend Set(ByVal value As StateType)
            ' StateChange is raised only on a real transition, so setting the same state twice
            ' raises it once. The setter doesn't repaint; Paint reads State whenever the control
            ' next draws.
            If value <> MyState Then
                MyState = value
                OnStateChange(MyState)
            End If
        End Set
    End Property

    <Browsable(True), Description("输出颜色"), Category("流程控制")>
    Public ReadOnly Property OutColor As Color
        Get
            Dim result As Color
            ' Every StateType member is mapped: Err to red; TransmUp, TransmDown and Active to
            ' green; Idle and Complete to black; ProStop to sky blue. Paint uses this color for
            ' outlines and text unless the block is selected.
            Select Case State
                Case StateType.Err
                    result = Color.Red
                Case StateType.TransmUp, StateType.TransmDown, StateType.Active
                    result = Color.Green
                Case StateType.Idle, StateType.Complete
                    result = Color.Black
                Case StateType.ProStop
                    result = Color.SkyBlue
            End Select
            Return result
        End Get
    End Property

    <Browsable(True), Description("输入绘制方向选择"), Category("流程控制")>
    Public Property InDirSelect As LineType
        Get
            Return MyDirSelect
        End Get
        Set(ByVal value As LineType)
            ' Repaints the parent rather than this control, because this control's own Paint never
            ' reads the line side.
            If value <> MyDirSelect Then
                MyDirSelect = value
                Parent?.Refresh()
            End If
        End Set
    End Property

    <Browsable(True), Description("输出绘制方向选择"), Category("流程控制")>
    Public Property OutDirSelect As LineType
        Get
            Return MyOutDirSelect
        End Get
        Set(ByVal value As LineType)
            If value <> MyOutDirSelect Then
                MyOutDirSelect = value
                Parent?.Refresh()
            End If
        End Set
    End Property

    ''' <summary>
    ''' TextHeight, TransmWidth, TransmHeight, TransmLineLength and AnchorLineLength are fixed pixel
    ''' sizes shared by every region calculation. For example, the main box of a TransmAction block
    ''' starts at 8 + 4 + 12 + 8 = 32.
    ''' </summary>
    Friend Shared ReadOnly Property TextHeight As Integer
        Get
            Return 33
        End Get
    End Property

    Friend Shared ReadOnly Property TransmWidth As Integer
        Get
            Return 33
        End Get
    End Property

    Friend Shared ReadOnly Property TransmHeight As Integer
        Get
            Return 12
        End Get
    End Property

    Friend Shared ReadOnly Property TransmLineLength As Integer
        Get
            Return 8
        End Get
    End Property

    Friend Shared ReadOnly Property AnchorLineLength As Integer
        Get
            Return 4
        End Get
    End Property

    <Browsable(True), Description("显示文本"), Category("外观"), Localizable(True)>
    Public Overrides Property Text As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            ' Invalidate queues a repaint rather than drawing at once, and setting the same text
            ' again doesn't repaint.
            If MyBase.Text <> value Then
                MyBase.Text = value
                Invalidate()
            End If
        End Set
    End Property

    <Browsable(True), Description("显示文本对齐方式"), Category("外观")>
    Public Property TextAlign As ContentAlignment
        Get
            Return MyTextAlign
        End Get
        Set(ByVal value As ContentAlignment)
            If MyTextAlign <> value Then
                MyTextAlign = value
                Invalidate()
            End If
        End Set
    End Property

    <Browsable(True), Description("输入锚点链接控件集合"), Category("流程控制")>
    Public ReadOnly Property InAnchor As List(Of BaseControl)
        Get
            ' Returns the live list rather than a copy, and AddControl on other blocks adds and
            ' removes entries through it.
            Return _InAnchor
        End Get
    End Property

    ''' <summary>
    ''' Counts only the filled output slots 0 to 9; the stop-handling link in slot 10 isn't counted.
    ''' For example, OutAnchor and OutAnchor3 set plus StopExAnchor gives 2.
    ''' </summary>
    Public Function GetOutAnchorCount() As Integer
        Dim count As Integer
        For i As Integer = 0 To MyOutAnchor.Length - 2
            If MyOutAnchor(i) IsNot Nothing Then
                count += 1
            End If
        Next
        Return count
    End Function

    <Browsable(True), Description("是否使用停止处理链接控件"), Category("流程控制")>
    Public ReadOnly Property StopExAnchorEN As Boolean
        Get
            ' True whenever slot 10 holds a block.
            Return StopExAnchor IsNot Nothing
        End Get
    End Property

    <Browsable(True), Description("停止处理链接控件"), Category("流程控制")>
    Public Property StopExAnchor As BaseControl
        Get
            Return MyOutAnchor(10)
        End Get
        Set(ByVal value As BaseControl)
            ' Goes through AddControl, so slot 10 updates the target's InAnchor list and follows
            ' the same target-type rules as the other slots. Assigning Nothing unlinks it.
            AddControl(value, 10)
        End Set
    End Property

    <Browsable(True), Description("输出锚点链接控件"), Category("流程控制"), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property OutAnchor As BaseControl
        Get
            Return MyOutAnchor(0)
        End Get
        Set(ByVal value As BaseControl)
            ' Each OutAnchorN setter forwards to AddControl with its own slot number. A value
            ' AddControl rejects leaves the slot unchanged and raises no error.
            AddControl(value, 0)
        End Set
    End Property

    <Browsable(True), Description("输出锚点链接控件1"), Category("流程控制")>
    Public Property OutAnchor1 As BaseControl
        Get
            Return MyOutAnchor(1)
        End Get
        Set(ByVal value As BaseControl)
            AddControl(value, 1)
        End Set
    End Property

    <Browsable(True), Description("输出锚点链接控件2"), Category("流程控制")>
    Public Property OutAnchor2 As BaseControl
        Get
            Return MyOutAnchor(2)
        End Get
        Set(ByVal value As BaseControl)
            AddControl(value, 2)
        End Set
    End Property

    <Browsable(True), Description("输出锚点链接控件3"), Category("流程控制")>
    Public Property OutAnchor3 As BaseControl
        Get
            Return MyOutAnchor(3)
        End Get
        Set(ByVal value As BaseControl)
            AddControl(value, 3)
        End Set
    End Property

    <Browsable(True), Description("输出锚点链接控件4"), Category("流程控制")>
    Public Property OutAnchor4 As BaseControl
        Get
            Return MyOutAnchor(4)
        End Get
        Set(ByVal value As BaseControl)
            AddControl(value, 4)
        End Set
    End Property

    <Browsable(True), Description("输出锚点链接控件5"), Category("流程控制")>
    Public Property OutAnchor5 As BaseControl
        Get
            Return MyOutAnchor(5)
        End Get
        Set(ByVal value As BaseControl)
            AddControl(value, 5)
        End Set
    End Property

    <Browsable(True), Description("输出锚点链接控件6"), Category("流程控制")>
    Public Property OutAnchor6 As BaseControl
        Get
            Return MyOutAnchor(6)
        End Get
        Set(ByVal value As BaseControl)
            AddControl(value, 6)
        End Set
    End Property

    <Browsable(True), Description("输出锚点链接控件7"), Category("流程控制")>
    Public Property OutAnchor7 As BaseControl
        Get
            Return MyOutAnchor(7)
        End Get
        Set(ByVal value As BaseControl)
            AddControl(value, 7)
        End Set
    End Property

    <Browsable(True), Description("输出锚点链接控件8"), Category("流程控制")>
    Public Property OutAnchor8 As BaseControl
        Get
            Return MyOutAnchor(8)
        End Get
        Set(ByVal value As BaseControl)
            AddControl(value, 8)
        End Set
    End Property

    <Browsable(True), Description("输出锚点链接控件9"), Category("流程控制")>
    Public Property OutAnchor9 As BaseControl
        Get
            Return MyOutAnchor(9)
        End Get
        Set(ByVal value As BaseControl)
            AddControl(value, 9)
        End Set
    End Property

    <Browsable(True), Description("输入锚点位置"), Category("位置")>
    Public ReadOnly Property InAnchorPos As PointF
        Get
            Dim result As PointF
            ' Init has no input anchor, so it keeps the default (0, 0). For other types the point
            ' is the centre of the 8-pixel input circle in the parent's coordinates: at Location
            ' (200, 100) with width 100 it is (250, 104).
            Select Case [Type]
                Case ControlType.Init
                Case Else
                    result.X = CSng(Location.X + Width / 2)
                    result.Y = CSng(Location.Y + 4.0)
            End Select
            Return result
        End Get
    End Property

    <Browsable(True), Description("输出锚点位置"), Category("位置")>
    Public ReadOnly Property OutAnchorPos As PointF
        Get
            Dim result As PointF
            ' Finish and ProFinish have no output and return (0, 0). For other types the point
            ' lies 4 pixels above the bottom edge, at the centre of the output circle: an Action
            ' block at (200, 100) with height 58 gives (250, 154).
            Select Case [Type]
                Case ControlType.Finish, ControlType.ProFinish
                Case Else
                    result.X = CSng(Location.X + Width / 2)
                    result.Y = CSng((Location.Y + Height) - 4.0)
            End Select
            Return result
        End Get
    End Property

    <Browsable(True), Description("输入锚点区域"), Category("位置")>
    Public ReadOnly Property InAnchorRegion As Rectangle
        Get
            Dim result As Rectangle
            ' Returns an empty rectangle for Init, so the Contains tests in MouseDown are False
            ' for it. For other types it is an 8 x 8 square centred at the top, in the control's
            ' own coordinates: with width 100 it spans x 46 to 54 and y 0 to 8.
            Select Case [Type]
                Case ControlType.Init
                Case Else
                    result.X = CInt(Width / 2 - 4.0)
                    result.Y = 0
                    result.Width = 8
                    result.Height = 8
            End Select
            Return result
        End Get
    End Property

    <Browsable(True), Description("输出锚点区域"), Category("位置")>
    Public ReadOnly Property OutAnchorRegion As Rectangle
        Get
            Dim result As Rectangle
            ' The square ends one pixel above the bottom edge: for a 58-pixel Action block, Y is
            ' 58 - 8 - 1 = 49. Finish and ProFinish get an empty rectangle.
            Select Case [Type]
                Case ControlType.Finish, ControlType.ProFinish
                Case Else
                    result.X = CInt(Width / 2 - 4.0)
                    result.Y = Height - 8 - 1
                    result.Width = 8
                    result.Height = 8
            End Select
            Return result
        End Get
    End Property

    <Browsable(True), Description("主体区域"), Category("位置")>
    Public ReadOnly Property MainRegion As Rectangle
        Get
            Dim result As Rectangle
            ' The main text box is always 100 wide and 33 high. Init has no input and starts at 0.
            ' Types with an input start at 12, below the 8-pixel anchor and its 4-pixel line.
            ' Types with an upper transmission box start at 8 + 4 + 12 + 8 = 32.
            Select Case [Type]
                Case ControlType.Init
                    result.X = 0
                    result.Y = 0
                    result.Width = TotalWidth
                    result.Height = TextHeight
                Case ControlType.Finish, ControlType.ProFinish, ControlType.Action, ControlType.ActionTransm, ControlType.Macro
                    result.X = 0
                    result.Y = 12
                    result.Width = TotalWidth
                    result.Height = TextHeight
                Case ControlType.TransmAction, ControlType.TranActionTran
                    result.X = 0
                    result.Y = 8 + AnchorLineLength + TransmHeight + TransmLineLength
                    result.Width = TotalWidth
                    result.Height = TextHeight
            End Select
            Return result
        End Get
    End Property

    <Browsable(True), Description("上Mark区域"), Category("位置")>
    Public ReadOnly Property MarkUpRegion As Rectangle
        Get
            Dim result As Rectangle
            ' A three-pixel band two pixels inside the top of the main box: Y is 14 when the main
            ' box starts at 12 and 34 when it starts at 32. Init gets an empty rectangle.
            Select Case [Type]
                Case ControlType.Finish, ControlType.ProFinish, ControlType.Action, ControlType.ActionTransm, ControlType.Macro
                    result.X = 0
                    result.Y = 14
                    result.Width = TotalWidth
                    result.Height = 3
                Case ControlType.TransmAction, ControlType.TranActionTran
                    result.X = 0
                    result.Y = 8 + AnchorLineLength + TransmHeight + TransmLineLength + 2
                    result.Width = TotalWidth
                    result.Height = 3
            End Select
            Return result
        End Get
    End Property

    <Browsable(True), Description("下Mark区域"), Category("位置")>
    Public ReadOnly Property MarkDownRegion As Rectangle
        Get
            Dim result As Rectangle
            ' Y is three pixels above the bottom of the main box: 12 + 33 - 3 = 42 for Action and
            ' 0 + 33 - 3 = 30 for Init. Finish and ProFinish get an empty rectangle. Paint copies
            ' only X and Y from it and keeps its own width of 99 and height of 3.
            Select Case [Type]
                Case ControlType.Init, ControlType.Action, ControlType.ActionTransm, ControlType.TransmAction, ControlType.TranActionTran, ControlType.Macro
                    result.X = 0
                    result.Y = MainRegion.Y + MainRegion.Height - 3
                    result.Width = TotalWidth
                    result.Height = TextHeight
            End Select
            Return result
        End Get
    End Property

    <Browsable(True), Description("上传输区域"), Category("位置")>
    Public ReadOnly Property TransmUpRegion As Rectangle
        Get
            Dim result As Rectangle
            ' A 33 x 12 box centred on x = 50: CInt(50 - 16.5) rounds 33.5 to the even number 34.
            ' It starts at y = 12, just under the input anchor and its line. Other types get an
            ' empty rectangle.
            Select Case [Type]
                Case ControlType.TransmAction, ControlType.TranActionTran
                    result.X = CInt(50.0 - TransmWidth / 2)
                    result.Y = 8 + AnchorLineLength
                    result.Width = TransmWidth
                    result.Height = TransmHeight
            End Select
            Return result
        End Get
    End Property

    <Browsable(True), Description("下传输区域"), Category("位置")>
    Public ReadOnly Property TransmDownRegion As Rectangle
        Get
            Dim result As Rectangle
            ' For ActionTransm the box follows the main box and an 8-pixel line, at 8 + 4 + 33 + 8
            ' = 53. For TranActionTran the upper box and its line push it down by 20 more, to 73.
            Select Case [Type]
                Case ControlType.ActionTransm
                    result.X = CInt(50.0 - TransmWidth / 2)
                    result.Y = 8 + AnchorLineLength + TextHeight + TransmLineLength
                    result.Width = TransmWidth
                    result.Height = TransmHeight
                Case ControlType.TranActionTran
                    result.X = CInt(50.0 - TransmWidth / 2)
                    result.Y = 8 + AnchorLineLength + TransmHeight + TransmLineLength + TextHeight + TransmLineLength
                    result.Width = TransmWidth
                    result.Height = TransmHeight
            End Select
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Links output slot Num to value, or unlinks the slot when value is Nothing, and keeps the
    ''' target's InAnchor list in step. Target types limit what may share slots 0 to 9: a Finish or
    ''' ProFinish must be the only output, transmission-type targets may sit only beside each other,
    ''' and a plain target is refused while any of those is present. A refused call returns
    ''' silently.
    ''' </summary>
    Friend Sub AddControl(ByVal value As BaseControl, ByVal Num As Integer)
        Select Case True
            ' These cases do nothing: the slot already holds value, the block would link to
            ' itself, or the target is an SFC_Init.
            Case value Is MyOutAnchor(Num), value Is Me, TypeOf value Is SFC_Init
            Case value Is Nothing
                ' This block is removed from the old target's InAnchor before the slot is cleared,
                ' unless another slot still links it. In the reverse order the old target would no
                ' longer be reachable.
                If MyOutAnchor(Num) IsNot Nothing AndAlso Array.IndexOf(MyOutAnchor, MyOutAnchor(Num)) = Array.LastIndexOf(MyOutAnchor, MyOutAnchor(Num)) Then
                    MyOutAnchor(Num).InAnchor.Remove(Me)
                End If
                MyOutAnchor(Num) = value
                ' OnCheckEvent runs after every slot change, unlinking included, and is skipped
                ' while the block has no SFC_Panl parent.
                Panl?.OnCheckEvent()
            Case TypeOf value Is SFC_Finish, TypeOf value Is SFC_ProFinish
                ' Refuses a new Finish-type target if any of slots 0 to 9 already holds one, slot
                ' Num included, so a block keeps at most one. The existing one must be unlinked
                ' first.
                For i As Integer = 0 To MyOutAnchor.Length - 2
                    Select Case True
                        Case TypeOf MyOutAnchor(i) Is SFC_Finish, TypeOf MyOutAnchor(i) Is SFC_ProFinish
                            Exit Sub
                    End Select
                Next
                ' Unlinks the slot's current target first, so that target's InAnchor list drops
                ' this block before the slot is overwritten.
                AddControl(Nothing, Num)
                MyOutAnchor(Num) = value
                ' The Contains check keeps InAnchor free of duplicates when several slots point at
                ' the same target.
                If Not MyOutAnchor(Num).InAnchor.Contains(Me) Then
                    MyOutAnchor(Num).InAnchor.Add(Me)
                End If
                ' Clears every other slot from 0 to 9 through the property setters, each of which
                ' recurses into AddControl(Nothing, i) and updates the old target's InAnchor list.
                ' Slot 10 is left alone. Example: with plain targets in slots 0 and 2, assigning a
                ' Finish to slot 1 leaves slots 0 and 2 empty.
                For i As Integer = 0 To MyOutAnchor.Length - 2
                    If i <> Num Then
                        Select Case i
                            Case 0
                                OutAnchor = Nothing
                            Case 1
                                OutAnchor1 = Nothing
                            Case 2
                                OutAnchor2 = Nothing
                            Case 3
                                OutAnchor3 = Nothing
                            Case 4
                                OutAnchor4 = Nothing
                            Case 5
                                OutAnchor5 = Nothing
                            Case 6
                                OutAnchor6 = Nothing
                            Case 7
                                OutAnchor7 = Nothing
                            Case 8
                                OutAnchor8 = Nothing
                            Case 9
                                OutAnchor9 = Nothing
                        End Select
                    End If
                Next
                Panl?.OnCheckEvent()
            Case TypeOf value Is SFC_TransmAction, TypeOf value Is SFC_TransmActTran
                ' Applies the same Finish guard: a block that already ends in a Finish or
                ' ProFinish accepts no transmission-type target.
                For i As Integer = 0 To MyOutAnchor.Length - 2
                    Select Case True
                        Case TypeOf MyOutAnchor(i) Is SFC_Finish, TypeOf MyOutAnchor(i) Is SFC_ProFinish
                            Exit Sub
                    End Select
                Next
                AddControl(Nothing, Num)
                MyOutAnchor(Num) = value
                If Not MyOutAnchor(Num).InAnchor.Contains(Me) Then
                    MyOutAnchor(Num).InAnchor.Add(Me)
                End If
                ' Unlike the Finish branch, other slots survive if they are empty or hold an
                ' SFC_TransmAction or SFC_TransmActTran; only plain targets are unlinked. Example:
                ' a plain target in slot 0, a TransmAction in slot 1 and a new TransmActTran in
                ' slot 2 leave slots 1 and 2 linked and clear slot 0.
                For i As Integer = 0 To MyOutAnchor.Length - 2
                    If i <> Num Then
                        Select Case True
                            Case MyOutAnchor(i) Is Nothing, TypeOf MyOutAnchor(i) Is SFC_TransmAction, TypeOf MyOutAnchor(i) Is SFC_TransmActTran
                            Case Else
                                AddControl(Nothing, i)
                        End Select
                    End If
                Next
                Panl?.OnCheckEvent()
            Case Else
                ' A plain target is refused while any of slots 0 to 9 holds a Finish, ProFinish or
                ' transmission-type target, so those must be removed first. Several plain targets
                ' may coexist.
                For i As Integer = 0 To MyOutAnchor.Length - 2
                    Select Case True
                        Case TypeOf MyOutAnchor(i) Is SFC_Finish, TypeOf MyOutAnchor(i) Is SFC_ProFinish, TypeOf MyOutAnchor(i) Is SFC_TransmAction, TypeOf MyOutAnchor(i) Is SFC_TransmActTran
                            Exit Sub
                    End Select
                Next
                AddControl(Nothing, Num)
                MyOutAnchor(Num) = value
                If Not MyOutAnchor(Num).InAnchor.Contains(Me) Then
                    MyOutAnchor(Num).InAnchor.Add(Me)
                End If
                Panl?.OnCheckEvent()
        End Select
    End Sub

    ''' <summary>
    ''' Draws the block in its own coordinates from the region properties, using BlueViolet when the
    ''' block is selected and OutColor otherwise. Rectangles are drawn one pixel narrower than their
    ''' regions (99 wide, and TransmWidth - 1), because DrawRectangle covers width + 1 pixels; this
    ''' keeps the right edge inside the 100-pixel control.
    ''' </summary>
    Private Sub BaseControl_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles Me.Paint
        Dim rectMain, rectTransm, rectAnchor, rectMark, rectText As Rectangle
        Dim pt1, pt2, ptText As PointF
        Try
            Dim sizeText As SizeF
            Dim lineColor As Color
            If IsSelect Then
                lineColor = Color.BlueViolet
            Else
                lineColor = OutColor
            End If
            rectMain.Width = 99
            rectMain.Height = TextHeight
            rectTransm.Width = TransmWidth - 1
            rectTransm.Height = TransmHeight - 1
            rectAnchor.Width = 8
            rectAnchor.Height = 8
            rectMark.Width = 99
            rectMark.Height = 3
            Select Case [Type]
                Case ControlType.Init
                    rectAnchor.X = OutAnchorRegion.X
                    rectAnchor.Y = OutAnchorRegion.Y
                    pt1.X = 50.0F
                    pt1.Y = rectAnchor.Y
                    pt2.X = 50.0F
                    pt2.Y = pt1.Y - AnchorLineLength
                    Using linePen As New Pen(lineColor)
                        e.Graphics.DrawEllipse(linePen, rectAnchor)
                        e.Graphics.DrawLine(linePen, pt1, pt2)
                    End Using
                    rectMark.X = MarkDownRegion.X
                    rectMark.Y = MarkDownRegion.Y
                    Using fillBrush As New SolidBrush(Color.FromArgb(128, lineColor))
                        e.Graphics.FillRectangle(fillBrush, rectMark)
                    End Using
                    Using linePen As New Pen(Color.FromArgb(128, lineColor))
                        e.Graphics.DrawLine(linePen, New PointF(rectMain.X, rectMark.Y - 2), New PointF(rectMain.X + rectMark.Width, rectMark.Y - 2))
                    End Using
                    rectMain.X = MainRegion.X
                    rectMain.Y = MainRegion.Y
                    Using linePen As New Pen(lineColor)
                        e.Graphics.DrawRectangle(linePen, rectMain)
                    End Using

                Case ControlType.Finish
                    rectAnchor.X = InAnchorRegion.X
                    rectAnchor.Y = InAnchorRegion.Y
                    pt1.X = 50.0F
                    pt1.Y = rectAnchor.Y + 8
                    pt2.X = 50.0F
                    pt2.Y = pt1.Y + AnchorLineLength
                    Using linePen As New Pen(lineColor)
                        e.Graphics.DrawEllipse(linePen, rectAnchor)
                        e.Graphics.DrawLine(linePen, pt1, pt2)
                    End Using
                    rectMark.X = MarkUpRegion.X
                    rectMark.Y = MarkUpRegion.Y - 1
                    Using fillBrush As New SolidBrush(Color.FromArgb(128, lineColor))
                        e.Graphics.FillRectangle(fillBrush, rectMark)
                    End Using
                    Using linePen As New Pen(Color.FromArgb(128, lineColor))
                        e.Graphics.DrawLine(linePen, New PointF(rectMain.X, rectMark.Y + rectMark.Height + 1), New PointF(rectMain.X + rectMark.Width, rectMark.Y + rectMark.Height + 1))
                    End Using
                    rectMain.X = MainRegion.X
                    rectMain.Y = MainRegion.Y
                    Using linePen As New Pen(lineColor)
                        e.Graphics.DrawRectangle(linePen, rectMain)
                    End Using

                Case ControlType.ProFinish
                    rectAnchor.X = InAnchorRegion.X
                    rectAnchor.Y = InAnchorRegion.Y
                    pt1.X = 50.0F
                    pt1.Y = rectAnchor.Y + 8
                    pt2.X = 50.0F
                    pt2.Y = pt1.Y + AnchorLineLength
                    Using linePen As New Pen(lineColor)
                        e.Graphics.DrawEllipse(linePen, rectAnchor)
                        e.Graphics.DrawLine(linePen, pt1, pt2)
                    End Using
                    rectMark.X = MarkUpRegion.X
                    rectMark.Y = MarkUpRegion.Y - 1
                    Using fillBrush As New SolidBrush(Color.FromArgb(128, lineColor))
                        e.Graphics.FillRectangle(fillBrush, rectMark)
                    End Using
                    Using linePen As New Pen(Color.FromArgb(128, lineColor))
                        e.Graphics.DrawLine(linePen, New PointF(rectMain.X, rectMark.Y + rectMark.Height + 1), New PointF(rectMain.X + rectMark.Width, rectMark.Y + rectMark.Height + 1))
                        e.Graphics.DrawLine(linePen, New PointF(rectMain.X, rectMark.Y + rectMark.Height + 3), New PointF(rectMain.X + rectMark.Width, rectMark.Y + rectMark.Height + 3))
                    End Using
                    rectMain.X = MainRegion.X
                    rectMain.Y = MainRegion.Y
                    Using linePen As New Pen(lineColor)
                        e.Graphics.DrawRectangle(linePen, rectMain)
                    End Using

                ' Action draws both anchors, both mark bands and the main box.
                Case ControlType.Action
                    rectAnchor.X = InAnchorRegion.X
                    rectAnchor.Y = InAnchorRegion.Y
                    pt1.X = 50.0F
                    pt1.Y = rectAnchor.Y + 8
                    pt2.X = 50.0F
                    pt2.Y = pt1.Y + AnchorLineLength
                    Using linePen As New Pen(lineColor)
                        e.Graphics.DrawEllipse(linePen, rectAnchor)
                        e.Graphics.DrawLine(linePen, pt1, pt2)
                    End Using
                    rectAnchor.X = OutAnchorRegion.X
                    rectAnchor.Y = OutAnchorRegion.Y
                    pt1.X = 50.0F
                    pt1.Y = rectAnchor.Y
                    pt2.X = 50.0F
                    pt2.Y = pt1.Y - AnchorLineLength
                    Using linePen As New Pen(lineColor)
                        e.Graphics.DrawEllipse(linePen, rectAnchor)
                        e.Graphics.DrawLine(linePen, pt1, pt2)
                    End Using
                    rectMark.X = MarkUpRegion.X
                    rectMark.Y = MarkUpRegion.Y - 1
                    Using fillBrush As New SolidBrush(Color.FromArgb(128, lineColor))
                        e.Graphics.FillRectangle(fillBrush, rectMark)
                    End Using
                    Using linePen As New Pen(Color.FromArgb(128, lineColor))
                        e.Graphics.DrawLine(linePen, New PointF(rectMain.X, rectMark.Y + rectMark.Height + 1), New PointF(rectMain.X + rectMark.Width, rectMark.Y + rectMark.Height + 1))
                    End Using
                    rectMark.X = MarkDownRegion.X
                    rectMark.Y = MarkDownRegion.Y
                    Using fillBrush As New SolidBrush(Color.FromArgb(128, lineColor))
                        e.Graphics.FillRectangle(fillBrush, rectMark)
                    End Using
                    Using linePen As New Pen(Color.FromArgb(128, lineColor))
                        e.Graphics.DrawLine(linePen, New PointF(rectMain.X, rectMark.Y - 2), New PointF(rectMain.X + rectMark.Width, rectMark.Y - 2))
                    End Using
                    rectMain.X = MainRegion.X
                    rectMain.Y = MainRegion.Y
                    Using linePen As New Pen(lineColor)
                        e.Graphics.DrawRectangle(linePen, rectMain)
                    End Using

                ' Macro draws the anchors and main box like Action, but without mark bands.
                Case ControlType.Macro
                    rectAnchor.X = InAnchorRegion.X
                    rectAnchor.Y = InAnchorRegion.Y
                    pt1.X = 50.0F
                    pt1.Y = rectAnchor.Y + 8
                    pt2.X = 50.0F
                    pt2.Y = pt1.Y + AnchorLineLength
                    Using linePen As New Pen(lineColor)
                        e.Graphics.DrawEllipse(linePen, rectAnchor)
                        e.Graphics.DrawLine(linePen, pt1, pt2)
                    End Using
                    rectAnchor.X = OutAnchorRegion.X
                    rectAnchor.Y = OutAnchorRegion.Y
                    pt1.X = 50.0F
                    pt1.Y = rectAnchor.Y
                    pt2.X = 50.0F
                    pt2.Y = pt1.Y - AnchorLineLength
                    Using linePen As New Pen(lineColor)
                        e.Graphics.DrawEllipse(linePen, rectAnchor)
                        e.Graphics.DrawLine(linePen, pt1, pt2)
                    End Using
                    rectMain.X = MainRegion.X
                    rectMain.Y = MainRegion.Y
                    Using linePen As New Pen(lineColor)
                        e.Graphics.DrawRectangle(linePen, rectMain)
                    End Using

                ' After the bands, a line runs from the bottom of the main box at 12 + 33 = 45
                ' down to the lower transmission box at 53.
                Case ControlType.ActionTransm
                    rectAnchor.X = InAnchorRegion.X
                    rectAnchor.Y = InAnchorRegion.Y
                    pt1.X = 50.0F
                    pt1.Y = rectAnchor.Y + 8
                    pt2.X = 50.0F
                    pt2.Y = pt1.Y + AnchorLineLength
                    Using linePen As New Pen(lineColor)
                        e.Graphics.DrawEllipse(linePen, rectAnchor)
                        e.Graphics.DrawLine(linePen, pt1, pt2)
                    End Using
                    rectMain.X = MainRegion.X
                    rectMain.Y = MainRegion.Y
                    Using linePen As New Pen(lineColor)
                        e.Graphics.DrawRectangle(linePen, rectMain)
                    End Using
                    rectMark.X = MarkUpRegion.X
                    rectMark.Y = MarkUpRegion.Y - 1
                    Using fillBrush As New SolidBrush(Color.FromArgb(128, lineColor))
                        e.Graphics.FillRectangle(fillBrush, rectMark)
                    End Using
                    Using linePen As New Pen(Color.FromArgb(128, lineColor))
                        e.Graphics.DrawLine(linePen, New PointF(rectMain.X, rectMark.Y + rectMark.Height + 1), New PointF(rectMain.X + rectMark.Width, rectMark.Y + rectMark.Height + 1))
                    End Using
                    rectMark.X = MarkDownRegion.X
                    rectMark.Y = MarkDownRegion.Y
                    Using fillBrush As New SolidBrush(Color.FromArgb(128, lineColor))
                        e.Graphics.FillRectangle(fillBrush, rectMark)
                    End Using
                    Using linePen As New Pen(Color.FromArgb(128, lineColor))
                        e.Graphics.DrawLine(linePen, New PointF(rectMain.X, rectMark.Y - 2), New PointF(rectMain.X + rectMark.Width, rectMark.Y - 2))
                    End Using
                    pt1.X = CSng(rectMain.X + 50.0)
                    pt1.Y = rectMain.Y + rectMain.Height
                    pt2.X = CSng(rectMain.X + 50.0)
                    pt2.Y = TransmDownRegion.Y
                    rectTransm.X = TransmDownRegion.X
                    rectTransm.Y = TransmDownRegion.Y
                    Using linePen As New Pen(lineColor)
                        e.Graphics.DrawRectangle(linePen, rectTransm)
                        e.Graphics.DrawLine(linePen, pt1, pt2)
                    End Using
                    ' The lower box is filled with the translucent state color only while State is
                    ' Active.
                    If State = StateType.Active Then
                        Using fillBrush As New SolidBrush(Color.FromArgb(ColorAlpha, lineColor))
                            e.Graphics.FillRectangle(fillBrush, rectTransm)
                        End Using
                    End If
                    rectAnchor.X = OutAnchorRegion.X
                    rectAnchor.Y = OutAnchorRegion.Y
                    pt1.X = 50.0F
                    pt1.Y = rectAnchor.Y
                    pt2.X = 50.0F
                    pt2.Y = pt1.Y - AnchorLineLength
                    ' A translucent black fill shows that stop-handling slot 10 is linked. It is
                    ' drawn before the outline, so the outline stays on top.
                    If StopExAnchor IsNot Nothing Then
                        Using fillBrush As New SolidBrush(Color.FromArgb(ColorAlpha, Color.Black))
                            e.Graphics.FillEllipse(fillBrush, rectAnchor)
                        End Using
                    End If
                    ' While Active, the out anchor is outlined in black instead of lineColor.
                    If State = StateType.Active Then
                        Using linePen As New Pen(Color.Black)
                            e.Graphics.DrawEllipse(linePen, rectAnchor)
                            e.Graphics.DrawLine(linePen, pt1, pt2)
                        End Using
                    Else
                        Using linePen As New Pen(lineColor)
                            e.Graphics.DrawEllipse(linePen, rectAnchor)
                            e.Graphics.DrawLine(linePen, pt1, pt2)
                        End Using
                    End If

                ' The upper transmission box sits between the input anchor and the main box. Its
                ' height is 11, so from Y 12 its bottom is at 23, and a line of 8.33 pixels
                ' reaches 31.33, just above the main box at 32.
                Case ControlType.TransmAction
                    rectAnchor.X = InAnchorRegion.X
                    rectAnchor.Y = InAnchorRegion.Y
                    pt1.X = 50.0F
                    pt1.Y = rectAnchor.Y + 8
                    pt2.X = 50.0F
                    pt2.Y = pt1.Y + AnchorLineLength
                    Using linePen As New Pen(lineColor)
                        e.Graphics.DrawEllipse(linePen, rectAnchor)
                        e.Graphics.DrawLine(linePen, pt1, pt2)
                    End Using
                    rectTransm.X = TransmUpRegion.X
                    rectTransm.Y = TransmUpRegion.Y
                    pt1.X = 50.0F
                    pt1.Y = rectTransm.Y + rectTransm.Height
                    pt2.X = 50.0F
                    pt2.Y = CSng((rectTransm.Y + rectTransm.Height) + 8.333333333333334)
                    Using linePen As New Pen(lineColor)
                        e.Graphics.DrawRectangle(linePen, rectTransm)
                        e.Graphics.DrawLine(linePen, pt1, pt2)
                    End Using
                    ' The upper box fills only in TransmUp.
                    If State = StateType.TransmUp Then
                        Using fillBrush As New SolidBrush(Color.FromArgb(ColorAlpha, lineColor))
                            e.Graphics.FillRectangle(fillBrush, rectTransm)
                        End Using
                    End If
                    rectMark.X = MarkUpRegion.X
                    rectMark.Y = MarkUpRegion.Y - 1
                    Using fillBrush As New SolidBrush(Color.FromArgb(128, lineColor))
                        e.Graphics.FillRectangle(fillBrush, rectMark)
                    End Using
                    Using linePen As New Pen(Color.FromArgb(128, lineColor))
                        e.Graphics.DrawLine(linePen, New PointF(rectMain.X, rectMark.Y + rectMark.Height + 1), New PointF(rectMain.X + rectMark.Width, rectMark.Y + rectMark.Height + 1))
                    End Using
                    rectMark.X = MarkDownRegion.X
                    rectMark.Y = MarkDownRegion.Y
                    Using fillBrush As New SolidBrush(Color.FromArgb(128, lineColor))
                        e.Graphics.FillRectangle(fillBrush, rectMark)
                    End Using
                    Using linePen As New Pen(Color.FromArgb(128, lineColor))
                        e.Graphics.DrawLine(linePen, New PointF(rectMain.X, rectMark.Y - 2), New PointF(rectMain.X + rectMark.Width, rectMark.Y - 2))
                    End Using
                    rectMain.X = MainRegion.X
                    rectMain.Y = MainRegion.Y
                    Using linePen As New Pen(lineColor)
                        e.Graphics.DrawRectangle(linePen, rectMain)
                    End Using
                    rectAnchor.X = OutAnchorRegion.X
                    rectAnchor.Y = OutAnchorRegion.Y
                    pt1.X = 50.0F
                    pt1.Y = rectAnchor.Y
                    pt2.X = 50.0F
                    pt2.Y = pt1.Y - AnchorLineLength
                    If StopExAnchor IsNot Nothing Then
                        Using fillBrush As New SolidBrush(Color.FromArgb(ColorAlpha, Color.Black))
                            e.Graphics.FillEllipse(fillBrush, rectAnchor)
                        End Using
                    End If
                    ' The out anchor turns black in TransmUp as well as in Active.
                    If State = StateType.TransmUp OrElse State = StateType.Active Then
                        Using linePen As New Pen(Color.Black)
                            e.Graphics.DrawEllipse(linePen, rectAnchor)
                            e.Graphics.DrawLine(linePen, pt1, pt2)
                        End Using
                    Else
                        Using linePen As New Pen(lineColor)
                            e.Graphics.DrawEllipse(linePen, rectAnchor)
                            e.Graphics.DrawLine(linePen, pt1, pt2)
                        End Using
                    End If

                Case ControlType.TranActionTran
                    rectAnchor.X = InAnchorRegion.X
                    rectAnchor.Y = InAnchorRegion.Y
                    pt1.X = 50.0F
                    pt1.Y = rectAnchor.Y + 8
                    pt2.X = 50.0F
                    pt2.Y = pt1.Y + AnchorLineLength
                    ' The input anchor turns green in TransmUp, even when the block is selected.
                    If State = StateType.TransmUp Then
                        Using linePen As New Pen(Color.Green)
                            e.Graphics.DrawEllipse(linePen, rectAnchor)
                            e.Graphics.DrawLine(linePen, pt1, pt2)
                        End Using
                    Else
                        Using linePen As New Pen(lineColor)
                            e.Graphics.DrawEllipse(linePen, rectAnchor)
                            e.Graphics.DrawLine(linePen, pt1, pt2)
                        End Using
                    End If
                    rectTransm.X = TransmUpRegion.X
                    rectTransm.Y = TransmUpRegion.Y
                    pt1.X = 50.0F
                    pt1.Y = rectTransm.Y + rectTransm.Height
                    pt2.X = 50.0F
                    pt2.Y = CSng((rectTransm.Y + rectTransm.Height) + 8.333333333333334)
                    Using linePen As New Pen(lineColor)
                        e.Graphics.DrawRectangle(linePen, rectTransm)
                        e.Graphics.DrawLine(linePen, pt1, pt2)
                    End Using
                    If State = StateType.TransmUp Then
                        Using fillBrush As New SolidBrush(Color.FromArgb(ColorAlpha, lineColor))
                            e.Graphics.FillRectangle(fillBrush, rectTransm)
                        End Using
                    End If
                    rectMark.X = MarkUpRegion.X
                    rectMark.Y = MarkUpRegion.Y - 1
                    Using fillBrush As New SolidBrush(Color.FromArgb(128, lineColor))
                        e.Graphics.FillRectangle(fillBrush, rectMark)
                    End Using
                    Using linePen As New Pen(Color.FromArgb(128, lineColor))
                        e.Graphics.DrawLine(linePen, New PointF(rectMain.X, rectMark.Y + rectMark.Height + 1), New PointF(rectMain.X + rectMark.Width, rectMark.Y + rectMark.Height + 1))
                    End Using
                    rectMark.X = MarkDownRegion.X
                    rectMark.Y = MarkDownRegion.Y
                    Using fillBrush As New SolidBrush(Color.FromArgb(128, lineColor))
                        e.Graphics.FillRectangle(fillBrush, rectMark)
                    End Using
                    Using linePen As New Pen(Color.FromArgb(128, lineColor))
                        e.Graphics.DrawLine(linePen, New PointF(rectMain.X, rectMark.Y - 2), New PointF(rectMain.X + rectMark.Width, rectMark.Y - 2))
                    End Using
                    rectMain.X = MainRegion.X
                    rectMain.Y = MainRegion.Y
                    Using linePen As New Pen(lineColor)
                        e.Graphics.DrawRectangle(linePen, rectMain)
                    End Using
                    pt1.X = CSng(rectMain.X + 50.0)
                    pt1.Y = rectMain.Y + rectMain.Height
                    pt2.X = CSng(rectMain.X + 50.0)
                    pt2.Y = CSng((rectMain.Y + rectMain.Height) + 8.333333333333334)
                    ' The lower box is placed from the end of the 8.33-pixel line under the main
                    ' box: 32 + 33 = 65, the line ends at 73.33, and CInt gives 73, which matches
                    ' TransmDownRegion.Y. X is CInt(50 - 32 / 2) = 34.
                    rectTransm.X = CInt(50.0 - rectTransm.Width / 2)
                    rectTransm.Y = CInt(pt2.Y)
                    Using linePen As New Pen(lineColor)
                        e.Graphics.DrawRectangle(linePen, rectTransm)
                        e.Graphics.DrawLine(linePen, pt1, pt2)
                    End Using
                    ' The lower box fills only in TransmDown.
                    If State = StateType.TransmDown Then
                        Using fillBrush As New SolidBrush(Color.FromArgb(ColorAlpha, lineColor))
                            e.Graphics.FillRectangle(fillBrush, rectTransm)
                        End Using
                    End If
                    ' The stub runs 4 pixels down from the lower box's bottom edge, from 84 to 88,
                    ' and turns black in any transmission or active state.
                    rectTransm.X = TransmDownRegion.X
                    rectTransm.Y = TransmDownRegion.Y
                    pt1.X = 50.0F
                    pt1.Y = rectTransm.Y + rectTransm.Height
                    pt2.X = 50.0F
                    pt2.Y = pt1.Y + AnchorLineLength
                    Select Case State
                        Case StateType.TransmUp, StateType.TransmDown, StateType.Active
                            Using linePen As New Pen(Color.Black)
                                e.Graphics.DrawEllipse(linePen, rectAnchor)
                                e.Graphics.DrawLine(linePen, pt1, pt2)
                            End Using
                        Case Else
                            Using linePen As New Pen(lineColor)
                                e.Graphics.DrawEllipse(linePen, rectAnchor)
                                e.Graphics.DrawLine(linePen, pt1, pt2)
                            End Using
                    End Select
                    rectAnchor.X = OutAnchorRegion.X
                    rectAnchor.Y = OutAnchorRegion.Y
                    pt1.X = 50.0F
                    ' Here the stub starts 4 pixels above the output circle's top and ends at it:
                    ' the circle sits at 100 - 9 = 91, so the stub runs from 87 to 91.
                    pt1.Y = CSng(rectAnchor.Y - 4.0)
                    pt2.X = 50.0F
                    pt2.Y = pt1.Y + AnchorLineLength
                    If StopExAnchor IsNot Nothing Then
                        Using fillBrush As New SolidBrush(Color.FromArgb(ColorAlpha, Color.Black))
                            e.Graphics.FillEllipse(fillBrush, rectAnchor)
                        End Using
                    End If
                    Select Case State
                        Case StateType.TransmUp, StateType.TransmDown, StateType.Active
                            Using linePen As New Pen(Color.Black)
                                e.Graphics.DrawEllipse(linePen, rectAnchor)
                                e.Graphics.DrawLine(linePen, pt1, pt2)
                            End Using
                        Case Else
                            Using linePen As New Pen(lineColor)
                                e.Graphics.DrawEllipse(linePen, rectAnchor)
                                e.Graphics.DrawLine(linePen, pt1, pt2)
                            End Using
                    End Select

                ' An unknown type value draws nothing, not even text.
                Case Else
                    Return
            End Select

            ' In the designer, an 8 x 8 translucent square marks the top-right corner of the main
            ' box.
            If Me.DesignMode Then
                Using fillBrush As New SolidBrush(Color.FromArgb(128, Color.BlueViolet))
                    e.Graphics.FillRectangle(fillBrush, MainRegion.X + MainRegion.Width - 8, MainRegion.Y, 8, 8)
                End Using
            End If

            ' Empty text is skipped. The text box starts 2 pixels inside the main box, and 3 more
            ' below it for types with an upper band. Its height shrinks by 3 or 6 to keep clear of
            ' the bands, and its width stays at rectMain's 99.
            If Text.Length > 0 Then
                Select Case [Type]
                    Case ControlType.Init
                        rectText.X = rectMain.X + 2
                        rectText.Y = rectMain.Y + 2
                        rectText.Width = rectMain.Width
                        rectText.Height = rectMain.Height - 3
                    Case ControlType.Finish, ControlType.ProFinish
                        rectText.X = rectMain.X + 2
                        rectText.Y = rectMain.Y + 3 + 2
                        rectText.Width = rectMain.Width
                        rectText.Height = rectMain.Height - 3
                    Case Else
                        rectText.X = rectMain.X + 2
                        rectText.Y = rectMain.Y + 3 + 2
                        rectText.Width = rectMain.Width
                        rectText.Height = rectMain.Height - 6
                End Select
                sizeText = e.Graphics.MeasureString(Text, Font)
                ' The position is worked out from MeasureString and the text box. For MiddleCenter
                ' on an Action block the box is at X 2, Y 17, size 99 x 27, so text of 40 x 14
                ' lands at (2 + 29.5, 17 + 6.5) = (31.5, 23.5). Text wider than the box gets a
                ' negative offset.
                Select Case TextAlign
                    Case ContentAlignment.TopLeft
                        ptText.X = rectText.X
                        ptText.Y = rectText.Y
                    Case ContentAlignment.TopCenter
                        ptText.X = rectText.X + (rectText.Width - sizeText.Width) / 2
                        ptText.Y = rectText.Y
                    Case ContentAlignment.TopRight
                        ptText.X = (rectText.X + rectText.Width) - sizeText.Width
                        ptText.Y = rectText.Y
                    Case ContentAlignment.MiddleLeft
                        ptText.X = rectText.X
                        ptText.Y = rectText.Y + (rectText.Height - sizeText.Height) / 2
                    Case ContentAlignment.MiddleCenter
                        ptText.X = rectText.X + (rectText.Width - sizeText.Width) / 2
                        ptText.Y = rectText.Y + (rectText.Height - sizeText.Height) / 2
                    Case ContentAlignment.MiddleRight
                        ptText.X = (rectText.X + rectText.Width) - sizeText.Width
                        ptText.Y = rectText.Y + (rectText.Height - sizeText.Height) / 2
                    Case ContentAlignment.BottomLeft
                        ptText.X = rectText.X
                        ptText.Y = (rectText.Y + rectText.Height) - sizeText.Height
                    Case ContentAlignment.BottomCenter
                        ptText.X = rectText.X + (rectText.Width - sizeText.Width) / 2
                        ptText.Y = (rectText.Y + rectText.Height) - sizeText.Height
                    Case ContentAlignment.BottomRight
                        ptText.X = (rectText.X + rectText.Width) - sizeText.Width
                        ptText.Y = (rectText.Y + rectText.Height) - sizeText.Height
                End Select
                ' Text uses the outline color, so it follows both selection and state.
                Using textBrush As New SolidBrush(lineColor)
                    e.Graphics.DrawString(Text, Font, textBrush, ptText)
                End Using
            End If
        Catch ex As Exception
            ' Any drawing exception is shown in a message box and ends that paint pass. A failure
            ' that repeats on every repaint shows a box each time.
            MsgBox(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the block inside the parent: Y at least 20, X at least 0, and the right and bottom
    ''' edges within the parent. The bottom check runs after the top check, so in a parent shorter
    ''' than 20 + Height the bottom wins: a 58-pixel block in a 60-pixel parent gets Y = 2.
    ''' </summary>
    Private Sub BaseControl_Move(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Move
        If Parent IsNot Nothing Then
            Dim pos As New Point(CType(Location, Size))
            If pos.Y < 20 Then
                pos.Y = 20
            End If
            If pos.Y + Height > Parent.Height Then
                pos.Y = Parent.Height - Height
            End If
            If pos.X < 0 Then
                pos.X = 0
            End If
            If pos.X + Width > Parent?.Width Then
                pos.X = Parent.Width - Width
            End If
            ' Assigning a changed Location raises Move again, and that pass finds nothing left to
            ' clamp. The parent is then refreshed as a whole.
            Location = pos
            Parent?.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Dragging needs the left button and the IsSelect flag from MouseDown. Example: pressed at
    ''' (10, 5) inside the block with the cursor now at screen (500, 300), the offset gives (490,
    ''' 295), which the parent converts to client coordinates. Each axis is applied only if the
    ''' whole block stays inside the parent with Y at least 20; otherwise that axis keeps its old
    ''' value.
    ''' </summary>
    Private Sub BaseControl_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseMove
        If e.Button = MouseButtons.Left AndAlso IsSelect Then
            Dim mousePos As Point = Control.MousePosition
            mousePos.Offset(mouse_offset.X, mouse_offset.Y)
            If Parent IsNot Nothing Then
                Dim pos As New Point(CType(Location, Size))
                Dim newPos As Point
                newPos = CType(Parent?.PointToClient(mousePos), Point)
                If newPos.X >= 0 AndAlso newPos.X + Width <= Parent.Width Then
                    pos.X = newPos.X
                End If
                If newPos.Y >= 20 AndAlso newPos.Y + Height <= Parent.Height Then
                    pos.Y = newPos.Y
                End If
                Location = pos
                Parent?.Refresh()
            End If
        End If
    End Sub

    Private Sub BaseControl_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown
        ' Stored for every button, before the button check, so the next drag measures from this
        ' press point.
        mouse_offset = New Point(-e.X, -e.Y)
        If e.Button = MouseButtons.Left Then
            ' Selection follows the region hit. IsSelect is set when the press lands in the main
            ' box or in any anchor or transmission box the type has, and IsInSelect or IsOutSelect
            ' only on the matching anchor square. A press outside all of them clears the flags, so
            ' MouseMove won't drag.
            Select Case [Type]
                Case ControlType.Init
                    IsSelect = MainRegion.Contains(e.Location) OrElse OutAnchorRegion.Contains(e.Location)
                    IsOutSelect = OutAnchorRegion.Contains(e.Location)
                Case ControlType.Finish, ControlType.ProFinish
                    IsSelect = MainRegion.Contains(e.Location) OrElse InAnchorRegion.Contains(e.Location)
                    IsInSelect = InAnchorRegion.Contains(e.Location)
                Case ControlType.Action, ControlType.Macro
                    IsSelect = MainRegion.Contains(e.Location) OrElse InAnchorRegion.Contains(e.Location) OrElse OutAnchorRegion.Contains(e.Location)
                    IsInSelect = InAnchorRegion.Contains(e.Location)
                    IsOutSelect = OutAnchorRegion.Contains(e.Location)
                Case ControlType.ActionTransm
                    IsSelect = MainRegion.Contains(e.Location) OrElse InAnchorRegion.Contains(e.Location) OrElse OutAnchorRegion.Contains(e.Location) OrElse TransmDownRegion.Contains(e.Location)
                    IsInSelect = InAnchorRegion.Contains(e.Location)
                    IsOutSelect = OutAnchorRegion.Contains(e.Location)
                Case ControlType.TransmAction
                    IsSelect = MainRegion.Contains(e.Location) OrElse InAnchorRegion.Contains(e.Location) OrElse OutAnchorRegion.Contains(e.Location) OrElse TransmUpRegion.Contains(e.Location)
                    IsInSelect = InAnchorRegion.Contains(e.Location)
                    IsOutSelect = OutAnchorRegion.Contains(e.Location)
                Case ControlType.TranActionTran
                    IsSelect = MainRegion.Contains(e.Location) OrElse InAnchorRegion.Contains(e.Location) OrElse OutAnchorRegion.Contains(e.Location) OrElse TransmUpRegion.Contains(e.Location) OrElse TransmDownRegion.Contains(e.Location)
                    IsInSelect = InAnchorRegion.Contains(e.Location)
                    IsOutSelect = OutAnchorRegion.Contains(e.Location)
                Case Else
                    IsSelect = False
                    IsInSelect = False
                    IsOutSelect = False
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Releasing any button ends a drag and clears every selection flag; the setters repaint on
    ''' change.
    ''' </summary>
    Private Sub BaseControl_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseUp
        IsSelect = False
        IsInSelect = False
        IsOutSelect = False
    End Sub

    Private Sub BaseControl_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDoubleClick
        ' Reads the selection flags set by the press of this double click; they are cleared again
        ' on release.
        If e.Button = MouseButtons.Left Then
            ' The Type check guards the cast, which expects a Macro-typed block to be an
            ' SFC_Macro.
            If IsSelect AndAlso [Type] = ControlType.Macro Then
                Dim macro As SFC_Macro = CType(Me, SFC_Macro)
                If macro.MacroPanl IsNot Nothing Then
                    ' A new MacroForm is built only when none exists or the previous one was
                    ' disposed. The macro panel is moved into it and docked to fill, and an
                    ' existing form is simply shown again.
                    If f Is Nothing OrElse f.IsDisposed Then
                        f = New MacroForm()
                        f.Name = macro.MacroPanl.Name
                        f.Text = Text
                        f.Controls.Add(macro.MacroPanl)
                        macro.MacroPanl.Visible = True
                        macro.MacroPanl.Dock = DockStyle.Fill
                    End If
                    ' When the inner panel's state is Run or Wait, its Timer1 is started at 500 ms
                    ' before the form is shown.
                    If macro.MacroPanl.SfC_Panl1.State = SFC_Panl.RunStateType.Run OrElse macro.MacroPanl.SfC_Panl1.State = SFC_Panl.RunStateType.Wait Then
                        macro.MacroPanl.SfC_Panl1.Timer1.Interval = 500
                        macro.MacroPanl.SfC_Panl1.Timer1.Start()
                    End If
                    f.Show()
                End If
            End If
            ' Double-clicking an anchor flips its line side between Left and Right, and the
            ' setters repaint the parent.
            If IsInSelect Then
                If InDirSelect = LineType.Left Then
                    InDirSelect = LineType.Right
                Else
                    InDirSelect = LineType.Left
                End If
            End If
            If IsOutSelect Then
                If OutDirSelect = LineType.Left Then
                    OutDirSelect = LineType.Right
                Else
                    OutDirSelect = LineType.Left
                End If
            End If
        End If
    End Sub

    Private Sub BaseControl_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles Me.LostFocus
        ' Losing focus drops every selection flag, as MouseUp does.
        IsSelect = False
        IsInSelect = False
        IsOutSelect = False
    End Sub

    Private Sub BaseControl_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles Me.MouseLeave
        ' Leaving the control drops selection as well, so a drag ends as soon as the cursor leaves
        ' the block's bounds.
        IsSelect = False
        IsInSelect = False
        IsOutSelect = False
    End Sub

    Private Sub BaseControl_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.SizeChanged
        ' Re-applies the constructor's fixed size limits after every size change, so each type
        ' keeps its fixed size.
        Select Case [Type]
            Case ControlType.Init
                MyBase.MaximumSize = New Size(TotalWidth, CInt(TextHeight + 12.0 + 1.0))
                MyBase.MinimumSize = New Size(TotalWidth, CInt(TextHeight + 12.0 + 1.0))
            Case ControlType.Finish, ControlType.ProFinish
                MyBase.MaximumSize = New Size(TotalWidth, CInt(TextHeight + 12.0 + 1.0))
                MyBase.MinimumSize = New Size(TotalWidth, CInt(TextHeight + 12.0 + 1.0))
            Case ControlType.Action, ControlType.Macro
                MyBase.MaximumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 1.0))
                MyBase.MinimumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 1.0))
            Case ControlType.ActionTransm
                MyBase.MaximumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 12.5 + 8.333333333333334 + 1.0))
                MyBase.MinimumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 12.5 + 8.333333333333334 + 1.0))
            Case ControlType.TransmAction
                MyBase.MaximumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 12.5 + 8.333333333333334 + 1.0))
                MyBase.MinimumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 12.5 + 8.333333333333334 + 1.0))
            Case ControlType.TranActionTran
                MyBase.MaximumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 25.0 + 16.666666666666668 + 1.0))
                MyBase.MinimumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 25.0 + 16.666666666666668 + 1.0))
        End Select
    End Sub

    Private Sub BaseControl_ParentChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.ParentChanged
        ' Keeps Panl in step with the parent: an SFC_Panl parent is cached, and any other parent,
        ' or none, clears it.
        If TypeOf Parent Is SFC_Panl Then
            Panl = CType(Parent, SFC_Panl)
            Return
        End If
        Panl = Nothing
    End Sub

    ''' <summary>
    ''' Chooses geometry and drawing. Init has only an output, Finish and ProFinish only an input,
    ''' and the rest have both. ActionTransm adds a lower transmission box, TransmAction an upper
    ''' one, and TranActionTran both.
    ''' </summary>
    Public Enum ControlType As Integer
        Init = 0
        Finish = 1
        ProFinish = 2
        Action = 3
        ActionTransm = 4
        TransmAction = 5
        TranActionTran = 6
        Macro = 7
    End Enum

    ''' <summary>
    ''' The side chosen for a connection line, toggled by double-clicking an anchor.
    ''' </summary>
    Public Enum LineType As Integer
        Left = 0
        Right = 1
    End Enum

    ''' <summary>
    ''' The run state of a block. OutColor maps it to a color, and Paint fills transmission boxes
    ''' and blackens anchors for TransmUp, TransmDown and Active.
    ''' </summary>
    Public Enum StateType As Integer
        Idle = 0
        TransmUp = 1
        TransmDown = 2
        Active = 3
        Complete = 4
        ProStop = 5
        Err = 6
    End Enum

    Private Delegate Sub work()

End Class
