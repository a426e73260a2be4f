' Provides the shared base for the flow-chart node controls: it fixes each node's size from its
' ControlType, works out the anchor, mark, body and transfer-box rectangles, and paints them in a
' colour chosen by State and selection. Mouse handlers set three selection flags on press, drag
' the node within its parent, and clear the flags on release, leave or focus loss. Double-click
' toggles the line direction of a selected anchor, and for a Macro node it opens that node's panel
' in a window. Outgoing links live in an 11-slot array whose last slot is the stop-handling link.
' AddControl is the single path that writes a slot; it mirrors each link into the target's
' InAnchor list and notifies the owning panel.
Imports System.ComponentModel
Imports System.ComponentModel.Design
''' <summary>
''' 基控件
''' </summary>
<Designer(GetType(BaseDesigner))> Public MustInherit Class SFC_Base
    Inherits Control
#Region "控件定义"

#Region "鼠标事件"
    ''' <summary>
    ''' Set on every mouse press to the negated client press point. MouseMove adds it to the screen
    ''' cursor position, so the control's top-left corner follows the cursor and keeps the point
    ''' that was grabbed under it.
    ''' </summary>
    Private mouse_offset As Point '鼠标偏移
    Friend MouseLoc As Point '鼠标位置
#End Region

#Region "宏定义"
    ''' <summary>
    ''' Created on the first left double-click of a selected Macro node and reused on later
    ''' double-clicks until the window is disposed, so repeated double-clicks show one window rather
    ''' than opening new ones.
    ''' </summary>
    Friend MacroForm As MacroForm
#End Region

#Region "所属面板"
    ''' <summary>
    ''' Written only by the ParentChanged handler. It holds the parent when that parent is an
    ''' SFC_Panle and Nothing otherwise, so links made while the node sits in any other container
    ''' change the slots without raising the panel's OnCheckEvent.
    ''' </summary>
    Public Panl As SFC_Panle
#End Region

#Region "控件类型"
    ''' <summary>
    ''' Assigned once in the constructor. It decides the fixed height, which regions are non-empty,
    ''' what Paint draws, which regions a mouse press tests, and whether the output anchor and input
    ''' anchor positions are computed at all.
    ''' </summary>
    Public ReadOnly Type As ControlType
#End Region

#End Region

#Region "控件属性"
#Region "选中"
    ''' <summary>
    ''' Backing field for IsSelect. It is set by MouseDown hit-testing and cleared by MouseUp,
    ''' MouseLeave and LostFocus. MouseMove drags the node only while it is true, and Paint draws
    ''' the whole node in BlueViolet while it is true.
    ''' </summary>
    Private MyIsSelect As Boolean
    <Browsable(True)>
    <Description("选中")>
    <Category("流程控制")>
    Public Overloads Property IsSelect As Boolean
        Get
            Return MyIsSelect
        End Get
        Friend Set(value As Boolean)
            ' The comparison skips Refresh when the value does not change, because MouseUp,
            ' MouseLeave and LostFocus each write False on every event.
            If MyIsSelect <> value Then
                MyIsSelect = value
                Refresh()
            End If
        End Set
    End Property
#End Region

#End Region

#Region "事件"

#Region "输入锚点选中"
    ''' <summary>
    ''' True only when the last left press landed inside InAnchorRegion. Init nodes never set it,
    ''' because InAnchorRegion is empty for them. A left double-click reads it to flip InDirSelect.
    ''' </summary>
    Private MyInIsSelect As Boolean
    <Browsable(True)>
    <Description("输入锚点选中")>
    <Category("流程控制")>
    Public Overloads Property IsInSelect As Boolean
        Get
            Return MyInIsSelect
        End Get
        Friend Set(value As Boolean)
            If MyInIsSelect <> value Then
                MyInIsSelect = value
                Refresh()
            End If
        End Set
    End Property

#End Region

#Region "输出锚点选中"
    ''' <summary>
    ''' True only when the last left press landed inside OutAnchorRegion. Finish and ProFinish nodes
    ''' never set it, because their output region is empty. A left double-click reads it to flip
    ''' OutDirSelect.
    ''' </summary>
    Private MyOutIsSelect As Boolean
    <Browsable(True)>
    <Description("输出锚点选中")>
    <Category("流程控制")>
    Public Overloads Property IsOutSelect As Boolean
        Get
            Return MyOutIsSelect
        End Get
        Friend Set(value As Boolean)
            If MyOutIsSelect <> value Then
                MyOutIsSelect = value
                Refresh()
            End If
        End Set
    End Property


#End Region

#Region "激活事件"
    <Browsable(True)>
    <Description("激活事件")>
    <Category("流程控制")>
    Public Event Active(sender As Object)

    ''' <summary>
    ''' Public entry point that raises Active with this control as the sender. Nothing in this class
    ''' raises it on its own, so it fires only when other code calls this method.
    ''' </summary>
    Public Sub OnActive()
        RaiseEvent Active(Me)
    End Sub

#End Region

#Region "停止处理事件"
    ''' <summary>
    ''' 被停止时激活：如果控制本类的站点被停止，那么在停止完成前会先判断是否在part操作中，如果在part操作中则激活Stop事件，
    ''' </summary>
    ''' <param name="sender"></param>
    <Browsable(False)>
    <Description("停止处理事件")>
    Public Event StopEx(sender As Object)

    ''' <summary>
    ''' Raises StopEx with this control as the sender. Like OnActive, it is driven only by outside
    ''' callers, since this class never calls it itself.
    ''' </summary>
    Public Sub OnStopEx()
        RaiseEvent StopEx(Me)
    End Sub
#End Region

#Region "状态改变事件"
    ''' <summary>
    ''' 状态改变
    ''' </summary>
    ''' <param name="State">新状态</param>
    ''' <param name="sender"></param>
    <Browsable(True)>
    <Description("状态改变事件")>
    <Category("流程控制")>
    Public Event StateChange(sender As Object, State As StateType)

    ''' <summary>
    ''' Called only from the State setter, and only after the new value has been stored. Handlers
    ''' that read sender.State therefore already see the new state.
    ''' </summary>
    Friend Sub OnStateChange(State As StateType)
        RaiseEvent StateChange(Me, State)
    End Sub
#End Region

#End Region
    Private Delegate Sub work()


    ''' <summary>
    ''' 基控件类型
    ''' </summary>
    Public Enum ControlType
        ''' <summary>
        ''' 初始位置站点
        ''' </summary>
        [Init]
        ''' <summary>
        ''' 结束位置站点
        ''' </summary>
        [Finish]
        ''' <summary>
        ''' 暂停后结束位置站点
        ''' </summary>
        [ProFinish]
        ''' <summary>
        ''' 动作
        ''' </summary>
        [Action]
        ''' <summary>
        ''' 动作+传输
        ''' </summary>
        [ActionTransm]
        ''' <summary>
        ''' 传输+动作
        ''' </summary>
        [TransmAction]
        ''' <summary>
        ''' 传输+动作+传输
        ''' </summary>
        TranActionTran
        ''' <summary>
        ''' 操作宏
        ''' </summary>
        [Macro]
    End Enum
    ''' <summary>
    ''' 状态类型
    ''' </summary>
    Public Enum StateType
        ''' <summary>
        ''' 空闲
        ''' </summary>
        [Idle]
        ''' <summary>
        ''' 传输上
        ''' </summary>
        [TransmUp]
        ''' <summary>
        ''' 传输下
        ''' </summary>
        [TransmDown]
        ''' <summary>
        ''' 动作中
        ''' </summary>
        [Active]
        ''' <summary>
        ''' 完成
        ''' </summary>
        [Complete]
        ''' <summary>
        ''' 暂停
        ''' </summary>
        [ProStop]
        ''' <summary>
        ''' 错误
        ''' </summary>
        [Err]
    End Enum
    ''' <summary>
    ''' 绘制方向类型
    ''' </summary>
    Public Enum LineType
        ''' <summary>
        ''' 左方向
        ''' </summary>
        [Left]
        ''' <summary>
        ''' 右方向
        ''' </summary>
        [Right]
    End Enum
