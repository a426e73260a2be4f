Imports SFC_Control.SFC_Base
Imports RunState = SFC_Control.SFC_Panle.RunStateType

Public Class StepFlowTests
    <Fact>
    Public Sub Steps_HandOnThroughEachKindOfStep()
        Dim i = Make(Of SFC_Init)("I"), at = Make(Of SFC_ActionTransm)("AT"), ta = Make(Of SFC_TransmAction)("TA")
        Dim tat = Make(Of SFC_TransmActTran)("TAT"), a = Make(Of SFC_Action)("A"), pf = Make(Of SFC_ProFinish)("PF")
        i.OutAnchor = at
        at.OutAnchor = ta
        ta.OutAnchor = tat
        tat.OutAnchor = a
        a.OutAnchor = pf
        Dim events As New List(Of String)
        AddHandler ta.ActionUp, Sub() events.Add("TA up")
        AddHandler tat.ActionUp, Sub() events.Add("TAT up")
        AddHandler tat.ActionDown, Sub() events.Add("TAT down")
        Dim p = Panel(i, at, ta, tat, a, pf)
        Ready(p)
        p.Start()
        p.Work()
        Assert.Equal(StateType.Complete, i.State)
        Assert.Equal(StateType.Active, at.State)
        p.Work()
        Assert.Equal(StateType.Active, at.State)
        at.OnTransmDownComplete()
        Assert.Equal(StateType.Idle, i.State)
        Assert.Equal(StateType.Idle, i.OutState(0))
        Assert.Equal(StateType.Complete, at.OutState(0))
        ' While TA waits, it raises ActionUp on each Work, so two calls give two events.
        p.Work()
        p.Work()
        Assert.Equal({"TA up", "TA up"}, events.ToArray())
        ' Completing TA's up phase sets AT to Idle and activates TAT.
        ta.OnTransmUpComplete()
        Assert.Equal(StateType.Idle, at.State)
        Assert.Equal(StateType.Active, tat.State)
        ' TAT's first Work raises ActionUp and enters TransmUp. OnTransmUpComplete raises
        ' ActionDown at once, and the following Work raises it again, which gives the two down
        ' events.
        p.Work()
        Assert.Equal(StateType.TransmUp, tat.State)
        tat.OnTransmUpComplete()
        Assert.Equal(StateType.TransmDown, tat.State)
        p.Work()
        Assert.Equal({"TA up", "TA up", "TAT up", "TAT down", "TAT down"}, events.ToArray())
        tat.OnTransmDownComplete()
        ' After TAT's down phase, one Work carries the chain through A to PF. PF sets A back to
        ' Idle and leaves the panel in ProStop.
        p.Work()
        Assert.Equal(StateType.Complete, pf.State)
        Assert.Equal(StateType.Idle, a.State)
        Assert.Equal(RunState.ProStop, p.State)
    End Sub

    <Fact>
    Public Sub Merge_WaitsForAllInputs_ALowerTargetFiresAtOnce_AHigherOneWaitsForACycle()
        Dim i = Make(Of SFC_Init)("I"), a1 = Make(Of SFC_ActionTransm)("A1"), a2 = Make(Of SFC_ActionTransm)("A2")
        Dim m = Make(Of SFC_TransmAction)("M"), f = Make(Of SFC_Finish)("F")
        i.OutAnchor = a1
        i.OutAnchor1 = a2
        a1.OutAnchor = m
        a2.OutAnchor = m
        m.OutAnchor = f
        Dim ups As Integer
        AddHandler m.ActionUp, Sub() ups += 1
        Dim p = Panel(i, a1, a2, m, f)
        Ready(p)
        ' Depth-first numbering reaches M through A1 before A2, so M's Num lies between theirs.
        Assert.True(a1.Num < m.Num AndAlso m.Num < a2.Num)
        p.Start()
        p.Work()
        ' With only A1 done, M is Active but raises no ActionUp, because it waits for all of its
        ' inputs.
        a1.OnTransmDownComplete()
        Assert.Equal(StateType.Active, m.State)
        Assert.Equal(0, ups)
        ' Another Work call does not fire M while A2 is still open.
        p.Work()
        Assert.Equal(StateType.Active, m.State)
        Assert.Equal(0, ups)
        ' M is numbered below A2, so A2's completion fires M in the same pass: M moves to TransmUp
        ' and raises ActionUp once, with no further Work call.
        a2.OnTransmDownComplete()
        Assert.Equal(StateType.TransmUp, m.State)
        Assert.Equal(1, ups)
    End Sub

    <Fact>
    Public Sub Wait_HoldsStepsWithWaitEnable_AndLetsTheOthersGoOn()
        Dim i = Make(Of SFC_Init)("I"), a = Make(Of SFC_Action)("A"), f = Make(Of SFC_Finish)("F")
        i.OutAnchor = a
        a.OutAnchor = f
        i.WaitEnable = False
        Dim p = Panel(i, a, f)
        Ready(p)
        p.Start()
        p.Wait()
        p.Work()
        Assert.Equal(StateType.Complete, i.State)
        Assert.Equal(StateType.Active, a.State)
        ' After Start resumes the run, one Work carries A to F, and the run ends in Stop.
        p.Start()
        p.Work()
        Assert.Equal(RunState.Stop, p.State)
    End Sub

    <Fact>
    Public Sub AnExceptionInAStep_SwitchesThePanelToErr()
        Dim i = Make(Of SFC_Init)("I"), a = Make(Of SFC_Action)("A"), f = Make(Of SFC_Finish)("F")
        i.OutAnchor = a
        a.OutAnchor = f
        ' An exception thrown by a step's Active handler must not escape Work. It is caught and
        ' switches the panel to Err.
        AddHandler a.Active, Sub() Throw New InvalidOperationException()
        Dim p = Panel(i, a, f)
        Ready(p)
        p.Start()
        p.Work()
        Assert.Equal(RunState.Err, p.State)
    End Sub

    <Fact>
    Public Sub EndSteps_FinishEndsTheRun_ProFinishLeavesTheChartInProStop()
        Dim i = Make(Of SFC_Init)("I"), a = Make(Of SFC_Action)("A"), f = Make(Of SFC_Finish)("F")
        i.OutAnchor = a
        a.OutAnchor = f
        Dim p = Panel(i, a, f)
        Dim stops As Integer
        AddHandler p.StopEvent, Sub() stops += 1
        Ready(p)
        p.Start()
        ' One Work runs I, A and F in turn. F stops the panel, raises StopEvent once and sets
        ' every step and link back to Idle.
        p.Work()
        Assert.Equal(RunState.Stop, p.State)
        Assert.Equal(1, stops)
        Assert.All({i, a, f}, Sub(s) Assert.Equal(StateType.Idle, s.State))
        Assert.All(a.OutState, Sub(s) Assert.Equal(StateType.Idle, s))

        Dim pf = Make(Of SFC_ProFinish)("PF")
        ' F is swapped for a ProFinish step, and Ready runs again so that the numbering and
        ' ControlObj are rebuilt for the new chart.
        p.Controls.Remove(f)
        a.OutAnchor = pf
        p.Controls.Add(pf)
        Ready(p)
        p.Start()
        p.Work()
        ' ProFinish leaves itself Complete, sets A and A's link to it back to Idle, and raises
        ' StopEvent a second time.
        Assert.Equal(RunState.ProStop, p.State)
        Assert.Equal(2, stops)
        Assert.Equal(StateType.Complete, pf.State)
        Assert.Equal(StateType.Idle, a.State)
        Assert.Equal(StateType.Idle, a.OutState(0))
    End Sub

    <Fact>
    Public Sub ForcedStop_HandsOnToTheStopLinkOnly()
        Dim i = Make(Of SFC_Init)("I"), at = Make(Of SFC_ActionTransm)("AT"), b = Make(Of SFC_Action)("B")
        Dim c = Make(Of SFC_Action)("C"), f = Make(Of SFC_Finish)("F")
        i.OutAnchor = at
        at.OutAnchor = b
        at.StopExAnchor = c
        b.OutAnchor = f
        c.OutAnchor = f
        Dim p = Panel(i, at, b, c, f)
        Ready(p)
        p.Start()
        p.Work()
        ' OnStopEx on the Active AT completes it and follows only StopExAnchor. C becomes Active
        ' and OutState(10), the stop link's entry, becomes Complete, while B and the plain link at
        ' index 0 stay Idle.
        at.OnStopEx()
        Assert.Equal(StateType.Complete, at.State)
        Assert.Equal(StateType.Active, c.State)
        Assert.Equal(StateType.Complete, at.OutState(10))
        Assert.Equal(StateType.Idle, b.State)
        Assert.Equal(StateType.Idle, at.OutState(0))
    End Sub

    <Fact>
    Public Sub ForcedStop_WithNoStopLink_LeavesEveryKindOfStepAsItIs()
        ' For each step kind, OnStopEx with no stop link leaves the step in its current state. It
        ' also leaves the preceding step's Complete state untouched.
        For Each s As SFC_Base In {Make(Of SFC_Action)("A"), Make(Of SFC_ActionTransm)("AT"), Make(Of SFC_TransmAction)("TA"), Make(Of SFC_TransmActTran)("TAT"), Make(Of SFC_Init)("I")}
            Dim before = Make(Of SFC_Action)("Before")
            before.OutAnchor = s
            before.State = StateType.Complete
            s.State = StateType.TransmUp
            s.OnStopEx()
            Assert.Equal(StateType.TransmUp, s.State)
            Assert.Equal(StateType.Complete, before.State)
        Next
    End Sub

    <Fact>
    Public Sub ForcedStop_OnTransmActTran_HandsOnOnce()
        Dim tat = Make(Of SFC_TransmActTran)("TAT"), c = Make(Of SFC_Action)("C")
        Dim actives As Integer
        AddHandler c.Active, Sub() actives += 1
        CType(tat, SFC_Base).StopExAnchor = c
        ' C is given a lower Num than TAT. OnStopEx must still raise C's Active exactly once.
        tat.Num = 2
        c.Num = 1
        tat.OnStopEx()
        Assert.Equal(1, actives)
    End Sub

    ''' <summary>
    ''' A macro step M whose nested chart is I2 → A2 → (second) → PF2, readied and started.
    ''' </summary>
    Private Function Macro(second As SFC_Base, ByRef outer As SFC_Panle, ByRef after As SFC_ActionTransm) As SFC_Macro
        Dim i2 = Make(Of SFC_Init)("I2"), a2 = Make(Of SFC_Action)("A2"), pf2 = Make(Of SFC_ProFinish)("PF2")
        i2.OutAnchor = a2
        a2.OutAnchor = second
        second.OutAnchor = pf2
        Dim u As New SFC_UserControl()
        u.SfC_Panl1.Controls.AddRange({i2, a2, second, pf2})
        ' The nested panel is readied and started before it is attached, so the macro step drives
        ' a chart that is already running.
        Ready(u.SfC_Panl1)
        u.SfC_Panl1.Start()

        Dim i = Make(Of SFC_Init)("I"), m = Make(Of SFC_Macro)("M"), f = Make(Of SFC_Finish)("F")
        after = Make(Of SFC_ActionTransm)("After")
        ' MacroPanl holds the user control whose SfC_Panl1 is the nested chart.
        m.MacroPanl = u
        i.OutAnchor = m
        m.OutAnchor = after
        after.OutAnchor = f
        outer = Panel(i, m, after, f)
        Ready(outer)
        outer.Start()
        Return m
    End Function

    <Fact>
    Public Sub Macro_DrivesItsNestedChart_AndCompletesWhenItReachesProStop()
        Dim outer As SFC_Panle = Nothing, after As SFC_ActionTransm = Nothing
        Dim m = Macro(Make(Of SFC_Action)("B2"), outer, after)
        ' The first outer Work activates M, and the nested chart runs straight through to PF2 and
        ' reaches ProStop while M stays Active.
        outer.Work()
        Assert.Equal(RunState.ProStop, m.MacroPanl.SfC_Panl1.State)
        Assert.Equal(StateType.Active, m.State)
        ' The next outer Work sees the nested ProStop. It completes M, activates After and leaves
        ' the nested panel in Stop.
        outer.Work()
        Assert.Equal(StateType.Complete, m.State)
        Assert.Equal(StateType.Active, after.State)
        Assert.Equal(RunState.Stop, m.MacroPanl.SfC_Panl1.State)
    End Sub

    <Fact>
    Public Sub Macro_FollowsTheOuterWait_AndCompletesAtOnceWithNoNestedChart()
        Dim outer As SFC_Panle = Nothing, after As SFC_ActionTransm = Nothing
        Dim hold = Make(Of SFC_ActionTransm)("Hold")
        Dim m = Macro(hold, outer, after)
        Dim nested = m.MacroPanl.SfC_Panl1
        ' Hold waits inside the nested chart, so M stays Active after two outer Work calls.
        outer.Work()
        outer.Work()
        Assert.Equal(StateType.Active, m.State)
        ' The outer Wait reaches the nested panel on the next Work, and the outer Start likewise
        ' resumes it on the following Work.
        outer.Wait()
        outer.Work()
        Assert.Equal(RunState.Wait, nested.State)
        outer.Start()
        outer.Work()
        Assert.Equal(RunState.Run, nested.State)
        ' Once Hold completes, two Work calls are needed: the first lets the nested chart reach
        ' ProStop, and the second lets M see it and complete.
        hold.OnTransmDownComplete()
        outer.Work()
        outer.Work()
        Assert.Equal(StateType.Complete, m.State)

        ' A macro step with no MacroPanl completes as soon as it is activated.
        Dim bare = Make(Of SFC_Macro)("Bare")
        bare.OnActive()
        Assert.Equal(StateType.Complete, bare.State)
    End Sub

    <Fact>
    Public Sub Macro_DoubleClickShowsTheNestedChart_AgainAfterTheWindowIsClosed()
        Dim outer As SFC_Panle = Nothing, after As SFC_ActionTransm = Nothing
        Dim m = Macro(Make(Of SFC_Action)("B2"), outer, after)
        For n = 1 To 2
            ' A left press followed by a double click at the same point opens MacroForm with the
            ' nested user control as its child. Closing the form detaches the control, and the
            ' second pass checks that the window opens again.
            Raise(m, "OnMouseDown", Mouse(MouseButtons.Left, New Point(50, 30)))
            Raise(m, "OnMouseDoubleClick", Mouse(MouseButtons.Left, New Point(50, 30), 2))
            Assert.True(m.MacroForm.Visible)
            Assert.Same(m.MacroForm, m.MacroPanl.Parent)
            m.MacroForm.Close()
            Assert.Null(m.MacroPanl.Parent)
        Next
    End Sub
End Class
