' Hosts the steps of a flow chart on a panel, checks how they are linked, runs them, and draws
' their links and a status bar. Init validates the layout with Check, runs the SuperDog key check,
' and walks the links from the single SFC_Init to fill ControlObj in run order. Start or Restart
' then activate that init step and set State to Run. Each call to Work makes one pass over
' ControlObj and fires the handler that matches each step's state, gated by the panel's State.
' Setting State starts Timer1 at 100 ms for Run or 500 ms for Wait and Err, and each tick repaints
' until a tick finds State at Stop.
Imports SFC_Control.SFC_Panl
Imports SuperDog

<ComponentModel.DefaultEvent("Active")>
Public Class SFC_Panl
    Inherits Panel
    Public InControl As BaseControl
    ''' <summary>
    ''' When set, Paint ends each frame with a blue-violet line from this control's output anchor to
    ''' MouseLoc, drawn over everything else.
    ''' </summary>
    Public OutControl As BaseControl
    ''' <summary>
    ''' Far end of the line drawn from OutControl's output anchor; it is only read while OutControl
    ''' is set.
    ''' </summary>
    Friend MouseLoc As Point
    ''' <summary>
    ''' Every SFC_Init added as a child, in the order added; ControlRemoved takes them out again.
    ''' Check demands exactly one entry, and Init starts its ordering from entry 0.
    ''' </summary>
    Friend InitControl As New List(Of SFC_Init)
    ''' <summary>
    ''' Steps in run order, rebuilt by Init: the init step first, then each step Sort reaches
    ''' through output anchors, with each step's Num equal to its index. Work iterates it, and Paint
    ''' draws from it instead of Controls whenever it is not empty.
    ''' </summary>
    Public ControlObj As New List(Of BaseControl)
    ''' <summary>
    ''' Written only through IsOK's private setter, which only Init uses. While it is False, Start,
    ''' Restart and Work do nothing beyond Work raising Active.
    ''' </summary>
    Private MyIsOK As Boolean
    <ComponentModel.Browsable(True)>
    <ComponentModel.Description("选中")>
    <ComponentModel.Category("流程控制")>
    Property IsOK As Boolean
        Get
            Return MyIsOK
        End Get
        Private Set(value As Boolean)
            If MyIsOK <> value Then
                MyIsOK = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Messages from the latest Check, cleared when it starts. When any exist, Paint shows the
    ''' first one in red in place of the panel text, and the status bar height follows that message.
    ''' </summary>
    Public ControlErr As New List(Of String)
    ''' <summary>
    ''' Repaint clock for the status bar. The State setter starts it, and the tick handler stops it
    ''' once State is Stop.
    ''' </summary>
    Friend WithEvents Timer1 As Timer
    ''' <summary>
    ''' Panel run states. Only Run, Wait and Err start the timer, and Busy is true only for Run.
    ''' Work fires steps in Run, and in Wait only those whose WaitEnable is off.
    ''' </summary>
    Public Enum RunStateType
        [Stop]
        Run
        Wait
        ProStop
        Err
    End Enum

    ''' <summary>
    ''' Starting at Stop means the timer does not run until State first changes to Run, Wait or Err.
    ''' </summary>
    Private MyState As RunStateType = RunStateType.Stop
    ''' <summary>
    ''' Blink phase for the Wait and Err bar. Every state change resets it to False, so a blink
    ''' always starts on the state's own color.
    ''' </summary>
    Private StateColorCheck As Boolean
    <ComponentModel.Browsable(True)>
    <ComponentModel.Description("SFC状态")>
    <ComponentModel.Category("流程控制")>
    Property State As RunStateType
        Get
            Return MyState
        End Get
        Friend Set(value As RunStateType)
            ' The inequality guard also stops re-entry: [Stop] and Start set State again to the
            ' value already stored, and that inner set returns at once.
            If MyState <> value Then
                StateColorCheck = False
                MyState = value
                ' MyState is stored before the side effects run, so the methods called below
                ' already see the new state.
                Select Case value
                    Case RunStateType.Stop
                        [Stop]()
                    Case RunStateType.Run
                        Start()
                        ' Off the UI thread the timer is set up through BeginInvoke, and only when
                        ' the panel sits on a form; otherwise a worker thread's call leaves the
                        ' timer unstarted.
                        If Me.InvokeRequired Then
                            If Me.FindForm IsNot Nothing Then
                                Me.BeginInvoke(Sub()
                                                   Timer1.Interval = 100
                                                   If Timer1.Enabled = False Then
                                                       Timer1.Start()
                                                   End If
                                               End Sub)
                            End If
                        Else
                            ' Run repaints every 100 ms. Wait and Err below use 500 ms, which is
                            ' also the blink period of their bar. A timer that is already running
                            ' keeps running, and only its interval changes.
                            Timer1.Interval = 100
                            If Timer1.Enabled = False Then
                                Timer1.Start()
                            End If
                        End If
                    Case RunStateType.Wait, RunStateType.Err
                        Wait()
                        If Me.InvokeRequired Then
                            If Me.FindForm IsNot Nothing Then
                                Me.BeginInvoke(Sub()
                                                   Timer1.Interval = 500
                                                   If Timer1.Enabled = False Then
                                                       Timer1.Start()
                                                   End If
                                               End Sub)
                            End If
                        Else
                            Timer1.Interval = 500
                            If Timer1.Enabled = False Then
                                Timer1.Start()
                            End If
                        End If
                    ' ProStop changes neither the timer nor its interval; it only affects the bar
                    ' color in Paint.
                    Case Else
                End Select
                ' Raised after the timer setup and on the thread that set State, which need not be
                ' the UI thread.
                OnStateChange(MyState)
            End If
        End Set
    End Property

    Sub New()
        ' ResizeRedraw makes a resize repaint everything, so the full-width status bar and the
        ' centered title follow the new Width. Double buffering keeps the frequent timer repaints
        ' from flickering.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        ' Created with the Run interval but not started; only the State setter starts it.
        Timer1 = New Timer With {.Interval = 100}
    End Sub

    <ComponentModel.Browsable(True)>
    <ComponentModel.Description("显示文本")>
    <ComponentModel.Category("外观")>
    <ComponentModel.Localizable(True)>
    Public Overrides Property Text As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)
            ' Invalidate redraws the title in the status bar; an unchanged value causes no
            ' repaint.
            If MyBase.Text <> value Then
                MyBase.Text = value
                Me.Invalidate()
            End If
        End Set
    End Property

    <ComponentModel.Browsable(True)>
    <ComponentModel.Description("激活事件")>
    <ComponentModel.Category("流程控制")>
    Public Shadows Event Active(sender As Object)
    ''' <summary>
    ''' Raised at the start of every Work call, before the IsOK check.
    ''' </summary>
    Sub OnActive()
        RaiseEvent Active(Me)
    End Sub

    <ComponentModel.Browsable(True)>
    <ComponentModel.Description("检查事件")>
    <ComponentModel.Category("流程控制")>
    Public Event CheckEvent(sender As Object)
    Sub OnCheckEvent()
        RaiseEvent CheckEvent(Me)
    End Sub

    <ComponentModel.Browsable(True)>
    <ComponentModel.Description("状态改变事件")>
    <ComponentModel.Category("流程控制")>
    Public Event StateChange(sender As Object, State As RunStateType)
    Friend Sub OnStateChange(State As RunStateType)
        RaiseEvent StateChange(Me, State)
    End Sub

    <ComponentModel.Browsable(True)>
    <ComponentModel.Description("停止事件")>
    <ComponentModel.Category("流程控制")>
    Public Event StopEvent(sender As Object)
    Friend Sub OnStopEvent()
        RaiseEvent StopEvent(Me)
    End Sub

    ''' <summary>
    ''' Running Check here marks broken steps with Err and shows the first error in the bar while
    ''' the chart is edited in the designer.
    ''' </summary>
    Private Sub SFC_Panl_CheckEvent(sender As Object) Handles Me.CheckEvent
        If Me.DesignMode Then
            Check()
        End If
    End Sub

    ''' <summary>
    ''' The three passes must run in this order: labels are cleared, LinePaint adds a label pair for
    ''' each link it can only draw as a stub, and only then are the labels drawn. ControlObj is used
    ''' once Init has filled it; before that, and in the designer, all BaseControl children are
    ''' drawn.
    ''' </summary>
    Private Sub SFC_Panl_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Dim TextSize As SizeF
        If ControlObj.Count > 0 Then
            For i = 0 To ControlObj.Count - 1
                If TypeOf ControlObj(i) Is BaseControl Then
                    With CType(ControlObj(i), BaseControl)
                        .InAnchorText.Clear()
                        .InAnchorColor.Clear()
                        .OutAnchorText.Clear()
                        .OutAnchorColor.Clear()
                    End With
                End If
            Next

            For i = 0 To ControlObj.Count - 1
                If TypeOf ControlObj(i) Is BaseControl Then
                    LinePaint(e.Graphics, ControlObj(i))
                End If
            Next
            For i = 0 To ControlObj.Count - 1
                If TypeOf ControlObj(i) Is BaseControl Then
                    InAnchorTextPaint(e.Graphics, ControlObj(i))
                    OutAnchorTextPaint(e.Graphics, ControlObj(i))
                End If
            Next
        Else
            For i = 0 To Me.Controls.Count - 1
                If TypeOf Me.Controls(i) Is BaseControl Then
                    With CType(Me.Controls(i), BaseControl)
                        .InAnchorText.Clear()
                        .InAnchorColor.Clear()
                        .OutAnchorText.Clear()
                        .OutAnchorColor.Clear()
                    End With
                End If
            Next

            For i = 0 To Me.Controls.Count - 1
                If TypeOf Me.Controls(i) Is BaseControl Then
                    LinePaint(e.Graphics, Me.Controls(i))
                End If
            Next
            For i = 0 To Me.Controls.Count - 1
                If TypeOf Me.Controls(i) Is BaseControl Then
                    InAnchorTextPaint(e.Graphics, Me.Controls(i))
                    OutAnchorTextPaint(e.Graphics, Me.Controls(i))
                End If
            Next
        End If

        ' Assigning Text here calls Invalidate, so a panel without text gets one more repaint
        ' showing its Name.
        If Me.Text.Length = 0 Then Me.Text = Me.Name
        ' The bar height is taken from the string that will be shown, which is the first error
        ' when there is one.
        If ControlErr.Count = 0 Then
            TextSize = e.Graphics.MeasureString(Me.Text, Me.Font)
        Else
            TextSize = e.Graphics.MeasureString(ControlErr(0), Me.Font)
        End If

        ' The bar spans the full width and is TextSize.Height + 1 pixels tall. Stop uses the
        ' inverse of BackColor: a BackColor of (240, 240, 240) gives (15, 15, 15). The title is
        ' drawn in BackColor, so it stands out against that inverse.
        Select Case Me.State
            Case RunStateType.Run
                Using DarkenBrush As New SolidBrush(Color.Green)
                    e.Graphics.FillRectangle(DarkenBrush, New Rectangle(0, 0, Me.Width, CInt(TextSize.Height + 1)))
                End Using
            Case RunStateType.Stop
                Using DarkenBrush As New SolidBrush(Color.FromArgb(255, 255 - Me.BackColor.R, 255 - Me.BackColor.G, 255 - Me.BackColor.B))
                    e.Graphics.FillRectangle(DarkenBrush, New Rectangle(0, 0, Me.Width, CInt(TextSize.Height + 1)))
                End Using
            Case RunStateType.ProStop
                Using DarkenBrush As New SolidBrush(Color.SkyBlue)
                    e.Graphics.FillRectangle(DarkenBrush, New Rectangle(0, 0, Me.Width, CInt(TextSize.Height + 1)))
                End Using
            Case RunStateType.Wait
                ' StateColorCheck alternates in Wait and Err, so the bar blinks between inverse and
                ' green.
                If StateColorCheck Then
                    Using DarkenBrush As New SolidBrush(Color.FromArgb(255, 255 - Me.BackColor.R, 255 - Me.BackColor.G, 255 - Me.BackColor.B))
                        e.Graphics.FillRectangle(DarkenBrush, New Rectangle(0, 0, Me.Width, CInt(TextSize.Height + 1)))
                    End Using
                Else
                    Using DarkenBrush As New SolidBrush(Color.Green)
                        e.Graphics.FillRectangle(DarkenBrush, New Rectangle(0, 0, Me.Width, CInt(TextSize.Height + 1)))
                    End Using
                End If
            Case RunStateType.Err
                ' The timer alternates StateColorCheck in Err too, so the bar blinks between
                ' inverse and red.
                If StateColorCheck Then
                    Using DarkenBrush As New SolidBrush(Color.FromArgb(255, 255 - Me.BackColor.R, 255 - Me.BackColor.G, 255 - Me.BackColor.B))
                        e.Graphics.FillRectangle(DarkenBrush, New Rectangle(0, 0, Me.Width, CInt(TextSize.Height + 1)))
                    End Using
                Else
                    Using DarkenBrush As New SolidBrush(Color.Red)
                        e.Graphics.FillRectangle(DarkenBrush, New Rectangle(0, 0, Me.Width, CInt(TextSize.Height + 1)))
                    End Using
                End If
        End Select
        If ControlErr.Count = 0 Then
            Using TextBrush As New SolidBrush(Me.BackColor)
                ' The title is centered with a 2 pixel shift to the left: Width 300 and a text 80
                ' wide give X = 150 - 40 - 2 = 108.
                e.Graphics.DrawString(Me.Text, Me.Font, TextBrush, New PointF(CSng(Me.Width / 2 - TextSize.Width / 2 - 2), 0))
            End Using
        Else
            Using TextBrush As New SolidBrush(Color.Red)
                e.Graphics.DrawString(ControlErr(0), Me.Font, TextBrush, New PointF(CSng(Me.Width / 2 - TextSize.Width / 2 - 2), 0))
            End Using
        End If

        ' Drawn last, so the line lies over the links, the labels and the bar.
        If OutControl IsNot Nothing Then
            Using p As New Pen(Color.BlueViolet)
                e.Graphics.DrawLine(p, OutControl.OutAnchorPos.X, OutControl.OutAnchorPos.Y, MouseLoc.X, MouseLoc.Y)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Draws every link leaving c, walking the output anchors from the last index to the first and
    ''' skipping empty ones and links into an SFC_Init. A link whose target is level, lower, or only
    ''' slightly higher and close by is drawn as an orthogonal path. Any other link is drawn as a
    ''' short arrow stub at c's output and recorded as a label pair for the two label painters.
    ''' </summary>
    Private Shared Sub LinePaint(Graphics As Graphics, c As BaseControl)
        Dim AnchorStart As New PointF

        Dim AnchorEnd As New PointF
        Dim Path As Drawing2D.GraphicsPath = Nothing
        Dim PathList As New List(Of PointF)
        Try
            For i = 0 To c.MyOutAnchor.Length - 1
                Dim n = c.MyOutAnchor.Length - 1 - i
                Select Case True
                    Case c.MyOutAnchor(n) Is Nothing, TypeOf c.MyOutAnchor(n) Is SFC_Init
                        Continue For
                End Select
                ' Width 5 is used only for links whose OutState is Complete; every other state
                ' gets a 1 pixel pen.
                Dim Width = 5
                With CType(c, BaseControl)
                    Dim cc = .MyOutAnchor(n)
                    ' Complete links are green with alpha 100, so a thin black line drawn first
                    ' shows through the wide pen as a center line.
                    Dim CL As Color = Nothing
                    Select Case .OutState(n)
                        Case BaseControl.StateType.Complete
                            CL = Color.FromArgb(100, Color.Green)
                        Case Else
                            CL = Color.Black
                    End Select

                    Using p As New Pen(CL)
                        Select Case .OutState(n)
                            Case BaseControl.StateType.Complete
                                p.Width = Width
                            Case BaseControl.StateType.TransmUp, BaseControl.StateType.Active, BaseControl.StateType.Err
                                p.Width = 1

                            Case Else
                                p.Width = 1
                        End Select
                        ' When the target is level or below, the path goes down, across, then
                        ' down. The horizontal segment sits halfway when half the gap is at most
                        ' 50/3, and otherwise 50/3 below the output. Out Y 100 and in Y 120 put
                        ' the segment at 110; out Y 100 and in Y 200 put it at about 116.7.
                        If .OutAnchorPos.Y <= cc.InAnchorPos.Y Then
                            ' Each link builds a fresh path and disposes the previous one; the
                            ' Finally block disposes the last one.
                            Path?.Dispose()
                            Path = New Drawing2D.GraphicsPath
                            PathList.Clear()
                            PathList.Add(.OutAnchorPos)
                            If (.OutAnchorPos.Y + cc.InAnchorPos.Y) / 2 - .OutAnchorPos.Y <= (50 / 3) Then
                                PathList.Add(New PointF(.OutAnchorPos.X, (.OutAnchorPos.Y + cc.InAnchorPos.Y) / 2))
                                PathList.Add(New PointF(cc.InAnchorPos.X, (.OutAnchorPos.Y + cc.InAnchorPos.Y) / 2))
                            Else
                                PathList.Add(New PointF(.OutAnchorPos.X, .OutAnchorPos.Y + (50 / 3)))
                                PathList.Add(New PointF(cc.InAnchorPos.X, .OutAnchorPos.Y + (50 / 3)))
                            End If
                            PathList.Add(cc.InAnchorPos)
                            Path.AddLines(PathList.ToArray)
                            ' Only Complete links reach this width, and they get the black line
                            ' drawn underneath first.
                            If p.Width = Width Then
                                Using p2 As New Pen(Color.Black)
                                    Graphics.DrawPath(p2, Path)
                                End Using
                            End If
                            Graphics.DrawPath(p, Path)
                        Else
                            ' When the target is above, but by less than half of c's height and
                            ' under 200 pixels away sideways, the path goes across, up, then
                            ' across, with the vertical segment halfway between the two X values.
                            If (.OutAnchorPos.Y - cc.InAnchorPos.Y) < .Height / 2 Then
                                If Math.Abs(.OutAnchorPos.X - cc.InAnchorPos.X) < 200 Then
                                    Path?.Dispose()
                                    Path = New Drawing2D.GraphicsPath
                                    PathList.Clear()
                                    PathList.Add(.OutAnchorPos)
                                    PathList.Add(New PointF((.OutAnchorPos.X + cc.InAnchorPos.X) / 2, .OutAnchorPos.Y))
                                    PathList.Add(New PointF((.OutAnchorPos.X + cc.InAnchorPos.X) / 2, cc.InAnchorPos.Y))
                                    PathList.Add(cc.InAnchorPos)
                                    Path.AddLines(PathList.ToArray)
                                    If p.Width = Width Then
                                        Using p2 As New Pen(Color.Black)
                                            Graphics.DrawPath(p2, Path)
                                        End Using
                                    End If
                                    Graphics.DrawPath(p, Path)
                                    Continue For
                                End If
                            End If
                            ' A link that cannot be routed gets a 1 pixel stub and a label on each
                            ' side. c lists the target's Text at its output, and the target lists
                            ' c's Text at its input, both in this link's color.
                            Dim angle = 20
                            p.Width = 1
                            ' The link on output anchor 10 is drawn with alpha 100, and that color
                            ' is carried into both of its labels.
                            If n = 10 Then
                                p.Color = Color.FromArgb(100, p.Color)
                            End If
                            c.OutAnchorText.Add(cc.Text)
                            c.OutAnchorColor.Add(p.Color)
                            cc.InAnchorText.Add(.Text)
                            cc.InAnchorColor.Add(p.Color)
                            ' Right-facing outputs get the stub from X-4 to X-20, with an
                            ' arrowhead tip at X-20. The base points lie 12 pixels away at plus
                            ' and minus 20 degrees, about X-8.7 and Y plus or minus 4.1, so the
                            ' head points left.
                            If .OutDirSelect = BaseControl.DirType.right Then
                                AnchorStart = New PointF(.OutAnchorPos.X - 20, .OutAnchorPos.Y)
                                Graphics.DrawLine(p, New PointF(.OutAnchorPos.X - 4, .OutAnchorPos.Y), AnchorStart)
                                PathList.Clear()
                                PathList.Add(AnchorStart)
                                AnchorEnd.X = 12 * Math.Cos(angle / 180 * Math.PI) + AnchorStart.X
                                AnchorEnd.Y = 12 * Math.Sin(angle / 180 * Math.PI) + AnchorStart.Y
                                PathList.Add(AnchorEnd)
                                AnchorEnd.X = 12 * Math.Cos(-angle / 180 * Math.PI) + AnchorStart.X
                                AnchorEnd.Y = 12 * Math.Sin(-angle / 180 * Math.PI) + AnchorStart.Y
                                PathList.Add(AnchorEnd)
                                Using b As New SolidBrush(p.Color)
                                    Graphics.FillPolygon(b, PathList.ToArray)
                                End Using
                                ' Skips the drawing for the other direction below.
                                Continue For
                            End If
                            ' Other directions mirror it: the stub runs from X+4 to X+20, and the
                            ' base points of the tip at X+20 lie at 180 plus and minus 20 degrees,
                            ' so the head points right.
                            AnchorStart = New PointF(.OutAnchorPos.X + 20, .OutAnchorPos.Y)
                            Graphics.DrawLine(p, New PointF(.OutAnchorPos.X + 4, .OutAnchorPos.Y), AnchorStart)
                            PathList.Clear()
                            PathList.Add(AnchorStart)
                            AnchorEnd.X = 12 * Math.Cos((180 + angle) / 180 * Math.PI) + AnchorStart.X
                            AnchorEnd.Y = 12 * Math.Sin((180 + angle) / 180 * Math.PI) + AnchorStart.Y
                            PathList.Add(AnchorEnd)
                            AnchorEnd.X = 12 * Math.Cos((180 - angle) / 180 * Math.PI) + AnchorStart.X
                            AnchorEnd.Y = 12 * Math.Sin((180 - angle) / 180 * Math.PI) + AnchorStart.Y
                            PathList.Add(AnchorEnd)

                            Using b As New SolidBrush(p.Color)
                                Graphics.FillPolygon(b, PathList.ToArray)
                            End Using


                        End If
                    End Using
                End With
            Next
        Catch ex As Exception
            ' An exception ends the drawing of c's remaining links and is shown in a message box;
            ' Paint then carries on with the next control.
            MsgBox(ex.ToString)
        Finally
            If Path IsNot Nothing Then
                Path.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Draws the incoming arrow and the stacked labels for links that LinePaint recorded as stubs.
    ''' Does nothing when c has no incoming labels.
    ''' </summary>
    Private Shared Sub InAnchorTextPaint(Graphics As Graphics, c As BaseControl)
        Dim sf As New StringFormat(StringFormatFlags.NoClip)
        Dim PathList As New List(Of PointF)
        Dim AnchorStart As PointF
        Dim AnchorEnd As PointF
        Dim TextSize As SizeF
        Dim sAngle As Integer = 20
        Try
            If c.InAnchorText.Count > 0 Then
                Using p As New Pen(Color.Black)
                    ' The arrow is black unless at least one incoming label carries the Complete
                    ' green, in which case it takes that color.
                    For i = 0 To c.InAnchorColor.Count - 1
                        If c.InAnchorColor(i) = Color.FromArgb(100, Color.Green) Then
                            p.Color = c.InAnchorColor(i)
                            Exit For
                        End If
                    Next
                    ' The arrow points into the anchor. For a right-facing input the stub runs
                    ' from X-20 to a tip at X-4, with its base about 11.3 pixels further left;
                    ' otherwise it runs from X+20 to a tip at X+4.
                    If c.InDirSelect = BaseControl.DirType.right Then
                        AnchorStart = New PointF(c.InAnchorPos.X - 4, c.InAnchorPos.Y)
                        Graphics.DrawLine(p, New PointF(c.InAnchorPos.X - 20, c.InAnchorPos.Y), AnchorStart)
                        PathList.Clear()
                        PathList.Add(AnchorStart)
                        AnchorEnd.X = 12 * Math.Cos((180 + sAngle) / 180 * Math.PI) + AnchorStart.X
                        AnchorEnd.Y = 12 * Math.Sin((180 + sAngle) / 180 * Math.PI) + AnchorStart.Y
                        PathList.Add(AnchorEnd)
                        AnchorEnd.X = 12 * Math.Cos((180 - sAngle) / 180 * Math.PI) + AnchorStart.X
                        AnchorEnd.Y = 12 * Math.Sin((180 - sAngle) / 180 * Math.PI) + AnchorStart.Y
                        PathList.Add(AnchorEnd)

                        Using b As New SolidBrush(p.Color)
                            Graphics.FillPolygon(b, PathList.ToArray)
                        End Using
                    Else
                        AnchorStart = New PointF(c.InAnchorPos.X + 4, c.InAnchorPos.Y)
                        Graphics.DrawLine(p, New PointF(c.InAnchorPos.X + 20, c.InAnchorPos.Y), AnchorStart)
                        PathList.Clear()
                        PathList.Add(AnchorStart)
                        AnchorEnd.X = 12 * Math.Cos(sAngle / 180 * Math.PI) + AnchorStart.X
                        AnchorEnd.Y = 12 * Math.Sin(sAngle / 180 * Math.PI) + AnchorStart.Y
                        PathList.Add(AnchorEnd)
                        AnchorEnd.X = 12 * Math.Cos(-sAngle / 180 * Math.PI) + AnchorStart.X
                        AnchorEnd.Y = 12 * Math.Sin(-sAngle / 180 * Math.PI) + AnchorStart.Y
                        PathList.Add(AnchorEnd)
                        Using b As New SolidBrush(p.Color)
                            Graphics.FillPolygon(b, PathList.ToArray)
                        End Using
                    End If
                End Using
                ' All boxes share the widest label's size, so they line up in a column.
                TextSize = Graphics.MeasureString(c.InAnchorText.Item(0), c.Font)
                If c.InAnchorText.Count > 1 Then
                    For i = 1 To c.InAnchorText.Count - 1
                        Dim t = Graphics.MeasureString(c.InAnchorText.Item(i), c.Font)
                        If t.Width > TextSize.Width Then
                            TextSize = t
                        End If

                    Next
                End If
                Dim TextRect As Rectangle
                ' Labels stack upward, with row i sitting (CInt(Height) + 2) * i above the anchor:
                ' a height of 15 gives rows at Y, Y-17 and Y-34. InAnchorColor has an entry for
                ' each label because LinePaint always adds both together.
                For i = 0 To c.InAnchorText.Count - 1
                    Using p As New Pen(c.InAnchorColor(i))
                        ' A right-facing input puts the box on the left, with its right edge at
                        ' X-20 and the text right-aligned to it. Otherwise the box starts at X+20,
                        ' and the text starts 2 pixels inside it.
                        If c.InDirSelect = BaseControl.DirType.right Then
                            AnchorStart = New Point(c.InAnchorPos.X - 20, c.InAnchorPos.Y - (CInt(TextSize.Height) + 2) * i)
                            TextRect.X = CInt(AnchorStart.X - TextSize.Width)
                            TextRect.Y = CInt(AnchorStart.Y - TextSize.Height / 2 - 1)
                            TextRect.Width = CInt(TextSize.Width)
                            TextRect.Height = CInt(TextSize.Height + 2)
                            Graphics.DrawRectangle(p, TextRect)
                            sf.Alignment = StringAlignment.Far
                            sf.LineAlignment = StringAlignment.Center
                            Using TextBrush As New SolidBrush(p.Color)
                                Graphics.DrawString(c.InAnchorText(i), c.Font, TextBrush, AnchorStart, sf)
                            End Using
                        Else
                            AnchorStart = New Point(c.InAnchorPos.X + 20, c.InAnchorPos.Y - (CInt(TextSize.Height) + 2) * i)
                            TextRect.X = CInt(AnchorStart.X)
                            TextRect.Y = CInt(AnchorStart.Y - TextSize.Height / 2 - 1)
                            TextRect.Width = CInt(TextSize.Width)
                            TextRect.Height = CInt(TextSize.Height + 2)
                            Graphics.DrawRectangle(p, TextRect)
                            AnchorStart = New Point(c.InAnchorPos.X + 20 + 2, c.InAnchorPos.Y - (CInt(TextSize.Height) + 2) * i)
                            sf.Alignment = StringAlignment.Near
                            sf.LineAlignment = StringAlignment.Center
                            Using TextBrush As New SolidBrush(p.Color)
                                Graphics.DrawString(c.InAnchorText(i), c.Font, TextBrush, AnchorStart, sf)
                            End Using
                        End If
                    End Using
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If sf IsNot Nothing Then
                sf.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Draws the boxed labels recorded at c's output. Unlike the input side it draws no arrow,
    ''' because LinePaint already drew the stub there. Each label is measured alone, so boxes differ
    ''' in width, and the rows stack downward from the anchor.
    ''' </summary>
    Private Shared Sub OutAnchorTextPaint(Graphics As Graphics, c As BaseControl)
        Dim sf As New StringFormat(StringFormatFlags.NoClip)
        Dim AnchorStart As Point
        Dim TextSize As SizeF
        Try
            If c.OutAnchorText.Count > 0 Then
                For i = 0 To c.OutAnchorText.Count - 1

                    TextSize = Graphics.MeasureString(c.OutAnchorText.Item(i), c.Font)
                    Using p As New Pen(c.OutAnchorColor(i))
                        If c.OutDirSelect = BaseControl.DirType.right Then
                            AnchorStart = New Point(c.OutAnchorPos.X - 20, c.OutAnchorPos.Y + (CInt(TextSize.Height) + 2) * i)
                            Dim TextRect As Rectangle
                            ' The box's right edge lands at the stub end, X-20, and the text is
                            ' right-aligned to that point.
                            TextRect.X = CInt(AnchorStart.X - TextSize.Width - 2) + 2
                            TextRect.Y = CInt(AnchorStart.Y - TextSize.Height / 2 - 1)
                            TextRect.Width = CInt(TextSize.Width)
                            TextRect.Height = CInt(TextSize.Height + 2)
                            Graphics.DrawRectangle(p, TextRect)
                            sf.Alignment = StringAlignment.Far
                            sf.LineAlignment = StringAlignment.Center
                            Using TextBrush As New SolidBrush(p.Color)
                                Graphics.DrawString(c.OutAnchorText(i), c.Font, TextBrush, AnchorStart, sf)
                            End Using
                        Else
                            AnchorStart = New Point(c.OutAnchorPos.X + 20, c.OutAnchorPos.Y + (CInt(TextSize.Height) + 2) * i)
                            Dim TextRect As Rectangle
                            TextRect.X = AnchorStart.X
                            TextRect.Y = CInt(AnchorStart.Y - TextSize.Height / 2 - 1)
                            TextRect.Width = CInt(TextSize.Width)
                            TextRect.Height = CInt(TextSize.Height + 2)
                            Graphics.DrawRectangle(p, TextRect)
                            AnchorStart = New Point(c.OutAnchorPos.X + 20 + 2, c.OutAnchorPos.Y + (CInt(TextSize.Height) + 2) * i)
                            sf.Alignment = StringAlignment.Near
                            sf.LineAlignment = StringAlignment.Center
                            Using TextBrush As New SolidBrush(p.Color)
                                Graphics.DrawString(c.OutAnchorText(i), c.Font, TextBrush, AnchorStart, sf)
                            End Using
                        End If
                    End Using
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If sf IsNot Nothing Then
                sf.Dispose()
            End If
        End Try
    End Sub




    ''' <summary>
    ''' SFC_UserControl children are ignored. Any other added child, BaseControl or not, triggers
    ''' CheckEvent, and SFC_Init children are also registered in InitControl.
    ''' </summary>
    Private Sub SFC_Panl_ControlAdded(sender As Object, e As ControlEventArgs) Handles Me.ControlAdded
        If TypeOf e.Control Is SFC_UserControl Then
            Exit Sub
        End If
        If TypeOf e.Control Is SFC_Init Then
            InitControl.Add(CType(e.Control, SFC_Init))
        End If
        OnCheckEvent()
    End Sub
    ''' <summary>
    ''' Runs after the child has left Controls, so it can unlink the removed step from every step
    ''' still on the panel. Only BaseControl removals are handled.
    ''' </summary>
    Private Sub SFC_Panl_ControlRemoved(sender As Object, e As ControlEventArgs) Handles Me.ControlRemoved
        If TypeOf e.Control Is SFC_UserControl Then
            Exit Sub
        End If
        If TypeOf e.Control Is BaseControl Then
            If TypeOf e.Control Is SFC_Init Then
                If InitControl.Contains(CType(e.Control, SFC_Init)) Then
                    InitControl.Remove(CType(e.Control, SFC_Init))
                End If
            End If

            ' Each output anchor that does not point at a current child is cleared, which drops
            ' links into the removed step. Empty anchors are simply set to Nothing again.
            For i = 0 To Me.Controls.Count - 1
                If TypeOf Me.Controls(i) Is BaseControl Then
                    Dim t = CType(Me.Controls(i), BaseControl)
                    For j = 0 To t.MyOutAnchor.Length - 1
                        Select Case True
                            Case Is = Me.Controls.Contains(t.MyOutAnchor(j))
                                Continue For
                        End Select
                        t.MyOutAnchor(j) = Nothing
                    Next

                    ' Besides the removed step, any input source that no longer links to t from
                    ' one of its output anchors is dropped too.
                    If t.InAnchor.Count > 0 Then
                        If t.InAnchor.Contains(CType(e.Control, BaseControl)) Then
                            t.InAnchor.Remove(CType(e.Control, BaseControl))
                        End If
                        ' The removed counter keeps the index on the right item after each
                        ' removal. For [A, B, C] where B no longer links, j = 1 removes B, and j =
                        ' 2 then reads index 1, which is now C.
                        Dim removed As Integer
                        For j = 0 To t.InAnchor.Count - 1
                            If Not t.InAnchor(j - removed).MyOutAnchor.Contains(t) Then
                                t.InAnchor.Remove(t.InAnchor(j - removed))
                                removed += 1
                            End If
                        Next
                    End If
                End If
            Next
            OnCheckEvent()
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when Check passes, the application builder is configured and the SuperDog
    ''' key check returns StatusOk; it then rebuilds ControlObj. Start and Restart test only IsOK,
    ''' which holds Check's result.
    ''' </summary>
    Function Init() As Boolean
        IsOK = Check()
        If Not IsOK Then
            Return False
        End If
        Dim DefaultAppBuilder As New Kintai.App.DefaultAppBuilder
        DefaultAppBuilder.Config(Nothing) 'Kintai.App需要在此之前启动
        Dim s As DogStatus = Dog.DogCheck.CheckKey
        If s <> DogStatus.StatusOk Then
            MsgBox("SuperDog:" & s.ToString)
            Return False
        End If
        ' Check has passed, so InitControl holds exactly one entry here.
        InitControl(0).Num = 0
        ControlObj.Clear()
        ControlObj.Add(InitControl(0))
        Sort(InitControl(0))
        Return True
    End Function
    ''' <summary>
    ''' Walks the output anchors depth-first in index order, appending each newly reached step and
    ''' giving it its index as Num. Steps already in ControlObj are skipped, so loops in the chart
    ''' end. Finish and ProFinish steps are added, but their outputs are not followed. For Init
    ''' linking A then B, with A linking C, the order is Init 0, A 1, C 2, B 3.
    ''' </summary>
    Private Sub Sort(c As BaseControl)
        Select Case True
            Case c.Type = BaseControl.ControlType.Finish, c.Type = BaseControl.ControlType.ProFinish
                Exit Sub
        End Select
        For i = 0 To c.MyOutAnchor.Length - 1
            Select Case True
                Case c.MyOutAnchor(i) Is Nothing, ControlObj.Contains(c.MyOutAnchor(i))
                    Continue For
            End Select
            c.MyOutAnchor(i).Num = ControlObj.Count
            ControlObj.Add(c.MyOutAnchor(i))
            Sort(c.MyOutAnchor(i))
        Next
    End Sub

    ''' <summary>
    ''' Resets every BaseControl child to Idle, rebuilds ControlErr and marks each faulty step Err;
    ''' returns False if any rule fails. The panel is repainted in every case, so the marks and the
    ''' first message show.
    ''' </summary>
    Private Function Check() As Boolean
        Dim Res As Boolean = True
        Try
            ControlErr.Clear()
            For i = 0 To Me.Controls.Count - 1
                If TypeOf Me.Controls(i) Is BaseControl Then
                    CType(Me.Controls(i), BaseControl).State = BaseControl.StateType.Idle
                End If
            Next
            ' Exactly one SFC_Init is required. With more, each one after the first is marked Err;
            ' having none is an error of its own.
            Select Case InitControl.Count
                Case 0
                    ControlErr.Add("<" & Me.Text & ">" & "没有添加初始控件")
                    Res = False
                Case 1
                Case Else
                    For i = 1 To InitControl.Count - 1
                        InitControl(i).State = BaseControl.StateType.Err
                        ControlErr.Add("<" & InitControl(i).Text & ">" & "多余的初始控件")
                        Res = False
                    Next
            End Select
            For i = 0 To Me.Controls.Count - 1
                If TypeOf Me.Controls(i) Is BaseControl Then
                    With CType(Me.Controls(i), BaseControl)
                        Select Case .Type
                            Case BaseControl.ControlType.Init
                                ' The scan accepts the step once a set anchor is found among
                                ' indexes 0 to Length-3, and reaching index Length-2 adds the
                                ' error. The last two anchors never count: with Length 4 only
                                ' anchors 0 and 1 can satisfy it, with Length 2 the error is
                                ' always added, and with Length 1 the loop does not run.
                                For j = 0 To .MyOutAnchor.Length - 2
                                    If j = .MyOutAnchor.Length - 2 Then
                                        .State = BaseControl.StateType.Err
                                        ControlErr.Add("<" & .Text & ">" & "输出锚点没有设置链接控件")
                                        Res = False
                                    ElseIf 1 = (If(.MyOutAnchor(j) Is Nothing, 0, 1)) Then
                                        Exit For
                                    End If
                                Next
                            ' End steps need only an incoming link.
                            Case BaseControl.ControlType.Finish, BaseControl.ControlType.ProFinish
                                If .InAnchor.Count = 0 Then
                                    .State = BaseControl.StateType.Err
                                    ControlErr.Add("<" & .Text & ">" & "控件输入锚点没有任何链接")
                                    Res = False
                                End If
                            ' Every other step needs both an output link, found by the same scan
                            ' as the init step, and an incoming link.
                            Case Else
                                For j = 0 To .MyOutAnchor.Length - 2
                                    If j = .MyOutAnchor.Length - 2 Then
                                        .State = BaseControl.StateType.Err
                                        ControlErr.Add("<" & .Text & ">" & "输出锚点没有设置")
                                        Res = False
                                    ElseIf 1 = (If(.MyOutAnchor(j) Is Nothing, 0, 1)) Then
                                        Exit For
                                    End If
                                Next

                                If .InAnchor.Count = 0 Then
                                    .State = BaseControl.StateType.Err
                                    ControlErr.Add("<" & .Text & ">" & "控件输入锚点没有任何链接")
                                    Res = False
                                End If
                        End Select
                    End With
                End If
            Next
            ' The Finally block below still runs and repaints before this value is returned.
            Return Res
        Catch ex As Exception
            ' The exception text becomes an error message, so it is shown in the bar.
            ControlErr.Add(ex.ToString)
            Res = False
            Return False
        Finally
            ' Outside the designer, a call from another thread posts the repaint to the UI thread,
            ' and the repaint is skipped when the panel is not on a form. Exceptions from this are
            ' ignored.
            If Me.DesignMode Then
                Me.Refresh()
            Else
                Try
                    If Me.InvokeRequired Then
                        If Me.FindForm IsNot Nothing Then
                            Me.BeginInvoke(New SFC_Work(AddressOf Refresh))
                        End If
                    Else
                        Me.Refresh()
                    End If

                Catch ex As Exception

                End Try
            End If
        End Try

    End Function

    <ComponentModel.Browsable(True)>
    <ComponentModel.Description("忙标志")>
    <ComponentModel.Category("流程控制")>
    Public ReadOnly Property Busy As Boolean
        Get
            ' True only in Run; Wait, Err and ProStop all read as not busy.
            Return State = RunStateType.Run
        End Get
    End Property

    ''' <summary>
    ''' Resets the panel, then activates the first SFC_Init in Controls order and sets State to Run,
    ''' which starts the timer. Returns False and leaves State at Stop when no SFC_Init child
    ''' exists.
    ''' </summary>
    Private Function SetInit() As Boolean
        Dim c As SFC_Init = Nothing
        [Stop]()
        If Me.Controls.Count > 0 Then
            For i = 0 To Me.Controls.Count - 1
                If TypeOf Me.Controls(i) Is SFC_Init Then
                    c = Me.Controls(i)
                    Exit For
                End If
            Next
        End If

        If c IsNot Nothing Then
            c.State = BaseControl.StateType.Active
            State = RunStateType.Run
            Return True
        Else
            Return False
        End If
    End Function
    Sub Start()
        ' From Stop it resets every step and begins at the init step. From Wait, Err or ProStop it
        ' only sets State back to Run, so the steps keep their states and resume.
        If Not IsOK Then Exit Sub
        Select Case State
            Case RunStateType.Stop
                If Me.Controls.Count > 0 Then
                    SetInit()
                End If
            Case Else
                State = RunStateType.Run
        End Select
    End Sub
    ''' <summary>
    ''' Unlike Start, this always resets all steps and begins again at the init step, whatever the
    ''' current state.
    ''' </summary>
    Sub Restart()
        If Not IsOK Then Exit Sub
        [Stop]()
        If Me.Controls.Count > 0 Then
            SetInit()
        End If


    End Sub
    ''' <summary>
    ''' Sets every BaseControl child to Idle and clears its OutState array to default values. When
    ''' State was not already Stop, the setter calls back into this method, so the reset and the
    ''' repaint run twice.
    ''' </summary>
    Sub [Stop]()
        State = RunStateType.Stop
        ' Timer1 keeps running until its next tick sees Stop and stops it.
        If Me.Controls.Count > 0 Then
            For i = 0 To Me.Controls.Count - 1
                If TypeOf Me.Controls(i) Is BaseControl Then
                    With CType(Me.Controls(i), BaseControl)
                        .State = BaseControl.StateType.Idle
                        Array.Clear(.OutState, 0, .OutState.Length)
                    End With
                End If
            Next
        End If
        Try
            If Me.InvokeRequired Then
                If Me.FindForm IsNot Nothing Then
                    Me.BeginInvoke(New SFC_Work(AddressOf Refresh))
                End If
            Else
                Me.Refresh()
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Only Run moves to Wait; other states are left as they are.
    ''' </summary>
    Sub Wait()
        Select Case State
            Case RunStateType.Run
                State = RunStateType.Wait
        End Select
    End Sub


    ''' <summary>
    ''' Signature used to post Refresh onto the UI thread through BeginInvoke.
    ''' </summary>
    Delegate Sub SFC_Work()
    ''' <summary>
    ''' Makes one pass over ControlObj and fires each step's handler for its current state. Steps
    ''' fire in Run, and in Wait only those with WaitEnable off. SFC_Macro steps fire on Active in
    ''' any panel state. The type cases are tried in order, and the first match wins. Any exception
    ''' sets State to Err, which starts the red blink.
    ''' </summary>
    Sub Work()
        Try
            OnActive()
            If Not IsOK Then Exit Sub
            If ControlObj.Count > 0 Then
                For i = 0 To ControlObj.Count - 1
                    Select Case True
                        ' SFC_TransmActTran steps react to Active, TransmUp and TransmDown.
                        ' SFC_TransmAction steps below react only to Active and TransmUp, and
                        ' plain BaseControl steps only to Active.
                        Case Is = TypeOf ControlObj(i) Is SFC_TransmActTran
                            With CType(ControlObj(i), SFC_TransmActTran)
                                Select Case .State
                                    Case BaseControl.StateType.Active
                                        If State = RunStateType.Run OrElse (State = RunStateType.Wait AndAlso Not .WaitEnable) Then
                                            .OnActive()
                                        End If
                                    Case BaseControl.StateType.TransmUp
                                        If State = RunStateType.Run OrElse (State = RunStateType.Wait AndAlso Not .WaitEnable) Then
                                            .OnActionUp()
                                        End If

                                    Case BaseControl.StateType.TransmDown
                                        If State = RunStateType.Run OrElse (State = RunStateType.Wait AndAlso Not .WaitEnable) Then
                                            .OnActionDown()
                                        End If
                                End Select
                            End With
                        Case Is = TypeOf ControlObj(i) Is SFC_TransmAction
                            With CType(ControlObj(i), SFC_TransmAction)
                                Select Case .State
                                    Case BaseControl.StateType.Active
                                        If State = RunStateType.Run OrElse (State = RunStateType.Wait AndAlso Not .WaitEnable) Then
                                            .OnActive()
                                        End If
                                    Case BaseControl.StateType.TransmUp
                                        If State = RunStateType.Run OrElse (State = RunStateType.Wait AndAlso Not .WaitEnable) Then
                                            .OnActionUp()
                                        End If


                                End Select
                            End With
                        Case Is = TypeOf ControlObj(i) Is SFC_Macro
                            With CType(ControlObj(i), SFC_Macro)
                                Select Case .State
                                    Case BaseControl.StateType.Active
                                        .OnActive()
                                End Select
                            End With
                        Case Is = TypeOf ControlObj(i) Is BaseControl
                            With CType(ControlObj(i), BaseControl)
                                Select Case .State
                                    Case BaseControl.StateType.Active
                                        If State = RunStateType.Run OrElse (State = RunStateType.Wait AndAlso Not .WaitEnable) Then
                                            .OnActive()
                                        End If

                                End Select
                            End With
                    End Select
                Next
            End If
        Catch ex As Exception
            State = RunStateType.Err
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Skipped while the panel is hidden or zero-sized, so nothing repaints and the blink phase
    ''' does not advance; the stop check below still runs.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        Try
            If Me.Visible AndAlso Me.Width > 0 AndAlso Me.Height > 0 Then
                Select Case State
                    Case RunStateType.Wait, RunStateType.Err
                        ' Only Wait and Err toggle the bar color on each 500 ms tick. Every other
                        ' state forces it off.
                        StateColorCheck = Not StateColorCheck
                    Case Else
                        StateColorCheck = False
                End Select
                ' When the tick is off the UI thread and the panel is on a form, the repaint is
                ' posted through BeginInvoke.
                If Me.InvokeRequired Then
                    If Me.FindForm IsNot Nothing Then
                        Me.BeginInvoke(New SFC_Work(AddressOf Refresh))
                    End If
                Else
                    Me.Refresh()
                End If
            End If
        Catch ex As Exception

        End Try

        ' The timer stops itself on the first tick that finds Stop, after that tick's repaint, so
        ' the final Stop bar is drawn.
        Select Case State
            Case RunStateType.Stop
                Timer1.Stop()
        End Select

    End Sub
End Class