#Region "构造函数"
    ''' <summary>
    ''' SupportsTransparentBackColor is enabled before BackColor is set to Transparent, because
    ''' WinForms rejects a transparent back colour on a control without that style. Height is pinned
    ''' by making MaximumSize equal MinimumSize, and width is always TotalWidth (100). Worked
    ''' heights with TextHeight 33 are as follows. Init, Finish and ProFinish: 33+12+1 = 46. Action
    ''' and Macro: 33+24+1 = 58. ActionTransm and TransmAction: 33+24+12.5+8.33+1 = 78.83, which
    ''' CInt rounds to 79. TranActionTran: 33+24+25+16.67+1 = 99.67, which rounds to 100. The
    ''' SizeChanged handler repeats the same table.
    ''' </summary>
    Protected Friend Sub New(Type As ControlType)
        '设置双缓冲
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor, True)
        '设置透明
        BackColor = Color.Transparent
        '获取类型
        Me.Type = Type
        '设置大小
        Select Case Type
            ' The 12 added here equals AnchorWidth + AnchorLineLength (8+4). Init has only an
            ' output anchor and Finish/ProFinish only an input anchor, so these three share the
            ' 46-pixel height.
            Case ControlType.Init
                MaximumSize = New Size(TotalWidth, CInt(TextHeight + 12.0 + 1.0))
                MinimumSize = New Size(TotalWidth, CInt(TextHeight + 12.0 + 1.0))
            Case ControlType.Finish, ControlType.ProFinish
                MaximumSize = New Size(TotalWidth, CInt(TextHeight + 12.0 + 1.0))
                MinimumSize = New Size(TotalWidth, CInt(TextHeight + 12.0 + 1.0))
            Case ControlType.Action
                MaximumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 1.0))
                MinimumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 1.0))
            Case ControlType.Macro
                MaximumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 1.0))
                MinimumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 1.0))
            ' 79 pixels tall. OutAnchorRegion therefore starts at 79-8-1 = 70, which leaves room
            ' below the transfer box that TransmDownRegion places at 53 for ActionTransm.
            Case ControlType.ActionTransm
                MaximumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 12.5 + 8.333333333333334 + 1.0))
                MinimumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 12.5 + 8.333333333333334 + 1.0))
            Case ControlType.TransmAction
                MaximumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 12.5 + 8.333333333333334 + 1.0))
                MinimumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 12.5 + 8.333333333333334 + 1.0))
            ' 100 pixels tall, the tallest node. Its lower transfer box starts at 73 and its
            ' output anchor region at 100-9 = 91.
            Case ControlType.TranActionTran
                MaximumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 25.0 + 16.666666666666668 + 1.0))
                MinimumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 25.0 + 16.666666666666668 + 1.0))
        End Select
    End Sub
#End Region

#Region "内置属性"
#Region "排序后的编号"
    ''' <summary>
    ''' A value of -1 means the node has not yet been numbered. The Friend setter keeps only
    ''' non-negative values, so once a number has been assigned this property cannot be reset to -1
    ''' through it.
    ''' </summary>
    Private MyNum As Integer = -1
    <Browsable(True)>
    <Description("排序后的编号")>
    <Category("流程控制")>
    Public Property Num As Integer
        Get
            Return MyNum
        End Get
        Friend Set(value As Integer)
            If MyNum <> value Then
                ' A negative value is silently dropped and the previous number is kept. For
                ' example, setting -1 on a node numbered 3 leaves it at 3.
                If value >= 0 Then MyNum = value
            End If
        End Set
    End Property
#End Region

#Region "暂停有效"
    Private _WaitEnable As Boolean = True
    <Browsable(True)>
    <Description("暂停有效")>
    <Category("流程控制")>
    Public Property WaitEnable As Boolean
        Get
            Return _WaitEnable
        End Get
        Set(value As Boolean)
            _WaitEnable = value
        End Set
    End Property
#End Region

#Region "输入锚定合并处理"
    ''' <summary>
    ''' True when two or more distinct predecessors link into this node. AddControl on each
    ''' predecessor adds that predecessor to InAnchor only if it is not already present, so a
    ''' predecessor that uses several slots is counted once.
    ''' </summary>
    <Browsable(True)>
    <Description("输入锚点合并处理")>
    <Category("流程控制")>
    Public ReadOnly Property InMerge As Boolean
        Get
            Return InAnchor.Count > 1
        End Get

    End Property
#End Region

#Region "状态"
    ''' <summary>
    ''' The setter stores the new state and raises StateChange but does not invalidate the control.
    ''' OutColor and the state-dependent fills in Paint take effect at the next paint of this
    ''' control.
    ''' </summary>
    Private MyState As StateType = StateType.Idle
    <Browsable(True)>
    <Description("状态")>
    <Category("流程控制")>
    Public Property State As StateType
        Get
            Return MyState
        End Get
        Friend Set(value As StateType)
            ' Writing the current value again returns early, so StateChange fires only on a real
            ' transition.
            If value = MyState Then Exit Property
            MyState = value
            '发送状态改变事件
            OnStateChange(MyState)
        End Set
    End Property
#End Region

#Region "输出颜色"
    ''' <summary>
    ''' Gives the outline and text colour for each state: Err is red; TransmUp, TransmDown and
    ''' Active are green; Idle and Complete are black; ProStop is SkyBlue. All seven StateType
    ''' values are mapped. Paint uses BlueViolet instead while IsSelect is true.
    ''' </summary>
    <Browsable(True)>
    <Description("输出颜色")>
    <Category("流程控制")>
    Public ReadOnly Property OutColor As Color
        Get
            Dim MyColor As Color
            ''' <summary>
            ''' 根据状态选择颜色
            ''' </summary>
            Select Case State
                Case StateType.Err
                    MyColor = Color.Red
                Case StateType.TransmUp, StateType.TransmDown, StateType.Active
                    MyColor = Color.Green
                Case StateType.Idle, StateType.Complete
                    MyColor = Color.Black
                Case StateType.ProStop
                    MyColor = Color.SkyBlue
            End Select
            Return MyColor
        End Get
    End Property
#End Region

#Region "输入绘制方向选择"
    ''' <summary>
    ''' Defaults to Right. The setter repaints the parent rather than this control, because this
    ''' control's own Paint handler never reads the direction.
    ''' </summary>
    Private MyDirSelect As LineType = LineType.Right
    <Browsable(True)>
    <Description("输入绘制方向选择")>
    <Category("流程控制")>
    Public Property InDirSelect As LineType
        Get
            Return MyDirSelect
        End Get
        Set(value As LineType)
            ' An unchanged value returns before the parent refresh, so double-click toggling costs
            ' one repaint per real change.
            If value = MyDirSelect Then Exit Property
            MyDirSelect = value
            '刷新
            Parent?.Refresh()
        End Set
    End Property
#End Region

#Region "输出绘制方向选择"
    ''' <summary>
    ''' Output-side counterpart of InDirSelect. It also defaults to Right, is flipped by a
    ''' double-click on the output anchor, and refreshes only the parent when it changes.
    ''' </summary>
    Private MyOutDirSelect As LineType = LineType.Right
    <Browsable(True)>
    <Description("输出绘制方向选择")>
    <Category("流程控制")>
    Public Property OutDirSelect As LineType
        Get
            Return MyOutDirSelect
        End Get
        Set(value As LineType)
            If value = MyOutDirSelect Then Exit Property
            MyOutDirSelect = value
            '刷新
            Parent?.Refresh()
        End Set
    End Property
#End Region

#Region "绘制方向选择"
    ''' <summary>
    ''' Writing sets both directions, which can cause two parent refreshes. Reading returns only
    ''' OutDirSelect, so if the input and output directions differ, the getter does not reflect
    ''' InDirSelect.
    ''' </summary>
    <Browsable(True)>
    <Description("绘制方向选择")>
    <Category("流程控制")>
    Public Property LineSelect As LineType
        Get
            Return OutDirSelect
        End Get
        Set(value As LineType)
            InDirSelect = value
            OutDirSelect = value
        End Set
    End Property
#End Region

#Region "常数值"
    ''' <summary>
    ''' 控件总宽度
    ''' </summary>
    Friend Const TotalWidth As Integer = 100
    ''' <summary>
    ''' 锚点宽度
    ''' </summary>
    Friend Const AnchorWidth As Integer = 8
    ''' <summary>
    ''' Mark宽度
    ''' </summary>
    Friend Const MarkWidth As Integer = 3
    ''' <summary>
    ''' 填充透明度
    ''' </summary>
    Friend Const ColorAlpha As Integer = 75
    ''' <summary>
    ''' 文本高度
    ''' </summary>
    Friend Shared ReadOnly Property TextHeight As Integer
        Get
            ' The body height used by MainRegion, the mark offsets, the text region and every
            ' fixed node height. Changing it shifts all of these regions and heights together.
            Return 33
        End Get
    End Property
    ''' <summary>
    ''' 传输控件宽度
    ''' </summary>
    Friend Shared ReadOnly Property TransmWidth As Integer
        Get
            Return 33
        End Get
    End Property
    ''' <summary>
    ''' 传输控件高度
    ''' </summary>
    Friend Shared ReadOnly Property TransmHeight As Integer
        Get
            Return 12
        End Get
    End Property
    ''' <summary>
    ''' 传输分隔线长度
    ''' </summary>
    Friend Shared ReadOnly Property TransmLineLength As Integer
        Get
            Return 8
        End Get
    End Property
    ''' <summary>
    ''' 锚点分隔线长度
    ''' </summary>
    Friend Shared ReadOnly Property AnchorLineLength As Integer
        Get
            Return 4
        End Get
    End Property
#End Region

#Region "显示文本"
    ''' <summary>
    ''' Overridden so that a text change invalidates the custom painting. Paint draws the text
    ''' itself with DrawString and does not use any base-class text rendering.
    ''' </summary>
    <Browsable(True)>
    <Description("显示文本")>
    <Category("外观")>
    <Localizable(True)>
    Public Overrides Property Text As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)
            ' An equal string exits before the base setter, so assigning the same text causes no
            ' repaint.
            If MyBase.Text = value Then Exit Property
            MyBase.Text = value
            Invalidate()
        End Set
    End Property
#End Region

#Region "显示文本对齐方式"
    ''' <summary>
    ''' Kept in a field of its own that shadows any inherited member. Only Paint reads it, to choose
    ''' one of the nine positions for the text inside the body.
    ''' </summary>
    Private MyTextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    <Browsable(True)>
    <Description("显示文本对齐方式")>
    <Category("外观")>
    Public Shadows Property TextAlign As ContentAlignment
        Get
            Return MyTextAlign
        End Get
        Set(value As ContentAlignment)
            If MyTextAlign = value Then Exit Property
            MyTextAlign = value
            '重绘
            Invalidate()
        End Set
    End Property
#End Region

