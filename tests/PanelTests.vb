Imports SFC_Control.SFC_Base
Imports RunState = SFC_Control.SFC_Panle.RunStateType

Public Class PanelTests
    <Fact>
    Public Sub Init_RefusesAChartThatFailsTheCheck()
        Dim i = Make(Of SFC_Init)("I"), a = Make(Of SFC_Action)("A")
        ' i links to a, but a has no output. The check therefore fails on a alone with one
        ' message, and Init marks a with the Err state.
        i.OutAnchor = a
        Dim p = Panel(i, a)
        Assert.False(p.Init())
        Assert.False(p.IsOK)
        Assert.Equal({"<A>输出锚点没有设置"}, p.ControlErr.ToArray())
        Assert.Equal(StateType.Err, a.State)
    End Sub

    <Fact>
    Public Sub Check_GivesEachErrorText_AndClearsOldMarksOnceTheChartIsMended()
        Dim a = Make(Of SFC_Action)("A")
        Dim p = Panel(a)
        ' Each message names the panel or the step inside angle brackets. With no initial step,
        ' the panel's own message comes first, followed by a's output-anchor and input-anchor
        ' messages.
        Assert.False(Ready(p))
        Assert.Equal({"<P>没有添加初始控件", "<A>输出锚点没有设置", "<A>控件输入锚点没有任何链接"}, p.ControlErr.ToArray())

        Dim i1 = Make(Of SFC_Init)("I1"), i2 = Make(Of SFC_Init)("I2"), f = Make(Of SFC_Finish)("F")
        p = Panel(i1, i2, f)
        Assert.False(Ready(p))
        ' The extra initial step is reported before the per-step messages and is marked Err. F
        ' gets only an input message, so an end step is not asked for an output.
        Assert.Equal({"<I2>多余的初始控件", "<I1>输出锚点没有设置链接控件", "<I2>输出锚点没有设置链接控件", "<F>控件输入锚点没有任何链接"}, p.ControlErr.ToArray())
        Assert.Equal(StateType.Err, i2.State)
        Assert.Equal(StateType.Err, f.State)

        p.Controls.Remove(i2)
        i1.OutAnchor = f
        ' After I2 is removed and I1 is linked to F, the check passes. ControlErr is emptied and
        ' F's earlier Err mark goes back to Idle.
        Assert.True(Ready(p))
        Assert.Empty(p.ControlErr)
        Assert.Equal(StateType.Idle, f.State)
    End Sub

    <Fact>
    Public Sub LicenceKey_IsRefusedWithNoKey()
        ' With no key attached, CheckKey returns a status other than StatusOk.
        Assert.NotEqual(SuperDog.DogStatus.StatusOk, Dog.DogCheck.CheckKey())
    End Sub

    <Fact>
    Public Sub Numbering_IsDepthFirstFromTheInitialStep()
        Dim i = Make(Of SFC_Init)("I"), a = Make(Of SFC_Action)("A"), b = Make(Of SFC_Action)("B"), c = Make(Of SFC_Action)("C")
        Dim f = Make(Of SFC_Finish)("F"), x = Make(Of SFC_Action)("X"), u = Make(Of SFC_Action)("U"), w = Make(Of SFC_Action)("W")
        i.OutAnchor = a
        a.OutAnchor = b
        a.OutAnchor1 = c
        b.OutAnchor = a
        c.OutAnchor = f
        f.OutAnchor = x
        x.OutAnchor = f
        u.OutAnchor = w
        w.OutAnchor = u
        ' Controls are added in reverse order, so the numbering cannot simply follow the Controls
        ' collection.
        Dim p = Panel(u, w, x, f, c, b, a, i)
        Assert.True(Ready(p))
        ' Numbering goes depth first from I: I, A, then A's first output B (its link back to A is
        ' not followed again), then C and F. The order is I=0, A=1, B=2, C=3, F=4. X, which only F
        ' links to, and the U–W loop that nothing reaches both keep Num -1.
        Assert.Equal(New SFC_Base() {i, a, b, c, f}, p.ControlObj.ToArray())
        For n = 0 To p.ControlObj.Count - 1
            Assert.Equal(n, p.ControlObj(n).Num)
        Next
        Assert.Equal(-1, x.Num)
        Assert.Equal(-1, u.Num)
    End Sub

    ''' <summary>
    ''' Init → AT (waits for its completion) → F.
    ''' </summary>
    Private Function Held(ByRef at As SFC_ActionTransm) As SFC_Panle
        Dim i = Make(Of SFC_Init)("I"), f = Make(Of SFC_Finish)("F")
        at = Make(Of SFC_ActionTransm)("AT")
        i.OutAnchor = at
        at.OutAnchor = f
        Return Panel(i, at, f)
    End Function

    <Fact>
    Public Sub RunControl_StartWaitResumeStop()
        Dim at As SFC_ActionTransm = Nothing
        Dim p = Held(at)
        Dim changes As New List(Of RunState)
        AddHandler p.StateChange, Sub(s, st) changes.Add(st)
        Assert.True(Ready(p))
        p.Start()
        ' Start sets Busy and activates the initial step. One Work call moves the run on to AT,
        ' which stays Active while it waits for its completion.
        Assert.True(p.Busy)
        Assert.Equal(StateType.Active, p.InitControl(0).State)
        p.Work()
        Assert.Equal(StateType.Active, at.State)
        ' Wait clears Busy. Start from Wait resumes the run without resetting AT, which stays
        ' Active.
        p.Wait()
        Assert.False(p.Busy)
        p.Start()
        Assert.Equal(RunState.Run, p.State)
        Assert.Equal(StateType.Active, at.State)
        ' Stop returns AT and the initial step's OutState entries to Idle. StateChange fires once
        ' per transition, four times in all.
        p.Stop()
        Assert.Equal(StateType.Idle, at.State)
        Assert.All(p.InitControl(0).OutState, Sub(s) Assert.Equal(StateType.Idle, s))
        Assert.Equal({RunState.Run, RunState.Wait, RunState.Run, RunState.Stop}, changes.ToArray())
    End Sub

    <Fact>
    Public Sub RunControl_NothingStartsUnchecked_WaitOnlyFromRun_ResumeFromErr_RestartResets()
        Dim at As SFC_ActionTransm = Nothing
        Dim p = Held(at)
        ' Before Ready sets IsOK, Start leaves the panel in Stop, and Wait from Stop changes
        ' nothing.
        p.Start()
        Assert.Equal(RunState.Stop, p.State)
        Assert.True(Ready(p))
        p.Wait()
        Assert.Equal(RunState.Stop, p.State)
        p.Start()
        p.Work()
        ' Start also resumes from Err and keeps AT Active. Restart from Wait instead resets AT to
        ' Idle and activates the initial step again, with the panel in Run.
        p.State = RunState.Err
        p.Start()
        Assert.Equal(RunState.Run, p.State)
        Assert.Equal(StateType.Active, at.State)
        p.Wait()
        p.Restart()
        Assert.Equal(RunState.Run, p.State)
        Assert.Equal(StateType.Idle, at.State)
        Assert.Equal(StateType.Active, p.InitControl(0).State)
    End Sub

    <Fact>
    Public Sub HeaderBar_ColourFollowsTheRunState()
        Dim at As SFC_ActionTransm = Nothing
        Dim p = Held(at)
        ' The header pixel at (2,2) is compared with fixed colours: dark grey while stopped and
        ' green while running.
        p.BackColor = Color.FromArgb(240, 240, 240)
        Assert.Equal(Color.FromArgb(15, 15, 15).ToArgb(), Pixel(p, 2, 2).ToArgb())
        Ready(p)
        p.Start()
        Assert.Equal(Color.Green.ToArgb(), Pixel(p, 2, 2).ToArgb())
        p.Wait()
        ' The bar is still green right after Wait, and only the next Timer1_Tick turns it dark
        ' grey. Err then draws red and ProStop sky blue as soon as State is set.
        Assert.Equal(Color.Green.ToArgb(), Pixel(p, 2, 2).ToArgb())
        Raise(p, "Timer1_Tick", Nothing, EventArgs.Empty)
        Assert.Equal(Color.FromArgb(15, 15, 15).ToArgb(), Pixel(p, 2, 2).ToArgb())
        p.State = RunState.Err
        Assert.Equal(Color.Red.ToArgb(), Pixel(p, 2, 2).ToArgb())
        p.State = RunState.ProStop
        Assert.Equal(Color.SkyBlue.ToArgb(), Pixel(p, 2, 2).ToArgb())
    End Sub
End Class
