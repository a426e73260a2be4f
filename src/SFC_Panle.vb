' Draws a sequential-function-chart editor and runner on a scrolling panel, and drives its
' execution. SFC_Base steps hosted as child controls are checked for wiring errors, put into
' execution order by a depth-first walk from the initial step, and then activated scan by scan
' through Work. Paint clears each step's anchor label lists, lets LinePaint route the links and
' refill those lists, and then draws the labels and a coloured caption bar that shows the panel's
' run state. The State setter is the single place where run-state changes start Timer1, which
' repaints the panel and makes the Wait and Err bars blink.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports Garretor.App
Imports SFC_Control.Dog

''' <summary>
''' Active is the default event and is raised at the start of every Work call, even when the panel
''' is not ready to run.
''' </summary>
<DefaultEvent("Active")> Public Class SFC_Panle
    Inherits Panel
    'Panel容器来作为基类，是使容器支持滚动条，能够将子控件裁剪掉，用Control它用不了，我也不是要滚动条，就是裁剪的作用。
    Public Shared Property AppDataPath As String = "C:\GarreTor\"
    ''' <summary>
    ''' Only Init sets this, from the result of Check; Start, Restart and Work do nothing useful
    ''' while it is False.
    ''' </summary>
    <Browsable(True), Description("选中"), Category("流程控制")> Public Property IsOK As Boolean
        Get
            Return MyIsOK
        End Get
        Private Set(value As Boolean)
            If MyIsOK <> value Then
                MyIsOK = value
            End If
        End Set
    End Property
    Public InControl As SFC_Base    '输入父控件
    ''' <summary>
    ''' When not Nothing, Paint draws a line from this step's out anchor to MouseLoc, for a link
    ''' that is still being dragged.
    ''' </summary>
    Public OutControl As SFC_Base   '输出到子控件
    Friend MouseLoc As Point
    ''' <summary>
    ''' Filled by ControlAdded and trimmed by ControlRemoved, in the order the init steps arrived;
    ''' Check requires exactly one entry, and Init starts the ordering from index 0.
    ''' </summary>
    Friend InitControl As New List(Of SFC_Init)
    ''' <summary>
    ''' Execution and paint order built by Init through Sort; while it is empty, Paint walks
    ''' Me.Controls instead, and Work returns without doing anything.
    ''' </summary>
    Public ControlObj As New List(Of SFC_Base)
    Private MyIsOK As Boolean
    ''' <summary>
    ''' Rebuilt on every Check; when it is not empty, its first entry replaces the caption and is
    ''' drawn in red.
    ''' </summary>
    Public ControlErr As New List(Of String)        '检查出的错误
    ''' <summary>
    ''' Not started by the constructor; the State setter starts it at 100 ms for Run and 500 ms for
    ''' Wait and Err, and it stops itself on the first tick after the state becomes Stop.
    ''' </summary>
    Friend WithEvents Timer1 As Timer
    '运行状态
    Private MyState As RunStateType = RunStateType.Stop
    ''' <summary>
    ''' Blink phase for the caption bar; the State setter resets it to False so every Wait or Err
    ''' period starts in its coloured phase.
    ''' </summary>
    Private StateColorCheck As Boolean
    ''' <summary>
    ''' Only Wait and Err make the bar blink, and Busy is true only for Run; ProStop gets a steady
    ''' sky-blue bar.
    ''' </summary>
    Public Enum RunStateType
        [Stop] = 0
        Run = 1
        Wait = 2
        ProStop = 3
        Err = 4
    End Enum
    '构造函数
    Public Sub New()
        ' Double buffering with whole-control painting keeps the repaint flicker-free, because the
        ' timer can call Refresh up to ten times a second.
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw, True) '双缓冲
        Timer1 = New Timer With {
            .Interval = 100
        }
    End Sub
    ''' <summary>
    ''' Check runs here only in the designer, so each control added or removed re-validates the
    ''' chart; at run time Check runs only from Init.
    ''' </summary>
    Private Sub SFC_Panle_CheckEvent(sender As Object) Handles Me.CheckEvent
        If Me.DesignMode Then
            Call Check()
        End If
    End Sub
    <Browsable(True), Description("显示文本"), Category("外观"), Localizable(True)> Public Overrides Property Text As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)
            ' Setting the same text again causes no repaint; Paint itself assigns Name to an empty
            ' Text, so this guard also keeps that assignment from triggering repaints.
            If MyBase.Text <> value Then
                MyBase.Text = value
                Me.Invalidate()
            End If
        End Set
    End Property
    '绘制控件
    Private Sub SFC_Panle_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        ' The order of the three passes matters: the anchor label lists of every step are cleared
        ' first, then LinePaint refills them for both ends of each link, and the labels are drawn
        ' last. Drawing labels earlier would miss entries that a later step's link adds to an
        ' earlier step.
        Dim i As Integer
        ' After Init, painting follows ControlObj; before Init, it walks Me.Controls and skips
        ' children that are not SFC_Base.
        If ControlObj.Count > 0 Then
            '清除锚点文字再设置
            For i = 0 To ControlObj.Count - 1
                If TypeOf (ControlObj(i)) Is SFC_Base Then
                    With ControlObj(i)
                        .InAnchorText.Clear()
                        .InAnchorColor.Clear()
                        .OutAnchorText.Clear()
                        .OutAnchorColor.Clear()
                    End With
                End If
            Next
            For i = 0 To ControlObj.Count - 1
                If TypeOf (ControlObj(i)) Is SFC_Base Then
                    Call LinePaint(e.Graphics, ControlObj(i))
                End If
            Next
            For i = 0 To ControlObj.Count - 1
                If TypeOf (ControlObj(i)) Is SFC_Base Then
                    Call InAnchorTextPaint(e.Graphics, ControlObj(i))
                    Call OutAnchorTextPaint(e.Graphics, ControlObj(i))
                End If
            Next
        Else
            '清除锚点文字再设置
            For i = 0 To Me.Controls.Count - 1
                If TypeOf (Me.Controls(i)) Is SFC_Base Then
                    With CType(Me.Controls(i), SFC_Base)
                        .InAnchorText.Clear()
                        .InAnchorColor.Clear()
                        .OutAnchorText.Clear()
                        .OutAnchorColor.Clear()
                    End With
                End If
            Next
            For i = 0 To Me.Controls.Count - 1
                If TypeOf (Me.Controls(i)) Is SFC_Base Then
                    Call LinePaint(e.Graphics, Me.Controls(i))
                End If
            Next
            For i = 0 To Me.Controls.Count - 1
                If TypeOf (Me.Controls(i)) Is SFC_Base Then
                    Call InAnchorTextPaint(e.Graphics, Me.Controls(i))
                    Call OutAnchorTextPaint(e.Graphics, Me.Controls(i))
                End If
            Next
        End If
        ' A blank caption falls back to the control name; the assignment goes through the Text
        ' setter and so queues one more repaint.
        If Me.Text.Length = 0 Then Text = Me.Name
        Dim Size As SizeF
        ' The bar height and the text centring both use the size of whatever string is shown, the
        ' caption or the first error.
        If ControlErr.Count = 0 Then
            Size = e.Graphics.MeasureString(Text, Font)
        Else
            Size = e.Graphics.MeasureString(ControlErr.Item(0), Font)
        End If
        ' The bar covers the full width and is one pixel taller than the measured text.
        Select Case State
            Case RunStateType.Run
                Using SB As New SolidBrush(Color.Green)
                    e.Graphics.FillRectangle(SB, New Rectangle(0, 0, Width, Size.Height + 1))
                End Using
            Case RunStateType.Stop
                ' The Stop bar uses the inverse of BackColor; for example, a BackColor of
                ' (240,240,240) gives a bar of (15,15,15), against which the caption drawn in
                ' BackColor stands out.
                Using SB As New SolidBrush(Color.FromArgb(255, 255 - BackColor.R, 255 - BackColor.G, 255 - BackColor.B))
                    e.Graphics.FillRectangle(SB, New Rectangle(0, 0, Width, Size.Height + 1))
                End Using
            Case RunStateType.ProStop
                Using SB As New SolidBrush(Color.SkyBlue)
                    e.Graphics.FillRectangle(SB, New Rectangle(0, 0, Width, Size.Height + 1))
                End Using
            Case RunStateType.Wait
                ' StateColorCheck is flipped by Timer1_Tick in Wait and Err, so the bar alternates
                ' between these two colours every 500 ms.
                If StateColorCheck Then
                    Using SB As New SolidBrush(Color.FromArgb(255, 255 - BackColor.R, 255 - BackColor.G, 255 - BackColor.B))
                        e.Graphics.FillRectangle(SB, New Rectangle(0, 0, Width, Size.Height + 1))
                    End Using
                Else
                    Using SB As New SolidBrush(Color.Green)
                        e.Graphics.FillRectangle(SB, New Rectangle(0, 0, Width, Size.Height + 1))
                    End Using
                End If
            Case RunStateType.Err
                If StateColorCheck Then
                    Using SB As New SolidBrush(Color.FromArgb(255, 255 - BackColor.R, 255 - BackColor.G, 255 - BackColor.B))
                        e.Graphics.FillRectangle(SB, New Rectangle(0, 0, Width, Size.Height + 1))
                    End Using
                Else
                    Using SB As New SolidBrush(Color.Red)
                        e.Graphics.FillRectangle(SB, New Rectangle(0, 0, Width, Size.Height + 1))
                    End Using
                End If
        End Select
        '绘制文字
        If ControlErr.Count = 0 Then
            Using SB As New SolidBrush(BackColor)
                ' The text is centred with a 2 px shift to the left; for example, a width of 200
                ' and a text 60 wide give X = 100 - 30 - 2 = 68.
                e.Graphics.DrawString(Text, Font, SB, New PointF(Width / 2 - Size.Width / 2 - 2, 0))
            End Using
        Else
            Using SB As New SolidBrush(Color.Red)
                e.Graphics.DrawString(ControlErr.Item(0), Font, SB, New PointF(Width / 2 - Size.Width / 2 - 2, 0))
            End Using
        End If
        If OutControl IsNot Nothing Then    '需要连线的情况
            Using P = New Pen(Color.BlueViolet)
                e.Graphics.DrawLine(P, OutControl.OutAnchorPos.X, OutControl.OutAnchorPos.Y, MouseLoc.X, MouseLoc.Y)
            End Using
        End If
    End Sub
    '绘制连线
    Private Shared Sub LinePaint(Graphics As Graphics, c As SFC_Base)
        ' Draws every outgoing link of step c, walking its anchor slots from the last to the
        ' first. Targets that sit below c, or above it but close, get an orthogonal path. Any
        ' other target gets only a short arrow stub, and the two steps' names are recorded as
        ' anchor labels for the text painters.
        Dim Path As GraphicsPath = Nothing
        Try
            Dim PointList As New List(Of PointF)    '路径点集合
            For i As Integer = 0 To c.MyOutAnchor.Length - 1  '输出锚点
                Dim n As Integer = c.MyOutAnchor.Length - 1 - i
                ' Empty slots are skipped, and so are links whose target is an SFC_Init, so the
                ' link back to the initial step is never drawn.
                If c.MyOutAnchor(n) IsNot Nothing AndAlso Not TypeOf c.MyOutAnchor(n) Is SFC_Init Then
                    Dim LineWidth As Integer = 5
                    Dim c2 As SFC_Base = c.MyOutAnchor(n)
                    Dim LineColor As Color
                    ' A completed link becomes a 5 px band of translucent green; every other link
                    ' state gives a 1 px black line.
                    Select Case c.OutState(n)
                        Case SFC_Base.StateType.Complete
                            LineColor = Color.FromArgb(100, Color.Green)
                        Case Else
                            LineColor = Color.Black
                    End Select
                    Using P = New Pen(LineColor)
                        Select Case c.OutState(n)
                            Case SFC_Base.StateType.Complete
                                P.Width = LineWidth
                            Case SFC_Base.StateType.Active, SFC_Base.StateType.TransmUp, SFC_Base.StateType.Err
                                P.Width = 1
                            Case Else
                                P.Width = 1
                        End Select
                        ' The target's in anchor is at or below c's out anchor (Y grows downward),
                        ' so the path drops, runs across, and drops again.
                        If c.OutAnchorPos.Y <= c2.InAnchorPos.Y Then
                            Path?.Dispose()
                            Path = New GraphicsPath          '路径
                            PointList.Clear()
                            PointList.Add(c.OutAnchorPos)
                            ' The first bend sits halfway down, but never more than 50/3 px below
                            ' the out anchor. For example, out Y 100 and in Y 120 bend at 110,
                            ' while out Y 100 and in Y 200 bend at about 116.7.
                            If (c.OutAnchorPos.Y + c2.InAnchorPos.Y) / 2 - c.OutAnchorPos.Y <= 50 / 3 Then
                                PointList.Add(New PointF(c.OutAnchorPos.X, (c.OutAnchorPos.Y + c2.InAnchorPos.Y) / 2))
                                PointList.Add(New PointF(c2.InAnchorPos.X, (c.OutAnchorPos.Y + c2.InAnchorPos.Y) / 2))
                            Else
                                PointList.Add(New PointF(c.OutAnchorPos.X, c.OutAnchorPos.Y + 50 / 3))
                                PointList.Add(New PointF(c2.InAnchorPos.X, c.OutAnchorPos.Y + 50 / 3))
                            End If
                            PointList.Add(c2.InAnchorPos)
                            Path.AddLines(PointList.ToArray)                   '添加点
                            ' For a completed link, a thin black line is drawn first, so it shows
                            ' through the translucent green band.
                            If P.Width = LineWidth Then
                                Using P1 = New Pen(Color.Black)
                                    Graphics.DrawPath(P1, Path)
                                End Using
                            End If
                            Graphics.DrawPath(P, Path)                      '绘制
                        Else
                            ' The target is above c, but by less than half of c's height and
                            ' within 200 px sideways, so the path runs across to the midpoint X,
                            ' up or down, and across again.
                            If (c.OutAnchorPos.Y - c2.InAnchorPos.Y) < c.Height / 2 Then
                                If Math.Abs(c.OutAnchorPos.X - c2.InAnchorPos.X) < 200 Then
                                    Path?.Dispose()
                                    Path = New GraphicsPath          '路径
                                    PointList.Clear()
                                    PointList.Add(c.OutAnchorPos)
                                    PointList.Add(New PointF((c.OutAnchorPos.X + c2.InAnchorPos.X) / 2, c.OutAnchorPos.Y))
                                    PointList.Add(New PointF((c.OutAnchorPos.X + c2.InAnchorPos.X) / 2, c2.InAnchorPos.Y))
                                    PointList.Add(c2.InAnchorPos)
                                    Path.AddLines(PointList.ToArray)                   '添加点
                                    ' The last slot is drawn in translucent black, and its
                                    ' completed band is added on top; the other slots are drawn
                                    ' like the downward case.
                                    If n = c.MyOutAnchor.Length - 1 Then
                                        If P.Width = LineWidth Then
                                            Using P1 = New Pen(Color.FromArgb(100, Color.Black))
                                                Graphics.DrawPath(P1, Path)
                                            End Using
                                            Graphics.DrawPath(P, Path)                      '绘制
                                        Else
                                            Using P1 = New Pen(Color.FromArgb(100, Color.Black))
                                                Graphics.DrawPath(P1, Path)
                                            End Using
                                        End If
                                    Else
                                        If P.Width = LineWidth Then
                                            Using P1 = New Pen(Color.Black)
                                                Graphics.DrawPath(P1, Path)
                                            End Using
                                        End If
                                        Graphics.DrawPath(P, Path)                      '绘制
                                    End If
                                    ' Routed links skip the stub and labels below, so only
                                    ' far-away upward links get labels.
                                    Continue For
                                End If
                            End If
                            ' Any other target gets a 1 px stub arrow at the out anchor, on the
                            ' side that OutDirSelect chooses, instead of a full path.
                            Dim ArrowAngle As Integer = 20
                            P.Width = 1
                            If n = 10 Then
                                P.Color = Color.FromArgb(100, P.Color)
                            End If
                            ' The text and colour lists are filled in pairs, so each label index
                            ' matches its colour index, which the text painters rely on.
                            c.OutAnchorText.Add(c2.Text)
                            c.OutAnchorColor.Add(P.Color)
                            c2.InAnchorText.Add(c.Text)
                            c2.InAnchorColor.Add(P.Color)
                            If c.OutDirSelect = SFC_Base.LineType.Left Then
                                Dim StartPoint As PointF     '起始点
                                Dim MovePoint As PointF      '移动点
                                Dim ResPoint As PointF       '结果点
                                ' With LineType.Left the stub runs left from X-4 to X-20. The arrow
                                ' tip is at X-20 and its sides run 12 px back at plus and minus 20
                                ' degrees, so it points away from the step. For example, the sides
                                ' end at about (+11.3, ±4.1) from the tip.
                                StartPoint = New PointF(c.OutAnchorPos.X - 20, c.OutAnchorPos.Y)
                                Graphics.DrawLine(P, New PointF(c.OutAnchorPos.X - 4, c.OutAnchorPos.Y), StartPoint)
                                PointList.Clear()
                                PointList.Add(StartPoint)
                                MovePoint.X = 12 * Math.Cos(ArrowAngle / 180 * Math.PI) + StartPoint.X
                                MovePoint.Y = 12 * Math.Sin(ArrowAngle / 180 * Math.PI) + StartPoint.Y
                                PointList.Add(MovePoint)
                                ResPoint.X = 12 * Math.Cos(-ArrowAngle / 180 * Math.PI) + StartPoint.X
                                ResPoint.Y = 12 * Math.Sin(-ArrowAngle / 180 * Math.PI) + StartPoint.Y
                                PointList.Add(ResPoint)
                                Using SB As New SolidBrush(P.Color)
                                    Graphics.FillPolygon(SB, PointList.ToArray)
                                End Using
                            Else
                                Dim StartPoint As PointF     '起始点
                                Dim MovePoint As PointF      '移动点
                                Dim ResPoint As PointF       '结果点
                                ' With the right direction, the stub runs from X+4 to X+20, and
                                ' its sides at 200 and 160 degrees put the tip at X+20, pointing
                                ' away from the step.
                                StartPoint = New PointF(c.OutAnchorPos.X + 20, c.OutAnchorPos.Y)
                                Graphics.DrawLine(P, New PointF(c.OutAnchorPos.X + 4, c.OutAnchorPos.Y), StartPoint)
                                PointList.Clear()
                                PointList.Add(StartPoint)
                                MovePoint.X = 12 * Math.Cos((180 + ArrowAngle) / 180 * Math.PI) + StartPoint.X
                                MovePoint.Y = 12 * Math.Sin((180 + ArrowAngle) / 180 * Math.PI) + StartPoint.Y
                                PointList.Add(MovePoint)
                                ResPoint.X = 12 * Math.Cos((180 - ArrowAngle) / 180 * Math.PI) + StartPoint.X
                                ResPoint.Y = 12 * Math.Sin((180 - ArrowAngle) / 180 * Math.PI) + StartPoint.Y
                                PointList.Add(ResPoint)
                                Using SB As New SolidBrush(P.Color)
                                    Graphics.FillPolygon(SB, PointList.ToArray)
                                End Using
                            End If
                        End If
                    End Using
                End If
            Next
        Catch ex As Exception
            ' A drawing failure shows the exception text and ends the drawing of the rest of this
            ' step's links.
            MsgBox(ex.ToString)
        Finally
            ' Only the last path is still open here; the earlier ones were disposed before each
            ' new path was made.
            Path?.Dispose()
        End Try
    End Sub
    '绘制锚点文字
    Private Shared Sub InAnchorTextPaint(Graphics As Graphics, c As SFC_Base)
        ' Draws one arrow into c's in anchor, and then stacks the names of c's label sources
        ' upward from it, in boxes of a shared width.
        Dim StringFormat As New StringFormat(StringFormatFlags.NoClip)
        Dim PointList As New List(Of PointF)    '路径点集合
        Dim ArrowAngle As Integer = 20
        Try
            If c.InAnchorText.Count > 0 Then
                Dim StartPoint As PointF     '起始点
                Dim MovePoint As PointF      '移动点
                Dim ResPoint As PointF       '结果点
                Using P = New Pen(Color.Black)
                    ' The arrow is black unless any incoming label carries the completed
                    ' translucent green, in which case the arrow turns green.
                    For i As Integer = 0 To c.InAnchorColor.Count - 1
                        If c.InAnchorColor(i) = Color.FromArgb(100, Color.Green) Then
                            P.Color = c.InAnchorColor(i)
                            Exit For
                        End If
                    Next
                    ' With the left direction, the stub runs from X-20 to X-4, and the tip at X-4
                    ' points right, into the step.
                    If c.InDirSelect = SFC_Base.LineType.Left Then
                        StartPoint = New PointF(c.InAnchorPos.X - 4, c.InAnchorPos.Y)
                        Graphics.DrawLine(P, New PointF(c.InAnchorPos.X - 20, c.InAnchorPos.Y), StartPoint)
                        PointList.Clear()
                        PointList.Add(StartPoint)
                        MovePoint.X = 12 * Math.Cos((180 + ArrowAngle) / 180 * Math.PI) + StartPoint.X
                        MovePoint.Y = 12 * Math.Sin((180 + ArrowAngle) / 180 * Math.PI) + StartPoint.Y
                        PointList.Add(MovePoint)
                        ResPoint.X = 12 * Math.Cos((180 - ArrowAngle) / 180 * Math.PI) + StartPoint.X
                        ResPoint.Y = 12 * Math.Sin((180 - ArrowAngle) / 180 * Math.PI) + StartPoint.Y
                        PointList.Add(ResPoint)
                        Using SB As New SolidBrush(P.Color)
                            Graphics.FillPolygon(SB, PointList.ToArray)
                        End Using
                    Else
                        ' With the right direction, the stub runs from X+20 to X+4, and the tip at
                        ' X+4 points left, into the step.
                        StartPoint = New PointF(c.InAnchorPos.X + 4, c.InAnchorPos.Y)
                        Graphics.DrawLine(P, New PointF(c.InAnchorPos.X + 20, c.InAnchorPos.Y), StartPoint)
                        PointList.Clear()
                        PointList.Add(StartPoint)
                        MovePoint.X = 12 * Math.Cos((ArrowAngle) / 180 * Math.PI) + StartPoint.X
                        MovePoint.Y = 12 * Math.Sin((ArrowAngle) / 180 * Math.PI) + StartPoint.Y
                        PointList.Add(MovePoint)
                        ResPoint.X = 12 * Math.Cos((-ArrowAngle) / 180 * Math.PI) + StartPoint.X
                        ResPoint.Y = 12 * Math.Sin((-ArrowAngle) / 180 * Math.PI) + StartPoint.Y
                        PointList.Add(ResPoint)
                        Using SB As New SolidBrush(P.Color)
                            Graphics.FillPolygon(SB, PointList.ToArray)
                        End Using
                    End If
                End Using
                ' Every box takes the size of the widest label, so the stacked boxes line up.
                Dim Size = Graphics.MeasureString(c.InAnchorText.Item(0), c.Font)
                If c.InAnchorText.Count > 1 Then
                    For i As Integer = 1 To c.InAnchorText.Count - 1
                        Dim S = Graphics.MeasureString(c.InAnchorText.Item(i), c.Font)
                        If S.Width > Size.Width Then
                            Size = S
                        End If
                    Next
                End If
                ' Label i sits (CInt(height)+2)*i px above the anchor; for example, a text height
                ' of 13.8 rounds to 14, which gives rows 16 px apart.
                For i As Integer = 0 To c.InAnchorText.Count - 1
                    Using P = New Pen(c.InAnchorColor(i))
                        If c.InDirSelect = SFC_Base.LineType.Left Then
                            Dim XRes As Rectangle
                            StartPoint = New Point(c.InAnchorPos.X - 20, c.InAnchorPos.Y - (CInt(Size.Height) + 2) * i)
                            ' The box's right edge meets the right-aligned text end.
                            XRes.X = StartPoint.X - Size.Width
                            XRes.Y = StartPoint.Y - Size.Height / 2 - 1
                            XRes.Width = Size.Width
                            XRes.Height = Size.Height + 2
                            Graphics.DrawRectangle(P, XRes)
                            StringFormat.Alignment = StringAlignment.Far
                            StringFormat.LineAlignment = StringAlignment.Center
                            Using SB As New SolidBrush(P.Color)
                                Graphics.DrawString(c.InAnchorText.Item(i), c.Font, SB, StartPoint, StringFormat)
                            End Using
                        Else
                            Dim XRes As Rectangle
                            StartPoint = New Point(c.InAnchorPos.X + 20, c.InAnchorPos.Y - (CInt(Size.Height) + 2) * i)
                            XRes.X = StartPoint.X
                            XRes.Y = StartPoint.Y - Size.Height / 2 - 1
                            XRes.Width = Size.Width
                            XRes.Height = Size.Height + 2
                            Graphics.DrawRectangle(P, XRes)
                            ' The box begins at X+20, and the text starts 2 px inside it,
                            ' left-aligned.
                            StartPoint = New Point(c.InAnchorPos.X + 20 + 2, c.InAnchorPos.Y - (CInt(Size.Height) + 2) * i)
                            StringFormat.Alignment = StringAlignment.Near
                            StringFormat.LineAlignment = StringAlignment.Center
                            Using SB As New SolidBrush(P.Color)
                                Graphics.DrawString(c.InAnchorText.Item(i), c.Font, SB, StartPoint, StringFormat)
                            End Using
                        End If
                    End Using
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            StringFormat?.Dispose()
        End Try
    End Sub
    '绘制锚点文字
    Private Shared Sub OutAnchorTextPaint(Graphics As Graphics, c As SFC_Base)
        ' Draws the names of c's far-away targets beside its out anchor, stacking them downward,
        ' each box sized to its own text.
        Dim StringFormat As New StringFormat(StringFormatFlags.NoClip)
        Try
            If c.OutAnchorText.Count > 0 Then
                For i As Integer = 0 To c.OutAnchorText.Count - 1
                    Dim Size = Graphics.MeasureString(c.OutAnchorText.Item(i), c.Font)
                    Using P = New Pen(c.OutAnchorColor(i))
                        If c.OutDirSelect = SFC_Base.LineType.Left Then
                            Dim XRes As Rectangle
                            Dim StartPoint As Point
                            ' Rows go downward from the out anchor, at (CInt(height)+2)*i px.
                            StartPoint = New Point(c.OutAnchorPos.X - 20, c.OutAnchorPos.Y + (CInt(Size.Height) + 2) * i)
                            XRes.X = StartPoint.X - Size.Width
                            XRes.Y = StartPoint.Y - Size.Height / 2 - 1
                            XRes.Width = Size.Width
                            XRes.Height = Size.Height + 2
                            Graphics.DrawRectangle(P, XRes)
                            StringFormat.Alignment = StringAlignment.Far
                            StringFormat.LineAlignment = StringAlignment.Center
                            Using SB As New SolidBrush(P.Color)
                                Graphics.DrawString(c.OutAnchorText.Item(i), c.Font, SB, StartPoint, StringFormat)
                            End Using
                        Else
                            Dim XRes As Rectangle
                            Dim StartPoint As Point
                            StartPoint = New Point(c.OutAnchorPos.X + 20, c.OutAnchorPos.Y + (CInt(Size.Height) + 2) * i)
                            XRes.X = StartPoint.X
                            XRes.Y = StartPoint.Y - Size.Height / 2 - 1
                            XRes.Width = Size.Width
                            XRes.Height = Size.Height + 2
                            Graphics.DrawRectangle(P, XRes)
                            StartPoint = New Point(c.OutAnchorPos.X + 20 + 2, c.OutAnchorPos.Y + (CInt(Size.Height) + 2) * i)
                            StringFormat.Alignment = StringAlignment.Near
                            StringFormat.LineAlignment = StringAlignment.Center
                            Using SB As New SolidBrush(P.Color)
                                Graphics.DrawString(c.OutAnchorText.Item(i), c.Font, SB, StartPoint, StringFormat)
                            End Using
                        End If
                    End Using
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            StringFormat?.Dispose()
        End Try
    End Sub
    '控件添加事件
    Private Sub SFC_Panle_ControlAdded(sender As Object, e As ControlEventArgs) Handles Me.ControlAdded
        ' Each init step is queued in InitControl. Every addition except an SFC_UserControl,
        ' including children that are not SFC_Base, raises CheckEvent, and that event validates
        ' the chart only in design mode.
        If TypeOf (e.Control) Is SFC_UserControl Then Exit Sub  '忽略SFC窗体编辑的控件
        If TypeOf (e.Control) Is SFC_Init Then
            InitControl.Add(e.Control)
        End If
        OnCheckEvent()
    End Sub
    '控件移除事件
    Private Sub SFC_Panle_ControlRemoved(sender As Object, e As ControlEventArgs) Handles Me.ControlRemoved
        If TypeOf (e.Control) Is SFC_UserControl Then Exit Sub  '忽略SFC窗体编辑的控件
        ' Only SFC_Base removals repair links: the step leaves InitControl, and every remaining
        ' step drops the references to it in both directions.
        If TypeOf (e.Control) Is SFC_Base Then
            If TypeOf (e.Control) Is SFC_Init Then  '控件是初始控件
                If InitControl.Contains(e.Control) Then
                    InitControl.Remove(e.Control)
                End If
            End If
            For i As Integer = 0 To Me.Controls.Count - 1  '遍历管理的控件
                If TypeOf (Me.Controls(i)) Is SFC_Base Then
                    Dim c As SFC_Base = CType(Me.Controls(i), SFC_Base)
                    For j As Integer = 0 To c.MyOutAnchor.Length - 1   '输出锚点控件
                        ' Every slot whose target is no longer a child is set to Nothing, so this
                        ' also covers the removed control.
                        If Not Me.Controls.Contains(c.MyOutAnchor(j)) Then    '锚点控件已不存在
                            c.MyOutAnchor(j) = Nothing         '清除
                        End If
                    Next
                    If c.InAnchor.Count > 0 Then        '存在输入锚点控件
                        If c.InAnchor.Contains(e.Control) Then
                            c.InAnchor.Remove(e.Control)
                        End If
                        ' The loop bound is fixed when the loop starts, so each removal raises
                        ' MinusCount by one, and j - MinusCount keeps pointing at the next entry
                        ' that is not yet checked. An entry is dropped when its source no longer
                        ' links back to c.
                        Dim MinusCount As Integer
                        For j As Integer = 0 To c.InAnchor.Count - 1   '输入锚点控件
                            If Not c.InAnchor.Item(j - MinusCount).MyOutAnchor.Contains(c) Then
                                c.InAnchor.Remove(c.InAnchor.Item(j - MinusCount))
                                MinusCount += 1
                            End If
                        Next
                    End If
                End If
            Next
            OnCheckEvent()
        End If
    End Sub
    '控件初始化
    Public Function Init() As Boolean
        ' Check must pass before anything else is done, and a failed Check leaves IsOK False, so
        ' Start and Work stay inactive.
        IsOK = Check()
        If IsOK = False Then Return False
        Dim AppBuilder As New DefaultAppBuilder()
        AppBuilder.Config(Environment.GetCommandLineArgs(), AppDataPath)
        ' Any nonzero status from the key check is shown with its number, and Init returns False
        ' without building the run order.
        Dim DogStatus = DogCheck.CheckKey()
        If DogStatus <> 0 Then
            MsgBox("SuperDog:" & DogStatus.ToString)
            Return False
        End If
        ' The initial step gets number 0, and Sort numbers each newly reached step by its position
        ' in ControlObj.
        InitControl(0).Num = 0
        ControlObj.Clear()
        ControlObj.Add(InitControl(0))
        Sort(InitControl(0)) '执行排序
        Return True
    End Function
    '递归顺序排列
    Private Sub Sort(c As SFC_Base)    '排序
        ' Depth-first walk of the out anchors that stops at Finish and ProFinish steps. Slots are
        ' taken in index order, so Init to A to B, with A also linking to C, gives the order Init,
        ' A, B and B's successors, then C. The Contains test keeps loops from recursing forever.
        If c.Type = SFC_Base.ControlType.Finish OrElse c.Type = SFC_Base.ControlType.ProFinish Then Exit Sub   '结束，不用搜索，连接
        For i As Integer = 0 To c.MyOutAnchor.Length - 1 '遍历每个锚点连接控件
            If c.MyOutAnchor(i) IsNot Nothing Then     '有连接
                If Not ControlObj.Contains(c.MyOutAnchor(i)) Then
                    c.MyOutAnchor(i).Num = ControlObj.Count
                    ControlObj.Add(c.MyOutAnchor(i))
                    Sort(c.MyOutAnchor(i))
                End If
            End If
        Next
    End Sub
    '控件检查
    Private Function Check() As Boolean
        ' Validates the chart and records each problem in ControlErr. The return value is True
        ' only when no rule failed.
        Dim Flag As Boolean = True
        Try
            Dim i As Integer, count As Integer
            ControlErr.Clear()
            For i = 0 To Me.Controls.Count - 1
                If TypeOf Me.Controls.Item(i) Is SFC_Base Then
                    With CType(Me.Controls.Item(i), SFC_Base)
                        ' Every step is reset to Idle first, so only the problems found in this
                        ' pass leave steps in Err.
                        .State = SFC_Base.StateType.Idle
                    End With
                End If
            Next
            ' No init step is an error, and with more than one, every extra step after index 0 is
            ' marked Err.
            count = InitControl.Count
            If count = 0 Then
                ControlErr.Add("<" & Text & ">没有添加初始控件")
                Flag = False
            ElseIf count > 1 Then
                For i = 1 To InitControl.Count - 1
                    InitControl(i).State = SFC_Base.StateType.Err
                    ControlErr.Add("<" & InitControl(i).Text & ">多余的初始控件")
                    Flag = False
                Next
            End If
            For i = 0 To Me.Controls.Count - 1
                If TypeOf Me.Controls.Item(i) Is SFC_Base Then
                    With CType(Me.Controls.Item(i), SFC_Base)
                        Select Case .Type
                            Case SFC_Base.ControlType.Init
                                ' A step passes only if one of its out anchors before the last two
                                ' is connected. Reaching index Length-2 counts as none set. For
                                ' example, of the 11 slots only 0 to 8 are searched.
                                For j As Integer = 0 To .MyOutAnchor.Length - 2
                                    If j = .MyOutAnchor.Length - 2 Then
                                        .State = SFC_Base.StateType.Err
                                        ControlErr.Add("<" & .Text & ">输出锚点没有设置链接控件")
                                        Flag = False
                                    ElseIf .MyOutAnchor(j) IsNot Nothing Then
                                        Exit For
                                    End If
                                Next
                            ' Finish steps need at least one incoming link and no outgoing one.
                            Case SFC_Base.ControlType.Finish, SFC_Base.ControlType.ProFinish
                                If .InAnchor.Count = 0 Then
                                    .State = SFC_Base.StateType.Err
                                    ControlErr.Add("<" & .Text & ">控件输入锚点没有任何链接")
                                    Flag = False
                                End If
                            ' Ordinary steps need both an outgoing link in the searched slots and
                            ' at least one incoming link.
                            Case Else
                                For j As Integer = 0 To .MyOutAnchor.Length - 2
                                    If j = .MyOutAnchor.Length - 2 Then
                                        .State = SFC_Base.StateType.Err
                                        ControlErr.Add("<" & .Text & ">输出锚点没有设置")
                                        Flag = False
                                    ElseIf .MyOutAnchor(j) IsNot Nothing Then
                                        Exit For
                                    End If
                                Next
                                If .InAnchor.Count = 0 Then
                                    .State = SFC_Base.StateType.Err
                                    ControlErr.Add("<" & .Text & ">控件输入锚点没有任何链接")
                                    Flag = False
                                End If
                        End Select
                    End With
                End If
            Next
            Return Flag
        Catch ex As Exception
            ' An unexpected failure is recorded as an error entry, so the caption shows it.
            ControlErr.Add(ex.ToString)
            Flag = False
            Return False
        Finally
            ' The refresh runs even after a Return, so the error caption appears at once. Off the
            ' UI thread, it is marshalled only when a form hosts the panel, and refresh failures
            ' are ignored.
            If Me.DesignMode Then
                Refresh()
            Else
                Try
                    If Me.InvokeRequired Then
                        If Me.FindForm IsNot Nothing Then
                            BeginInvoke(New SFC_Work(AddressOf Refresh))
                        End If
                    Else
                        Refresh()
                    End If
                Catch ex As Exception

                End Try
            End If
        End Try
    End Function
    '忙状态
    <Browsable(True), Description("忙标志"), Category("流程控制")> Public ReadOnly Property Busy As Boolean
        Get
            ' Wait and Err count as not busy, even though the timer keeps running.
            Return State = RunStateType.Run
        End Get
    End Property
    <Browsable(True), Description("激活事件"), Category("流程控制")> Public Event Active(sender As Object)
    Public Sub OnActive()
        RaiseEvent Active(Me)
    End Sub
    <Browsable(True), Description("检查事件"), Category("流程控制")> Public Event CheckEvent(sender As Object)
    Public Sub OnCheckEvent()
        RaiseEvent CheckEvent(Me)
    End Sub
    <Browsable(True), Description("状态改变事件"), Category("流程控制")> Public Event StateChange(sender As Object, State As RunStateType)
    Friend Sub OnStateChange(State As RunStateType)
        RaiseEvent StateChange(Me, State)
    End Sub

    <Browsable(True), Description("停止事件"), Category("流程控制")> Public Event StopEvent(sender As Object)      '停止事件
    Friend Sub OnStopEvent()
        RaiseEvent StopEvent(Me)
    End Sub
    Private Function SetInit() As Boolean
        ' Resets everything through Stop, then activates the first SFC_Init found in Me.Controls
        ' order, which may differ from InitControl(0). It returns False when there is none, and
        ' the panel stays in Stop.
        Dim C As SFC_Init = Nothing
        [Stop]()
        If Me.Controls.Count > 0 Then
            For i As Integer = 0 To Me.Controls.Count - 1
                If TypeOf (Me.Controls(i)) Is SFC_Init Then
                    C = Me.Controls(i)
                    Exit For
                End If
            Next
        End If
        If C IsNot Nothing Then
            C.State = SFC_Base.StateType.Active
            State = RunStateType.Run
            Return True
        Else
            Return False
        End If
    End Function
    <Browsable(True), Description("SFC状态"), Category("流程控制")> Public Property State As RunStateType
        Get
            Return MyState
        End Get
        Friend Set(ByVal Value As RunStateType)
            ' Nothing happens when the value is unchanged, so setting the same state from inside
            ' the calls below ends there.
            If MyState <> Value Then
                StateColorCheck = False
                ' MyState is stored before the side calls, so Start, Stop and Wait see the new
                ' value. Start with Run takes its Else branch and sets Run again, which is a
                ' no-op; Stop sets Stop again, also a no-op, and then resets the steps. Wait finds
                ' a state other than Run and does nothing.
                MyState = Value
                Select Case Value
                    Case RunStateType.Run
                        Call Start()
                        ' Timer methods are called on the UI thread; when called from another
                        ' thread, the start is marshalled, and it is skipped when no form hosts
                        ' the panel.
                        If Me.InvokeRequired Then
                            If Me.FindForm IsNot Nothing Then
                                BeginInvoke(New Threading.ThreadStart(Sub()
                                                                          Timer1.Interval = 100
                                                                          If Not Timer1.Enabled Then
                                                                              Timer1.Start()
                                                                          End If
                                                                      End Sub))
                            End If
                        Else
                            Timer1.Interval = 100
                            If Not Timer1.Enabled Then
                                Timer1.Start()
                            End If
                        End If
                    ' Stop does not halt Timer1 here; the next tick sees Stop and stops it after a
                    ' last repaint.
                    Case RunStateType.Stop
                        Call [Stop]()
                    Case RunStateType.Wait, RunStateType.Err
                        Call Wait()
                        If Me.InvokeRequired Then
                            If Me.FindForm IsNot Nothing Then
                                BeginInvoke(New Threading.ThreadStart(Sub()
                                                                          Timer1.Interval = 500
                                                                          If Not Timer1.Enabled Then
                                                                              Timer1.Start()
                                                                          End If
                                                                      End Sub))
                            End If
                        Else
                            Timer1.Interval = 500
                            If Not Timer1.Enabled Then
                                Timer1.Start()
                            End If
                        End If
                End Select
                ' StateChange is raised only for real changes, after the timer settings are
                ' applied.
                Call OnStateChange(MyState)
            End If
        End Set
    End Property
    ''' <summary>
    ''' From Stop, it starts over from the initial step; from any other state, it resumes by setting
    ''' Run. It does nothing while IsOK is False.
    ''' </summary>
    Public Sub Start()
        If IsOK Then
            Select Case State
                Case RunStateType.Stop  '首次开始
                    If Me.Controls.Count > 0 Then
                        SetInit()
                    End If
                Case Else
                    State = RunStateType.Run
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Always starts over from the initial step, whatever the current state is.
    ''' </summary>
    Public Sub Restart()
        If IsOK Then
            [Stop]()
            If Me.Controls.Count > 0 Then
                SetInit()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sets the panel state to Stop, then every step back to Idle, and clears each step's OutState
    ''' entries to their default value, which resets link colours to black.
    ''' </summary>
    Public Sub [Stop]()
        State = RunStateType.Stop
        If Me.Controls.Count > 0 Then
            For i As Integer = 0 To Me.Controls.Count - 1
                If TypeOf (Me.Controls(i)) Is SFC_Base Then
                    Dim c = CType(Me.Controls(i), SFC_Base)
                    c.State = SFC_Base.StateType.Idle
                    Array.Clear(c.OutState, 0, c.OutState.Length)
                End If
            Next
        End If
        '刷新控件连线
        Try
            If Me.InvokeRequired Then
                If Me.FindForm IsNot Nothing Then
                    BeginInvoke(New SFC_Work(AddressOf Refresh))
                End If
            Else
                Refresh()
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Only a running panel can be paused; every other state is left as it is.
    ''' </summary>
    Public Sub Wait()
        Select Case State
            Case RunStateType.Run
                State = RunStateType.Wait
        End Select
    End Sub
    ''' <summary>
    ''' One execution scan over ControlObj in Sort order, in which each step's handler is called
    ''' according to its own state. The panel state decides whether a step runs, except for
    ''' SFC_Macro.
    ''' </summary>
    Public Sub Work()
        Try
            Call OnActive()
            If IsOK = False OrElse ControlObj.Count = 0 Then Exit Sub
            For i As Integer = 0 To ControlObj.Count - 1
                ' The TypeOf cases are tested in order and the first match wins, so a step that
                ' matches more than one type gets only the first branch.
                Select Case True
                    Case TypeOf (ControlObj(i)) Is SFC_TransmActTran  '是逻辑控件
                        Dim c As SFC_TransmActTran = CType(ControlObj(i), SFC_TransmActTran)
                        Select Case c.State
                            Case SFC_Base.StateType.Active
                                ' Steps run while the panel is in Run; in Wait, only those with
                                ' WaitEnable False keep running.
                                If State = RunStateType.Run OrElse (State = RunStateType.Wait AndAlso c.WaitEnable = False) Then
                                    Call c.OnActive()
                                End If
                            Case SFC_Base.StateType.TransmUp
                                If State = RunStateType.Run OrElse (State = RunStateType.Wait AndAlso c.WaitEnable = False) Then
                                    Call c.OnActionUp()
                                End If
                            Case SFC_Base.StateType.TransmDown
                                If State = RunStateType.Run OrElse (State = RunStateType.Wait AndAlso c.WaitEnable = False) Then
                                    Call c.OnActionDown()
                                End If
                        End Select
                    Case TypeOf (ControlObj(i)) Is SFC_TransmAction
                        Dim c As SFC_TransmAction = CType(ControlObj(i), SFC_TransmAction)
                        Select Case c.State
                            Case SFC_Base.StateType.Active
                                If State = RunStateType.Run OrElse (State = RunStateType.Wait AndAlso c.WaitEnable = False) Then
                                    Call c.OnActive()
                                End If
                            Case SFC_Base.StateType.TransmUp
                                If State = RunStateType.Run OrElse (State = RunStateType.Wait AndAlso c.WaitEnable = False) Then
                                    Call c.OnActionUp()
                                End If
                        End Select
                    ' Active macros run in any panel state, Stop included.
                    Case TypeOf (ControlObj(i)) Is SFC_Macro  '只用被激活，不用跟随状态
                        Dim c As SFC_Macro = CType(ControlObj(i), SFC_Macro)
                        Select Case c.State
                            Case SFC_Base.StateType.Active
                                Call c.OnActive()
                        End Select
                    Case TypeOf (ControlObj(i)) Is SFC_Base
                        Dim c As SFC_Base = ControlObj(i)
                        Select Case c.State
                            Case SFC_Base.StateType.Active
                                If State = RunStateType.Run OrElse (State = RunStateType.Wait AndAlso c.WaitEnable = False) Then
                                    Call c.OnActive()
                                End If
                        End Select
                End Select
            Next i
        Catch ex As Exception
            ' Any failure in a step handler puts the whole panel into Err, which makes the bar
            ' blink red.
            State = RunStateType.Err
        End Try
    End Sub
    '定时器事件，实现图形刷新
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' The repaint and the blink toggle are skipped while the panel is hidden or has zero size,
        ' but the Stop check below still runs.
        Try
            If Me.Visible AndAlso Width > 0 AndAlso Height > 0 Then
                Select Case State
                    Case RunStateType.Wait, RunStateType.Err
                        StateColorCheck = Not StateColorCheck
                    Case Else
                        StateColorCheck = False
                End Select
                If Me.InvokeRequired Then
                    If Me.FindForm IsNot Nothing Then
                        BeginInvoke(New SFC_Work(AddressOf Refresh))
                    End If
                Else
                    Refresh()
                End If
            End If
        Catch ex As Exception
        End Try
        ' Stopping the timer here, after the final refresh, lets the Stop bar be drawn once before
        ' the timer goes quiet.
        Select Case State
            Case RunStateType.Stop
                Timer1.Stop()
        End Select
    End Sub
    ''' <summary>
    ''' A parameterless delegate used with BeginInvoke to run Refresh on the UI thread.
    ''' </summary>
    Public Delegate Sub SFC_Work()
End Class