#Region "输入锚点链接控件集合"
    ''' <summary>
    ''' Predecessor list: holds every node whose AddControl linked this node into one of its slots.
    ''' Entries are added and removed only by that predecessor's AddControl. The getter returns the
    ''' live list, so any changes a caller makes act directly on the link bookkeeping.
    ''' </summary>
    Private _InAnchor As New List(Of SFC_Base)
    <Browsable(True)>
    <Description("输入锚点链接控件集合")>
    <Category("流程控制")>
    Public ReadOnly Property InAnchor As List(Of SFC_Base)
        Get
            Return _InAnchor
        End Get
    End Property
    Friend ReadOnly InAnchorText As New List(Of String)
    Friend ReadOnly InAnchorColor As New List(Of Color)
    Friend ReadOnly OutAnchorText As New List(Of String)
    Friend ReadOnly OutAnchorColor As New List(Of Color)
#End Region

#Region "输出锚点链接控件组"
    ''' <summary>
    ''' Indices 0–9 back OutAnchor to OutAnchor9, and index 10 backs StopExAnchor. Every loop over
    ''' "normal" outputs stops at Length-2 so that the stop-handling slot is left out.
    ''' </summary>
    Friend MyOutAnchor(10) As SFC_Base '最后一位为停止处理锚点
    ''' <summary>
    ''' Counts the non-empty slots 0 to 9, ignoring the stop-handling slot. The same target in two
    ''' slots is counted twice, so this can exceed the number of distinct successors.
    ''' </summary>
    Public Function GetOutAnchorCount() As Integer
        Dim R As Integer
        For I As Integer = 0 To MyOutAnchor.Length - 2
            If MyOutAnchor(I) IsNot Nothing Then R += 1
        Next
        Return R
    End Function
#End Region

#Region "停止处理是否启用"
    <Browsable(True)>
    <Description("是否使用停止处理链接控件")>
    <Category("流程控制")>
    Public ReadOnly Property StopExAnchorEN As Boolean
        Get
            Return StopExAnchor IsNot Nothing
        End Get

    End Property
#End Region
#Region "停止处理锚点"
    ''' <summary>
    ''' Stored in slot 10 and written through AddControl, so the same type rules apply. Linking a
    ''' Finish or ProFinish here passes the I &lt;&gt; Num test for every index 0–9, which clears
    ''' all ten normal outputs.
    ''' </summary>
    <Browsable(True)>
    <Description("停止处理链接控件")>
    <Category("流程控制")>
    Public Property StopExAnchor As SFC_Base
        Get
            Return MyOutAnchor(10)
        End Get
        Set(value As SFC_Base)
            ' A Nothing value goes through the unlink branch, which removes this node from the old
            ' target's InAnchor unless that target also occupies another slot.
            AddControl(value, 10)
        End Set
    End Property
#End Region

#Region "输出锚点链接控件"
    ''' <summary>
    ''' Slot 0. The setter delegates to AddControl, so an assignment can be ignored, can be refused
    ''' because of what other slots hold, or can clear other slots. The value read back may
    ''' therefore differ from the value just written.
    ''' </summary>
    <Browsable(True)>
    <Description("输出锚点链接控件")>
    <Category("流程控制")>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property OutAnchor As SFC_Base
        Get
            Return MyOutAnchor(0)
        End Get
        Set(value As SFC_Base)
            AddControl(value, 0)
        End Set
    End Property
    ''' <summary>
    ''' OutAnchor1 to OutAnchor9 repeat the slot-0 pattern for slots 1 to 9. AddControl also uses
    ''' these setters to clear the other slots after a Finish or ProFinish link.
    ''' </summary>
    <Browsable(True)>
    <Description("输出锚点链接控件1")>
    <Category("流程控制")>
    Public Property OutAnchor1 As SFC_Base
        Get
            Return MyOutAnchor(1)
        End Get
        Set(value As SFC_Base)
            AddControl(value, 1)
        End Set
    End Property
    <Browsable(True)>
    <Description("输出锚点链接控件2")>
    <Category("流程控制")>
    Public Property OutAnchor2 As SFC_Base
        Get
            Return MyOutAnchor(2)
        End Get
        Set(value As SFC_Base)
            AddControl(value, 2)
        End Set
    End Property
    <Browsable(True)>
    <Description("输出锚点链接控件3")>
    <Category("流程控制")>
    Public Property OutAnchor3 As SFC_Base
        Get
            Return MyOutAnchor(3)
        End Get
        Set(value As SFC_Base)
            AddControl(value, 3)
        End Set
    End Property
    <Browsable(True)>
    <Description("输出锚点链接控件4")>
    <Category("流程控制")>
    Public Property OutAnchor4 As SFC_Base
        Get
            Return MyOutAnchor(4)
        End Get
        Set(value As SFC_Base)
            AddControl(value, 4)
        End Set
    End Property
    <Browsable(True)>
    <Description("输出锚点链接控件5")>
    <Category("流程控制")>
    Public Property OutAnchor5 As SFC_Base
        Get
            Return MyOutAnchor(5)
        End Get
        Set(value As SFC_Base)
            AddControl(value, 5)
        End Set
    End Property
    <Browsable(True)>
    <Description("输出锚点链接控件6")>
    <Category("流程控制")>
    Public Property OutAnchor6 As SFC_Base
        Get
            Return MyOutAnchor(6)
        End Get
        Set(value As SFC_Base)
            AddControl(value, 6)
        End Set
    End Property
    <Browsable(True)>
    <Description("输出锚点链接控件7")>
    <Category("流程控制")>
    Public Property OutAnchor7 As SFC_Base
        Get
            Return MyOutAnchor(7)
        End Get
        Set(value As SFC_Base)
            AddControl(value, 7)
        End Set
    End Property
    <Browsable(True)>
    <Description("输出锚点链接控件8")>
    <Category("流程控制")>
    Public Property OutAnchor8 As SFC_Base
        Get
            Return MyOutAnchor(8)
        End Get
        Set(value As SFC_Base)
            AddControl(value, 8)
        End Set
    End Property
    <Browsable(True)>
    <Description("输出锚点链接控件9")>
    <Category("流程控制")>
    Public Property OutAnchor9 As SFC_Base
        Get
            Return MyOutAnchor(9)
        End Get
        Set(value As SFC_Base)
            AddControl(value, 9)
        End Set
    End Property
    Friend OutState(10) As StateType

#End Region

#Region "锚点位置"
#Region "输入锚点位置"
    ''' <summary>
    ''' Given in parent coordinates, so it includes Location; the *Region properties below are in
    ''' client coordinates. An Init node returns (0,0) because it has no input. Example: a node at
    ''' (200,50) gives (250,54).
    ''' </summary>
    <Browsable(True)>
    <Description("输入锚点位置")>
    <Category("位置")>
    Public ReadOnly Property InAnchorPos As PointF
        Get
            Dim P As PointF
            Select Case Type
                Case ControlType.Init
                Case Else
                    ' Width / 2 is floating division, so an odd width keeps its half pixel in the
                    ' PointF.
                    P.X = Location.X + Width / 2
                    P.Y = Location.Y + AnchorWidth / 2
            End Select
            Return P
        End Get
    End Property
#End Region

#Region "输出锚点位置"
    ''' <summary>
    ''' Given in parent coordinates. Finish and ProFinish return (0,0). Example: an Action node at
    ''' (200,50) with height 58 gives Y = 50+58-4 = 104, the centre of its bottom anchor circle.
    ''' </summary>
    <Browsable(True)>
    <Description("输出锚点位置")>
    <Category("位置")>
    Public ReadOnly Property OutAnchorPos As PointF
        Get
            Dim P As PointF
            Select Case Type
                Case ControlType.Finish, ControlType.ProFinish
                Case Else
                    P.X = Location.X + Width / 2
                    P.Y = Location.Y + Height - AnchorWidth / 2
            End Select
            Return P
        End Get
    End Property
#End Region

#Region "输入锚点区域"
    <Browsable(True)>
    <Description("输入锚点区域")>
    <Category("位置")>
    Public ReadOnly Property InAnchorRegion As Rectangle
        Get
            Dim R As Rectangle
            Select Case Type
                Case ControlType.Init
                Case Else
                    ' This centres the 8-pixel anchor: 46 for width 100. Init
                    ' gets an empty rectangle, so Contains is always false for its input.
                    R.X = Width / 2 - AnchorWidth / 2
                    R.Y = 0
                    R.Width = AnchorWidth
                    R.Height = AnchorWidth
            End Select
            Return R
        End Get
    End Property
#End Region

#Region "输出锚点区域"
    ''' <summary>
    ''' Given in client coordinates, matching the MouseDown hit-tests. Finish and ProFinish get an
    ''' empty rectangle, so their output can never be hit.
    ''' </summary>
    <Browsable(True)>
    <Description("输出锚点区域")>
    <Category("位置")>
    Public ReadOnly Property OutAnchorRegion As Rectangle
        Get
            Dim R As Rectangle
            Select Case Type
                Case ControlType.Finish, ControlType.ProFinish
                Case Else
                    R.X = Width / 2 - AnchorWidth / 2
                    ' Example: for an Action node of height 58, Y = 58-8-1 = 49. The circle then
                    ' spans rows 49 to 57, so the ellipse outline stays inside the 58-pixel client
                    ' area.
                    R.Y = Height - AnchorWidth - 1
                    R.Width = AnchorWidth
                    R.Height = AnchorWidth
            End Select
            Return R
        End Get
    End Property
#End Region

#Region "主体区域"
    ''' <summary>
    ''' The body is always 100×33. Its top depends on what lies above it: 0 for Init, 12 when only
    ''' an input anchor is above, and 32 when an upper transfer box is also above.
    ''' </summary>
    <Browsable(True)>
    <Description("主体区域")>
    <Category("位置")>
    Public ReadOnly Property MainRegion As Rectangle
        Get
            Dim R As Rectangle
            Select Case Type
                Case ControlType.Init
                    R.X = 0
                    R.Y = 0
                    R.Width = TotalWidth
                    R.Height = TextHeight
                Case ControlType.Finish, ControlType.ProFinish, ControlType.Action, ControlType.ActionTransm, ControlType.Macro
                    R.X = 0
                    ' 12: the input anchor and its stub above the body. Init has no input anchor,
                    ' so its body starts at 0.
                    R.Y = AnchorWidth + AnchorLineLength
                    R.Width = TotalWidth
                    R.Height = TextHeight
                Case ControlType.TransmAction, ControlType.TranActionTran
                    R.X = 0
                    ' Example: 8+4+12+8 = 32. That is the input anchor, its stub, the upper
                    ' transfer box and its connector line, stacked in that order.
                    R.Y = AnchorWidth + AnchorLineLength + TransmHeight + TransmLineLength
                    R.Width = TotalWidth
                    R.Height = TextHeight
            End Select
            Return R
        End Get
    End Property
#End Region

#Region "上Mark区域"
    ''' <summary>
    ''' A 3-pixel strip near the top of the body, 2 pixels below the body's top edge. Init falls
    ''' outside both cases and gets an empty rectangle.
    ''' </summary>
    <Browsable(True)>
    <Description("上Mark区域")>
    <Category("位置")>
    Public ReadOnly Property MarkUpRegion As Rectangle
        Get
            Dim R As Rectangle
            Select Case Type
                Case ControlType.Finish, ControlType.ProFinish, ControlType.Action, ControlType.ActionTransm, ControlType.Macro
                    R.X = 0
                    ' Example: 8+4+2 = 14. Paint draws the strip one row higher, at 13, and a thin
                    ' line at 17.
                    R.Y = AnchorWidth + AnchorLineLength + 2
                    R.Width = TotalWidth
                    R.Height = MarkWidth
                Case ControlType.TransmAction, ControlType.TranActionTran
                    R.X = 0
                    R.Y = AnchorWidth + AnchorLineLength + TransmHeight + TransmLineLength + 2
                    R.Width = TotalWidth
                    R.Height = MarkWidth
            End Select
            Return R
        End Get
    End Property
#End Region

#Region "下Mark区域"
    ''' <summary>
    ''' Only X and Y are read by Paint, which supplies its own height of MarkWidth. Finish and
    ''' ProFinish get an empty rectangle and are drawn with no lower strip.
    ''' </summary>
    <Browsable(True)>
    <Description("下Mark区域")>
    <Category("位置")>
    Public ReadOnly Property MarkDownRegion As Rectangle
        Get
            Dim R As Rectangle
            Select Case Type
                Case ControlType.Init, ControlType.Action, ControlType.Macro, ControlType.ActionTransm, ControlType.TransmAction, ControlType.TranActionTran
                    R.X = 0
                    ' The strip sits in the last 3 rows of the body. Example for Action: 12+33-3 =
                    ' 42. For Init: 0+33-3 = 30.
                    R.Y = MainRegion.Y + MainRegion.Height - MarkWidth
                    R.Width = TotalWidth
                    R.Height = TextHeight
            End Select
            Return R
        End Get
    End Property
#End Region

#Region "上传输区域"
    ''' <summary>
    ''' Non-empty only for TransmAction and TranActionTran, and only these two types include it in
    ''' their MouseDown hit test.
    ''' </summary>
    <Browsable(True)>
    <Description("上传输区域")>
    <Category("位置")>
    Public ReadOnly Property TransmUpRegion As Rectangle
        Get
            Dim R As Rectangle
            Select Case Type
                Case ControlType.TransmAction, ControlType.TranActionTran
                    ' 50 - 16.5 = 33.5 is converted implicitly to Integer with round-half-to-even,
                    ' giving 34. This matches the 100-(32)/2 = 34 that Paint computes for the
                    ' lower box.
                    R.X = TotalWidth / 2 - TransmWidth / 2
                    R.Y = AnchorWidth + AnchorLineLength
                    R.Width = TransmWidth
                    R.Height = TransmHeight
            End Select
            Return R
        End Get
    End Property
#End Region

#Region "下传输区域"
    ''' <summary>
    ''' Non-empty only for ActionTransm and TranActionTran, placed one connector length below the
    ''' body.
    ''' </summary>
    <Browsable(True)>
    <Description("下传输区域")>
    <Category("位置")>
    Public ReadOnly Property TransmDownRegion As Rectangle
        Get
            Dim R As Rectangle
            Select Case Type
                Case ControlType.ActionTransm
                    R.X = TotalWidth / 2 - TransmWidth / 2
                    ' Example: 8+4+33+8 = 53. The box spans rows 53 to 65, above the output anchor
                    ' at 70 in a 79-pixel node.
                    R.Y = AnchorWidth + AnchorLineLength + TextHeight + TransmLineLength
                    R.Width = TransmWidth
                    R.Height = TransmHeight
                Case ControlType.TranActionTran
                    R.X = TotalWidth / 2 - TransmWidth / 2
                    ' Example: 8+4+12+8+33+8 = 73. The box spans rows 73 to 85, above the output
                    ' anchor at 91 in a 100-pixel node.
                    R.Y = AnchorWidth + AnchorLineLength + TransmHeight + TransmLineLength + TextHeight + TransmLineLength
                    R.Width = TransmWidth
                    R.Height = TransmHeight
            End Select
            Return R
        End Get
    End Property
#End Region
#End Region
#End Region

#Region "控件方法"
#Region "主体绘制"
    ''' <summary>
    ''' Draws the whole node in the Paint event. One Select Case on Type draws that type's anchors
    ''' (circle plus 4-pixel stub), marks (translucent strip plus thin line), body rectangle and
    ''' transfer boxes, using positions from the region properties. A shared block then draws the
    ''' design-time marker and the aligned text inside R, which every handled type has positioned by
    ''' that point. A transfer box is filled at ColorAlpha while State names its phase, and the
    ''' output anchor turns black while the node is running.
    ''' </summary>
    Private Sub SFC_Base_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Try
            Dim P As PointF
            Dim R, R1 As Rectangle
            '设置颜色
            Dim MyColor As Color
            ' Selection overrides the state colour for every outline and for the text, so a
            ' selected node in Err still draws in BlueViolet.
            If IsSelect Then
                MyColor = Color.BlueViolet
            Else
                MyColor = OutColor
            End If
            '设置区域
            R.Width = TotalWidth - 1
            ' R is 99 wide because DrawRectangle covers width+1 pixels, so the outline fills
            ' exactly 100 columns. R1 is shrunk to 32×11 for the same reason, so its outline
            ' covers 33×12.
            R.Height = TextHeight
            R1.Width = TransmWidth - 1
            R1.Height = TransmHeight - 1
            Dim RA As New Rectangle
            RA.Width = AnchorWidth
            RA.Height = AnchorWidth

            ' MarkR carries only the strip size here. Each case copies X and Y from MarkUpRegion
            ' or MarkDownRegion, because those properties report a different height.
            Dim MarkR As New Rectangle
            MarkR.Width = TotalWidth - 1
            MarkR.Height = MarkWidth
            ' Each case is self-contained and reuses RA, P, P2 and R1 in sequence, so the order of
            ' assignments inside a case matters: a later shape reads values the earlier lines left
            ' behind.
            Select Case Type
                Case ControlType.Init
                    '与OutAnchor连接
                    RA.X = OutAnchorRegion.X
                    ' Init draws only an output anchor. Example: RA is at (46,37), and its stub
                    ' runs from y=37 up to y=33, the body's bottom edge.
                    RA.Y = OutAnchorRegion.Y
                    P.X = TotalWidth / 2
                    P.Y = RA.Y
                    Dim P2 As New PointF(TotalWidth / 2, P.Y - AnchorLineLength)
                    Using MP As New Pen(MyColor)
                        e.Graphics.DrawEllipse(MP, RA)
                        e.Graphics.DrawLine(MP, P, P2)
                    End Using
                    ' Lower mark for Init: the strip is filled at rows 30 to 32, and a line is
                    ' drawn two rows above the strip at y=28.
                    MarkR.X = MarkDownRegion.X
                    MarkR.Y = MarkDownRegion.Y
                    Using MB As New SolidBrush(Color.FromArgb(128, MyColor))
                        e.Graphics.FillRectangle(MB, MarkR) '绘制下MarkR
                    End Using
                    Using MP As New Pen(Color.FromArgb(128, MyColor))
                        e.Graphics.DrawLine(MP, New PointF(R.X, MarkR.Y - 2), New PointF(R.X + MarkR.Width, MarkR.Y - 2))
                    End Using

                    '主区域
                    R.X = MainRegion.X
                    R.Y = MainRegion.Y
                    Using MP As New Pen(MyColor)
                        e.Graphics.DrawRectangle(MP, R)
                    End Using
                Case ControlType.Finish
                    '主区域
                    '与InAnchor连接
                    RA.X = InAnchorRegion.X
                    ' The input stub starts at the bottom of the circle, 0+8 = 8, and runs to 12,
                    ' where the body begins.
                    RA.Y = InAnchorRegion.Y
                    P.X = TotalWidth / 2
                    P.Y = RA.Y + AnchorWidth
                    Dim P2 As New PointF(TotalWidth / 2, P.Y + AnchorLineLength)
                    Using MP As New Pen(MyColor)
                        e.Graphics.DrawEllipse(MP, RA)
                        e.Graphics.DrawLine(MP, P, P2)
                    End Using
                    ' The strip is drawn at MarkUpRegion.Y - 1 = 13 and spans rows 13 to 15. The
                    ' line below it sits at 13+3+1 = 17.
                    MarkR.X = MarkUpRegion.X
                    MarkR.Y = MarkUpRegion.Y - 1
                    Using MB As New SolidBrush(Color.FromArgb(128, MyColor))
                        e.Graphics.FillRectangle(MB, MarkR) '绘制上MarkR
                    End Using
                    Using MP As New Pen(Color.FromArgb(128, MyColor))
                        e.Graphics.DrawLine(MP, New PointF(R.X, MarkR.Y + MarkR.Height + 1), New PointF(R.X + MarkR.Width, MarkR.Y + MarkR.Height + 1))
                    End Using

                    R.X = MainRegion.X
                    R.Y = MainRegion.Y
                    Using MP As New Pen(MyColor)
                        e.Graphics.DrawRectangle(MP, R)
                    End Using

                Case ControlType.ProFinish
                    '主区域
                    '与InAnchor连接
                    RA.X = InAnchorRegion.X
                    RA.Y = InAnchorRegion.Y
                    P.X = TotalWidth / 2
                    P.Y = RA.Y + AnchorWidth
                    Dim P2 As New PointF(TotalWidth / 2, P.Y + AnchorLineLength)
                    Using MP As New Pen(MyColor)
                        e.Graphics.DrawEllipse(MP, RA)
                        e.Graphics.DrawLine(MP, P, P2)
                    End Using
                    '绘制上MarkR
                    MarkR.X = MarkUpRegion.X
                    MarkR.Y = MarkUpRegion.Y - 1
                    Using MB As New SolidBrush(Color.FromArgb(128, MyColor))
                        e.Graphics.FillRectangle(MB, MarkR)
                    End Using
                    ' ProFinish draws the same single line as Finish at 17 plus a second line at
                    ' 19. This double line is the only drawn difference between the two types.
                    Using MP As New Pen(Color.FromArgb(128, MyColor))
                        e.Graphics.DrawLine(MP, New PointF(R.X, MarkR.Y + MarkR.Height + 1), New PointF(R.X + MarkR.Width, MarkR.Y + MarkR.Height + 1))
                        e.Graphics.DrawLine(MP, New PointF(R.X, MarkR.Y + MarkR.Height + 3), New PointF(R.X + MarkR.Width, MarkR.Y + MarkR.Height + 3))
                    End Using
                    R.X = MainRegion.X
                    R.Y = MainRegion.Y
                    Using MP As New Pen(MyColor)
                        e.Graphics.DrawRectangle(MP, R)
                    End Using
                ' Action draws both anchors and both marks around the body. The output stub runs
                ' from the top of the bottom circle (49) up to 45, the body's bottom edge.
                Case ControlType.Action
                    '主区域
                    '与InAnchor连接
                    RA.X = InAnchorRegion.X
                    RA.Y = InAnchorRegion.Y
                    P.X = TotalWidth / 2
                    P.Y = RA.Y + AnchorWidth
                    Dim P2 As New PointF(TotalWidth / 2, P.Y + AnchorLineLength)
                    Using MP As New Pen(MyColor)
                        e.Graphics.DrawEllipse(MP, RA)
                        e.Graphics.DrawLine(MP, P, P2)
                    End Using
                    '与OutAnchor连接
                    RA.X = OutAnchorRegion.X
                    RA.Y = OutAnchorRegion.Y
                    P.X = TotalWidth / 2
                    P.Y = RA.Y
                    P2.X = TotalWidth / 2
                    P2.Y = P.Y - AnchorLineLength
                    Using MP As New Pen(MyColor)
                        e.Graphics.DrawEllipse(MP, RA)
                        e.Graphics.DrawLine(MP, P, P2)
                    End Using


                    '绘制上MarkR
                    MarkR.X = MarkUpRegion.X
                    MarkR.Y = MarkUpRegion.Y - 1
                    Using MB As New SolidBrush(Color.FromArgb(128, MyColor))
                        e.Graphics.FillRectangle(MB, MarkR)
                    End Using
                    Using MP As New Pen(Color.FromArgb(128, MyColor))
                        e.Graphics.DrawLine(MP, New PointF(R.X, MarkR.Y + MarkR.Height + 1), New PointF(R.X + MarkR.Width, MarkR.Y + MarkR.Height + 1))
                    End Using
                    MarkR.X = MarkDownRegion.X
                    MarkR.Y = MarkDownRegion.Y
                    Using MB As New SolidBrush(Color.FromArgb(128, MyColor))
                        e.Graphics.FillRectangle(MB, MarkR) '绘制下MarkR
                    End Using
                    Using MP As New Pen(Color.FromArgb(128, MyColor))
                        e.Graphics.DrawLine(MP, New PointF(R.X, MarkR.Y - 2), New PointF(R.X + MarkR.Width, MarkR.Y - 2))
                    End Using

                    R.X = MainRegion.X
                    R.Y = MainRegion.Y
                    Using MP As New Pen(MyColor)
                        e.Graphics.DrawRectangle(MP, R)
                    End Using

                ' Macro draws both anchors and the body but no marks, even though MarkUpRegion and
                ' MarkDownRegion are non-empty for it.
                Case ControlType.Macro
                    '主区域
                    '与InAnchor连接
                    RA.X = InAnchorRegion.X
                    RA.Y = InAnchorRegion.Y
                    P.X = TotalWidth / 2
                    P.Y = RA.Y + AnchorWidth
                    Dim P2 As New PointF(TotalWidth / 2, P.Y + AnchorLineLength)
                    Using MP As New Pen(MyColor)
                        e.Graphics.DrawEllipse(MP, RA)
                        e.Graphics.DrawLine(MP, P, P2)
                    End Using
                    '与OutAnchor连接
                    RA.X = OutAnchorRegion.X
                    RA.Y = OutAnchorRegion.Y
                    P.X = TotalWidth / 2
                    P.Y = RA.Y
                    P2.X = TotalWidth / 2
                    P2.Y = P.Y - AnchorLineLength
                    Using MP As New Pen(MyColor)
                        e.Graphics.DrawEllipse(MP, RA)
                        e.Graphics.DrawLine(MP, P, P2)
                    End Using
                    R.X = MainRegion.X
                    R.Y = MainRegion.Y
                    Using MP As New Pen(MyColor)
                        e.Graphics.DrawRectangle(MP, R)

                    End Using

                Case ControlType.ActionTransm
                    '主区域
                    '与InAnchor连接
                    RA.X = InAnchorRegion.X
                    RA.Y = InAnchorRegion.Y
                    P.X = TotalWidth / 2
                    P.Y = RA.Y + AnchorWidth
                    Dim P2 As New PointF(TotalWidth / 2, P.Y + AnchorLineLength)
                    Using MP As New Pen(MyColor)
                        e.Graphics.DrawEllipse(MP, RA)
                        e.Graphics.DrawLine(MP, P, P2)
                    End Using
                    R.X = MainRegion.X
                    R.Y = MainRegion.Y
                    Using MP As New Pen(MyColor)
                        e.Graphics.DrawRectangle(MP, R)
                    End Using

                    '绘制上MarkR
                    MarkR.X = MarkUpRegion.X
                    MarkR.Y = MarkUpRegion.Y - 1
                    Using MB As New SolidBrush(Color.FromArgb(128, MyColor))
                        e.Graphics.FillRectangle(MB, MarkR)
                    End Using
                    Using MP As New Pen(Color.FromArgb(128, MyColor))
                        e.Graphics.DrawLine(MP, New PointF(R.X, MarkR.Y + MarkR.Height + 1), New PointF(R.X + MarkR.Width, MarkR.Y + MarkR.Height + 1))
                    End Using
                    MarkR.X = MarkDownRegion.X
                    MarkR.Y = MarkDownRegion.Y
                    Using MB As New SolidBrush(Color.FromArgb(128, MyColor))
                        e.Graphics.FillRectangle(MB, MarkR) '绘制下MarkR
                    End Using
                    Using MP As New Pen(Color.FromArgb(128, MyColor))
                        e.Graphics.DrawLine(MP, New PointF(R.X, MarkR.Y - 2), New PointF(R.X + MarkR.Width, MarkR.Y - 2))
                    End Using
                    '绘制下Trans
                    P.X = R.X + TotalWidth / 2
                    ' The connector runs from the body's bottom (12+33 = 45) down to the lower
                    ' transfer box at 53.
                    P.Y = R.Y + R.Height
                    P2.X = R.X + TotalWidth / 2
                    P2.Y = TransmDownRegion.Y
                    R1.X = TransmDownRegion.X
                    R1.Y = TransmDownRegion.Y
                    Using MP As New Pen(MyColor)
                        e.Graphics.DrawRectangle(MP, R1)
                        e.Graphics.DrawLine(MP, P, P2)
                    End Using
                    ' The lower box is filled only while State is Active. For ActionTransm no
                    ' state fills it during TransmDown.
                    Select Case State
                        Case StateType.Active
                            Using MB As New SolidBrush(Color.FromArgb(ColorAlpha, MyColor))
                                e.Graphics.FillRectangle(MB, R1)
                            End Using
                    End Select
                    '与OutAnchor连接
                    RA.X = OutAnchorRegion.X
                    RA.Y = OutAnchorRegion.Y
                    P.X = TotalWidth / 2
                    P.Y = RA.Y
                    P2.X = TotalWidth / 2
                    P2.Y = P.Y - AnchorLineLength
                    ' A translucent black fill inside the output circle marks a node that has a
                    ' stop-handling link. It is drawn before the outline so that the outline stays
                    ' on top.
                    If StopExAnchor IsNot Nothing Then
                        Using MB As New SolidBrush(Color.FromArgb(ColorAlpha, Color.Black))
                            e.Graphics.FillEllipse(MB, RA)
                        End Using
                    End If
                    ' While Active, the output anchor is outlined in black instead of the state
                    ' colour.
                    Select Case State
                        Case StateType.Active
                            Using MP As New Pen(Color.Black)
                                e.Graphics.DrawEllipse(MP, RA)
                                e.Graphics.DrawLine(MP, P, P2)
                            End Using
                        Case Else
                            Using MP As New Pen(MyColor)
                                e.Graphics.DrawEllipse(MP, RA)
                                e.Graphics.DrawLine(MP, P, P2)
                            End Using
                    End Select

                ' TransmAction stacks, from the top: input anchor, upper transfer box at 12, mark,
                ' body at 32, lower mark, and output anchor.
                Case ControlType.TransmAction
                    '主区域
                    '与InAnchor连接
                    RA.X = InAnchorRegion.X
                    RA.Y = InAnchorRegion.Y
                    P.X = TotalWidth / 2
                    P.Y = RA.Y + AnchorWidth
                    Dim P2 As New PointF(TotalWidth / 2, P.Y + AnchorLineLength)
                    Using MP As New Pen(MyColor)
                        e.Graphics.DrawEllipse(MP, RA)
                        e.Graphics.DrawLine(MP, P, P2)
                    End Using
                    '绘制上Trans
                    R1.X = TransmUpRegion.X
                    ' R1 has height 11 here, so the connector runs from 23 to 31.33 and ends just
                    ' above the body's top at 32.
                    R1.Y = TransmUpRegion.Y
                    P.X = TotalWidth / 2
                    P.Y = R1.Y + R1.Height
                    P2.X = TotalWidth / 2
                    P2.Y = R1.Y + R1.Height + 8.333333333333334
                    Using MP As New Pen(MyColor)
                        e.Graphics.DrawRectangle(MP, R1)
                        e.Graphics.DrawLine(MP, P, P2)
                    End Using
                    Select Case State
                        Case StateType.TransmUp
                            Using MB As New SolidBrush(Color.FromArgb(ColorAlpha, MyColor))
                                e.Graphics.FillRectangle(MB, R1)
                            End Using
                    End Select
                    '绘制上MarkR
                    MarkR.X = MarkUpRegion.X
                    MarkR.Y = MarkUpRegion.Y - 1
                    Using MB As New SolidBrush(Color.FromArgb(128, MyColor))
                        e.Graphics.FillRectangle(MB, MarkR)
                    End Using
                    Using MP As New Pen(Color.FromArgb(128, MyColor))
                        e.Graphics.DrawLine(MP, New PointF(R.X, MarkR.Y + MarkR.Height + 1), New PointF(R.X + MarkR.Width, MarkR.Y + MarkR.Height + 1))
                    End Using
                    MarkR.X = MarkDownRegion.X
                    MarkR.Y = MarkDownRegion.Y
                    Using MB As New SolidBrush(Color.FromArgb(128, MyColor))
                        e.Graphics.FillRectangle(MB, MarkR) '绘制下MarkR
                    End Using
                    Using MP As New Pen(Color.FromArgb(128, MyColor))
                        e.Graphics.DrawLine(MP, New PointF(R.X, MarkR.Y - 2), New PointF(R.X + MarkR.Width, MarkR.Y - 2))
                    End Using
                    R.X = MainRegion.X
                    R.Y = MainRegion.Y
                    Using MP As New Pen(MyColor)
                        e.Graphics.DrawRectangle(MP, R)
                    End Using
                    '与OutAnchor连接
                    RA.X = OutAnchorRegion.X
                    RA.Y = OutAnchorRegion.Y
                    P.X = TotalWidth / 2
                    P.Y = RA.Y
                    P2.X = TotalWidth / 2
                    P2.Y = P.Y - AnchorLineLength
                    If StopExAnchor IsNot Nothing Then
                        Using MB As New SolidBrush(Color.FromArgb(ColorAlpha, Color.Black))
                            e.Graphics.FillEllipse(MB, RA)
                        End Using
                    End If
                    ' The output anchor is black during both TransmUp and Active. Every other
                    ' state uses the state or selection colour.
                    Select Case State
                        Case StateType.TransmUp, StateType.Active
                            Using MP As New Pen(Color.Black)
                                e.Graphics.DrawEllipse(MP, RA)
                                e.Graphics.DrawLine(MP, P, P2)
                            End Using
                        Case Else
                            Using MP As New Pen(MyColor)
                                e.Graphics.DrawEllipse(MP, RA)
                                e.Graphics.DrawLine(MP, P, P2)
                            End Using
                    End Select
                Case ControlType.TranActionTran
                    '主区域
                    '与InAnchor连接
                    RA.X = InAnchorRegion.X
                    RA.Y = InAnchorRegion.Y
                    P.X = TotalWidth / 2
                    P.Y = RA.Y + AnchorWidth
                    Dim P2 As New PointF(TotalWidth / 2, P.Y + AnchorLineLength)
                    ' OutColor is already green in TransmUp, so choosing Color.Green here changes
                    ' the result only when the node is selected and would otherwise be BlueViolet.
                    Select Case State
                        Case StateType.TransmUp
                            Using MP As New Pen(Color.Green)
                                e.Graphics.DrawEllipse(MP, RA)
                                e.Graphics.DrawLine(MP, P, P2)
                            End Using
                        Case Else
                            Using MP As New Pen(MyColor)
                                e.Graphics.DrawEllipse(MP, RA)
                                e.Graphics.DrawLine(MP, P, P2)
                            End Using
                    End Select

                    '绘制上Trans
                    R1.X = TransmUpRegion.X
                    R1.Y = TransmUpRegion.Y
                    P.X = TotalWidth / 2
                    P.Y = R1.Y + R1.Height
                    P2.X = TotalWidth / 2
                    P2.Y = R1.Y + R1.Height + 8.333333333333334
                    Using MP As New Pen(MyColor)
                        e.Graphics.DrawRectangle(MP, R1)
                        e.Graphics.DrawLine(MP, P, P2)
                    End Using
                    Select Case State
                        Case StateType.TransmUp
                            Using MB As New SolidBrush(Color.FromArgb(ColorAlpha, MyColor))
                                e.Graphics.FillRectangle(MB, R1)
                            End Using
                    End Select
                    '上MarkR
                    MarkR.X = MarkUpRegion.X
                    MarkR.Y = MarkUpRegion.Y - 1
                    Using MB As New SolidBrush(Color.FromArgb(128, MyColor))
                        e.Graphics.FillRectangle(MB, MarkR) '绘制上MarkR
                    End Using
                    Using MP As New Pen(Color.FromArgb(128, MyColor))
                        e.Graphics.DrawLine(MP, New PointF(R.X, MarkR.Y + MarkR.Height + 1), New PointF(R.X + MarkR.Width, MarkR.Y + MarkR.Height + 1))
                    End Using
                    MarkR.X = MarkDownRegion.X
                    MarkR.Y = MarkDownRegion.Y
                    Using MB As New SolidBrush(Color.FromArgb(128, MyColor))
                        e.Graphics.FillRectangle(MB, MarkR) '绘制下MarkR
                    End Using
                    Using MP As New Pen(Color.FromArgb(128, MyColor))
                        e.Graphics.DrawLine(MP, New PointF(R.X, MarkR.Y - 2), New PointF(R.X + MarkR.Width, MarkR.Y - 2))
                    End Using
                    R.X = MainRegion.X
                    R.Y = MainRegion.Y
                    Using MP As New Pen(MyColor)
                        e.Graphics.DrawRectangle(MP, R)
                    End Using
                    '绘制下Trans
                    P.X = R.X + TotalWidth / 2
                    ' The lower box is placed directly from the connector end: 32+33+8.33 = 73.33
                    ' truncates into R1.Y as 73. This equals TransmDownRegion.Y.
                    P.Y = R.Y + R.Height
                    P2.X = R.X + TotalWidth / 2
                    P2.Y = R.Y + R.Height + 8.333333333333334
                    ' 50 - 32/2 = 34, the same left edge that TransmDownRegion gives for a 33-wide
                    ' box.
                    R1.X = TotalWidth / 2 - R1.Width / 2
                    R1.Y = P2.Y
                    Using MP As New Pen(MyColor)
                        e.Graphics.DrawRectangle(MP, R1)
                        e.Graphics.DrawLine(MP, P, P2)
                    End Using
                    Select Case State
                        Case StateType.TransmDown
                            Using MB As New SolidBrush(Color.FromArgb(ColorAlpha, MyColor))
                                e.Graphics.FillRectangle(MB, R1)
                            End Using
                    End Select
                    R1.X = TransmDownRegion.X
                    R1.Y = TransmDownRegion.Y
                    P.X = TotalWidth / 2
                    P.Y = R1.Y + R1.Height
                    P2.X = TotalWidth / 2
                    P2.Y = P.Y + AnchorLineLength
                    Select Case State
                        Case StateType.TransmUp, StateType.TransmDown, StateType.Active
                            Using MP As New Pen(Color.Black)
                                e.Graphics.DrawEllipse(MP, RA)
                                e.Graphics.DrawLine(MP, P, P2)
                            End Using
                        Case Else
                            Using MP As New Pen(MyColor)
                                e.Graphics.DrawEllipse(MP, RA)
                                e.Graphics.DrawLine(MP, P, P2)
                            End Using
                    End Select
                    '与OutAnchor连接
                    RA.X = OutAnchorRegion.X
                    ' Same 4-pixel output stub as the other types, written from RA.Y-4 down to
                    ' RA.Y instead of upwards.
                    RA.Y = OutAnchorRegion.Y
                    P.X = TotalWidth / 2
                    P.Y = RA.Y - AnchorLineLength
                    P2.X = TotalWidth / 2
                    P2.Y = P.Y + AnchorLineLength
                    If StopExAnchor IsNot Nothing Then
                        Using MB As New SolidBrush(Color.FromArgb(ColorAlpha, Color.Black))
                            e.Graphics.FillEllipse(MB, RA)
                        End Using
                    End If
                    Select Case State
                        Case StateType.TransmUp, StateType.TransmDown, StateType.Active
                            Using MP As New Pen(Color.Black)
                                e.Graphics.DrawEllipse(MP, RA)
                                e.Graphics.DrawLine(MP, P, P2)
                            End Using
                        Case Else
                            Using MP As New Pen(MyColor)
                                e.Graphics.DrawEllipse(MP, RA)
                                e.Graphics.DrawLine(MP, P, P2)
                            End Using
                    End Select
                ' Every ControlType value has a case above, so this is reached only for a value
                ' outside the enum, and it skips the marker and the text.
                Case Else
                    Exit Sub
            End Select

            ' At design time an 8×8 translucent square is drawn in the body's top-right corner.
            If DesignMode Then
                Using MB As New SolidBrush(Color.FromArgb(128, Color.BlueViolet))
                    e.Graphics.FillRectangle(MB, MainRegion.X + MainRegion.Width - AnchorWidth, MainRegion.Y, AnchorWidth, AnchorWidth)
                End Using
            End If
            '绘制文字
            If Text.Length > 0 Then
                ' The text box is inset 2 pixels and shortened by the marks the type draws.
                ' Example for Action with R = (0,12,99,33): the text region is (2,17,99,27).
                Dim TextRegion As New Rectangle
                '文本区域裁剪
                Select Case Type
                    Case ControlType.Init
                        TextRegion.X = R.X + 2
                        TextRegion.Y = R.Y + 2
                        TextRegion.Width = R.Width
                        TextRegion.Height = R.Height - MarkWidth
                    Case ControlType.Finish, ControlType.ProFinish
                        TextRegion.X = R.X + 2
                        TextRegion.Y = R.Y + MarkWidth + 2
                        TextRegion.Width = R.Width
                        TextRegion.Height = R.Height - MarkWidth
                    Case Else
                        TextRegion.X = R.X + 2
                        TextRegion.Y = R.Y + MarkWidth + 2
                        TextRegion.Width = R.Width
                        TextRegion.Height = R.Height - MarkWidth - MarkWidth
                End Select
                ' The text is measured with the control's Font and positioned but not clipped. A
                ' string wider than the region still draws past the body's edges.
                Dim TextSize As SizeF = e.Graphics.MeasureString(Text, Font)
                Dim TextPoint As New PointF
                ' Each alignment places the measured text inside TextRegion. Example for
                ' MiddleCenter: 40×15 text in (2,17,99,27) lands at (2+29.5, 17+6) = (31.5, 23).
                Select Case TextAlign
                    Case ContentAlignment.TopLeft
                        TextPoint.X = TextRegion.X
                        TextPoint.Y = TextRegion.Y
                    Case ContentAlignment.TopCenter
                        TextPoint.X = TextRegion.X + (TextRegion.Width - TextSize.Width) / 2
                        TextPoint.Y = TextRegion.Y
                    Case ContentAlignment.TopRight
                        TextPoint.X = TextRegion.X + TextRegion.Width - TextSize.Width
                        TextPoint.Y = TextRegion.Y
                    Case ContentAlignment.MiddleLeft
                        TextPoint.X = TextRegion.X
                        TextPoint.Y = TextRegion.Y + (TextRegion.Height - TextSize.Height) / 2
                    Case ContentAlignment.MiddleCenter
                        TextPoint.X = TextRegion.X + (TextRegion.Width - TextSize.Width) / 2
                        TextPoint.Y = TextRegion.Y + (TextRegion.Height - TextSize.Height) / 2
                    Case ContentAlignment.MiddleRight
                        TextPoint.X = TextRegion.X + TextRegion.Width - TextSize.Width
                        TextPoint.Y = TextRegion.Y + (TextRegion.Height - TextSize.Height) / 2
                    Case ContentAlignment.BottomLeft
                        TextPoint.X = TextRegion.X
                        TextPoint.Y = TextRegion.Y + TextRegion.Height - TextSize.Height
                    Case ContentAlignment.BottomCenter
                        TextPoint.X = TextRegion.X + (TextRegion.Width - TextSize.Width) / 2
                        TextPoint.Y = TextRegion.Y + TextRegion.Height - TextSize.Height
                    Case ContentAlignment.BottomRight
                        TextPoint.X = TextRegion.X + TextRegion.Width - TextSize.Width
                        TextPoint.Y = TextRegion.Y + TextRegion.Height - TextSize.Height
                End Select
                ' The text uses the same colour as the outlines, so it also turns BlueViolet while
                ' the node is selected.
                Using TB As New SolidBrush(MyColor)
                    e.Graphics.DrawString(Text, Font, TB, TextPoint)
                End Using
            End If
        Catch ex As Exception
            ' Any exception during painting is shown in a message box instead of propagating.
            ' Drawing stops at the point of failure, and because each paint that fails shows its
            ' own box, a repeated failure shows one box per paint.
            MsgBox(ex.ToString)
        End Try
    End Sub

#End Region

#Region "移动绘制"
    ''' <summary>
    ''' Clamps every move inside the parent: Y from 20 down to the bottom edge, and X from 0 to the
    ''' right edge. Assigning Location raises Move again, but the clamped point is already valid, so
    ''' the second pass changes nothing.
    ''' </summary>
    Private Sub SFC_Base_Move(sender As Object, e As EventArgs) Handles Me.Move
        '空面板退出，否则会报错
        If Parent Is Nothing Then Exit Sub
        ' The bottom clamp runs after the top clamp. If the parent is shorter than Height + 20,
        ' the bottom clamp therefore wins and Y ends up below 20.
        Dim MyPoint As New Point(Location)
        '限制大小
        If MyPoint.Y < 20 Then MyPoint.Y = 20
        If MyPoint.Y + Height > Parent.Height Then MyPoint.Y = Parent.Height - Height
        If MyPoint.X < 0 Then MyPoint.X = 0
        If MyPoint.X + Width > Parent?.Width Then MyPoint.X = Parent.Width - Width
        '应用设置
        Location = MyPoint
        '刷新
        Parent?.Refresh()
    End Sub
#End Region

#Region "鼠标移动"
    ''' <summary>
    ''' Drags the node while the left button is held and the press selected it. The new top-left
    ''' corner is the screen cursor plus mouse_offset, converted into the parent's client
    ''' coordinates.
    ''' </summary>
    Private Sub SFC_Base_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If e.Button = MouseButtons.Left AndAlso IsSelect Then
            Dim MyPoint As Point = MousePosition '获取当前鼠标点
            ' Example: a press at client (10,5) stores an offset of (-10,-5). A later cursor at
            ' screen (500,300) then puts the corner at screen (490,295).
            MyPoint.Offset(mouse_offset.X, mouse_offset.Y)  '当前鼠标点基于偏移点移动
            If Parent IsNot Nothing Then
                Dim Pre As New Point(Location)
                Dim ClientPoint As Point
                ' The Move handler still runs after Location is set below, so its clamping applies
                ' to the dragged position as well.
                ClientPoint = Parent?.PointToClient(MyPoint)    '找到移动后鼠标在窗体中的相对位置
                ' Each axis is accepted separately: at an edge the blocked axis stays put while
                ' the other keeps following the cursor. The top limit of 20 matches
                ' SFC_Base_Move.
                If ClientPoint.X >= 0 AndAlso ClientPoint.X + Width <= Parent.Width Then
                    Pre.X = ClientPoint.X
                End If
                If ClientPoint.Y >= 20 AndAlso ClientPoint.Y + Height <= Parent.Height Then
                    Pre.Y = ClientPoint.Y
                End If
                '重新设置位置
                Location = Pre
                '刷新
                Parent?.Refresh()
            End If
        End If
    End Sub
#End Region

#Region "鼠标按下"
    ''' <summary>
    ''' The offset is recorded for any button, but only a left press updates the selection flags. A
    ''' press that misses every region of the node sets IsSelect to False, so MouseMove will not
    ''' drag the node.
    ''' </summary>
    Private Sub SFC_Base_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        mouse_offset = New Point(-e.X, -e.Y)  '偏移设置
        If e.Button = MouseButtons.Left Then
            Select Case Type
                Case ControlType.Init
                    ' Init is tested only against its body and output anchor, and it leaves
                    ' IsInSelect untouched because it has no input.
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
                ' Every ControlType has a case above, so this branch runs only for values outside
                ' the enum.
                Case Else
                    IsSelect = False
                    IsInSelect = False
                    IsOutSelect = False
            End Select

        End If
    End Sub
#End Region

#Region "鼠标松开"
    ''' <summary>
    ''' Releasing any button clears all three flags, which ends a drag and deselects the node.
    ''' </summary>
    Private Sub SFC_Base_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        IsSelect = False
        IsInSelect = False
        IsOutSelect = False
    End Sub
#End Region

#Region "鼠标双击"
    ''' <summary>
    ''' WinForms raises MouseDoubleClick after the second MouseDown and before that click's MouseUp,
    ''' so the flags set by the second press are still in place here.
    ''' </summary>
    Private Sub SFC_Base_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles Me.MouseDoubleClick
        If e.Button = MouseButtons.Left Then    '只有左击事件会触发
            If IsSelect AndAlso Type = ControlType.Macro Then
                ' The implicit narrowing cast requires every Macro-typed instance to be an
                ' SFC_Macro. A Macro-typed control of any other class throws here.
                Dim M As SFC_Macro = Me
                If M.MacroPanl IsNot Nothing Then
                    ' The panel is moved into a new window only when no live window exists. A
                    ' closed, disposed window is therefore replaced on the next double-click.
                    If MacroForm Is Nothing OrElse MacroForm.IsDisposed Then
                        MacroForm = New MacroForm()
                        MacroForm.Name = M.MacroPanl.Name
                        MacroForm.Text = Text
                        MacroForm.Controls.Add(M.MacroPanl)
                        M.MacroPanl.Visible = True
                        M.MacroPanl.Dock = DockStyle.Fill
                    End If
                    '设置状态
                    If M.MacroPanl.SfC_Panl1.State = SFC_Panle.RunStateType.Run OrElse M.MacroPanl.SfC_Panl1.State = SFC_Panle.RunStateType.Wait Then
                        ' While the macro's inner panel is running or waiting, its timer is
                        ' restarted at 500 ms each time the window is shown.
                        M.MacroPanl.SfC_Panl1.Timer1.Interval = 500
                        M.MacroPanl.SfC_Panl1.Timer1.Start()
                    End If
                    ' Show is called on every qualifying double-click, including when the window
                    ' is already open.
                    MacroForm.Show()
                End If
            End If
            '方向调整
            If IsInSelect Then
                ' Left becomes Right and any other value becomes Left. The property setters then
                ' refresh the parent.
                Select Case InDirSelect
                    Case LineType.Left
                        InDirSelect = LineType.Right
                    Case Else
                        InDirSelect = LineType.Left
                End Select
            End If
            If IsOutSelect Then
                Select Case OutDirSelect
                    Case LineType.Left
                        OutDirSelect = LineType.Right
                    Case Else
                        OutDirSelect = LineType.Left
                End Select
            End If
        End If
    End Sub
#End Region

#Region "失去焦点"
    ''' <summary>
    ''' Losing focus clears all three flags, the same as releasing the mouse.
    ''' </summary>
    Private Sub SFC_Base_LostFocus(sender As Object, e As EventArgs) Handles Me.LostFocus
        IsSelect = False
        IsInSelect = False
        IsOutSelect = False
    End Sub
#End Region


#Region "鼠标离开"
    ''' <summary>
    ''' Leaving the control clears all three flags, so a node is not left selected after the cursor
    ''' moves away.
    ''' </summary>
    Private Sub SFC_Base_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
        IsSelect = False
        IsInSelect = False
        IsOutSelect = False
    End Sub
#End Region

#Region "大小改变"
    ''' <summary>
    ''' Re-applies the constructor's fixed sizes whenever the size changes. This keeps the height
    ''' table in force even if the designer or layout code tries to resize the node.
    ''' </summary>
    Private Sub SFC_Base_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        '设置大小
        Select Case Type
            Case ControlType.Init
                MaximumSize = New Size(TotalWidth, CInt(TextHeight + 12.0 + 1.0))
                MinimumSize = New Size(TotalWidth, CInt(TextHeight + 12.0 + 1.0))
            Case ControlType.Finish, ControlType.ProFinish
                MaximumSize = New Size(TotalWidth, CInt(TextHeight + 12.0 + 1.0))
                MinimumSize = New Size(TotalWidth, CInt(TextHeight + 12.0 + 1.0))
            Case ControlType.Action, ControlType.Macro
                MaximumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 1.0))
                MinimumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 1.0))
            Case ControlType.ActionTransm
                MaximumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 12.5 + 8.333333333333334 + 1.0))
                MinimumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 12.5 + 8.333333333333334 + 1.0))
            Case ControlType.TransmAction
                MaximumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 12.5 + 8.333333333333334 + 1.0))
                MinimumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 12.5 + 8.333333333333334 + 1.0))
            Case ControlType.TranActionTran
                MaximumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 25.0 + 16.666666666666668 + 1.0))
                MinimumSize = New Size(TotalWidth, CInt(TextHeight + 24.0 + 25.0 + 16.666666666666668 + 1.0))
        End Select
    End Sub
#End Region

#Region "获取所属面板控件"

    ''' <summary>
    ''' Keeps Panl in step with the container: an SFC_Panle parent is stored, and any other parent,
    ''' or none, stores Nothing.
    ''' </summary>
    Private Sub SFC_Base_ParentChanged(sender As Object, e As EventArgs) Handles Me.ParentChanged
        If TypeOf Parent Is SFC_Panle Then
            Panl = Parent
        Else
            Panl = Nothing
        End If
    End Sub
#End Region

#End Region

#Region "控件内置方法"
    ''' <summary>
    ''' Sole writer of MyOutAnchor. It enforces these rules: Init nodes, this node itself and the
    ''' value already in the slot are ignored. A Finish or ProFinish target must be the only normal
    ''' output. TransmAction and TransmActTran targets may share slots only with each other. Plain
    ''' targets may share slots only with plain targets. Each link is mirrored into the target's
    ''' InAnchor, and each accepted change calls Panl?.OnCheckEvent.
    ''' </summary>
    Friend Sub AddControl(value As SFC_Base, Num As Integer)
        ' Select Case True takes the first matching case, so the ignore case must stay first. It
        ' also turns clearing an already empty slot into a no-op that sends no notification.
        Select Case True
            ' An empty case body ignores the call. Linking to itself, to an Init node or to the
            ' current occupant therefore leaves every slot and list unchanged.
            Case value Is MyOutAnchor(Num), value Is Me, TypeOf value Is SFC_Init

            ' To unlink, this control is first removed from the old target's predecessor list, unless
            ' another slot still links it, and then the slot is cleared, so both sides stay consistent.
            Case value Is Nothing
                If MyOutAnchor(Num) IsNot Nothing AndAlso Array.IndexOf(MyOutAnchor, MyOutAnchor(Num)) = Array.LastIndexOf(MyOutAnchor, MyOutAnchor(Num)) Then MyOutAnchor(Num).InAnchor.Remove(Me) '若值已存在则从子序列中移除父序列为自身
                MyOutAnchor(Num) = value
                Panl?.OnCheckEvent()
            ' A new Finish or ProFinish is refused if any of slots 0–9 already holds one,
            ' including slot Num itself, so replacing one end node with another needs a clear
            ' first. If accepted, the old occupant of Num is unlinked, the end node is stored, and
            ' every other normal slot is cleared.
            Case TypeOf value Is SFC_Finish, TypeOf value Is SFC_ProFinish
                '遍历OutAnchor所有锚点
                For I As Integer = 0 To MyOutAnchor.Length - 2
                    Select Case True
                        Case TypeOf MyOutAnchor(I) Is SFC_Finish, TypeOf MyOutAnchor(I) Is SFC_ProFinish
                            Exit Sub
                    End Select
                Next
                '遍历完成
                AddControl(Nothing, Num)
                MyOutAnchor(Num) = value
                ' The Contains guard keeps InAnchor free of duplicates when this node links the
                ' same target from several slots.
                If MyOutAnchor(Num).InAnchor.Contains(Me) = False Then MyOutAnchor(Num).InAnchor.Add(Me)
                ' Clearing goes through the property setters, which come back here as
                ' AddControl(Nothing, I). Each removed target therefore loses this node from its
                ' InAnchor as well.
                For I As Integer = 0 To MyOutAnchor.Length - 2
                    If I <> Num Then
                        Select Case I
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
            ' Refused only when slots 0–9 hold a Finish or ProFinish. Example: slots 0 = A and 1 =
            ' B hold Action nodes, and a TransmAction T goes into slot 2. A and B are then
            ' unlinked, and only T remains.
            Case TypeOf value Is SFC_TransmAction, TypeOf value Is SFC_TransmActTran
                '遍历OutAnchor所有锚点
                For I As Integer = 0 To MyOutAnchor.Length - 2
                    Select Case True
                        Case TypeOf MyOutAnchor(I) Is SFC_Finish, TypeOf MyOutAnchor(I) Is SFC_ProFinish
                            Exit Sub
                    End Select
                Next
                '遍历完成
                AddControl(Nothing, Num)
                ' Storing happens after the old occupant of Num has been unlinked, so the old
                ' target's InAnchor no longer lists this node.
                MyOutAnchor(Num) = value
                If MyOutAnchor(Num).InAnchor.Contains(Me) = False Then MyOutAnchor(Num).InAnchor.Add(Me)
                '清除其余非传输类输出锚点
                For I As Integer = 0 To MyOutAnchor.Length - 2
                    If I = Num Then Continue For '自身所在下标忽略

                    Select Case True
                        ' Empty slots and other transfer-type targets are kept. Only plain targets
                        ' are cleared, each through the unlink branch.
                        Case MyOutAnchor(I) Is Nothing, TypeOf MyOutAnchor(I) Is SFC_TransmAction, TypeOf MyOutAnchor(I) Is SFC_TransmActTran
                        Case Else
                            AddControl(Nothing, I)
                    End Select
                Next
                Panl?.OnCheckEvent()
            ' Plain targets, such as Action nodes, reach this branch.
            Case Else
                '遍历OutAnchor所有锚点
                For I As Integer = 0 To MyOutAnchor.Length - 2
                    ' A plain target is refused if any of slots 0–9 holds an end node or a
                    ' transfer-type node, including slot Num itself. Replacing such a link with a
                    ' plain one therefore needs the slot cleared first.
                    Select Case True
                        Case TypeOf MyOutAnchor(I) Is SFC_Finish, TypeOf MyOutAnchor(I) Is SFC_ProFinish, TypeOf MyOutAnchor(I) Is SFC_TransmAction, TypeOf MyOutAnchor(I) Is SFC_TransmActTran
                            Exit Sub
                    End Select
                Next
                AddControl(Nothing, Num)
                ' Unlike the other branches, this one leaves the remaining slots alone. Several
                ' plain targets, or the same target twice, can sit side by side.
                MyOutAnchor(Num) = value
                ' The same target in two slots is added to its InAnchor once, and the unlink
                ' branch removes it only when its last slot is cleared.
                If MyOutAnchor(Num).InAnchor.Contains(Me) = False Then MyOutAnchor(Num).InAnchor.Add(Me)
                Panl?.OnCheckEvent()
        End Select

    End Sub
#End Region
End Class
