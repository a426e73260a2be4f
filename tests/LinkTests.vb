''' <summary>
''' Checks the link rules that the steps' output-anchor properties keep. Setting an anchor mirrors
''' the source in the target's InAnchor list, and reassigning it moves that entry. Links to the step
''' itself or to an initial step are refused. An end step replaces all other outputs and then blocks
''' new ones. Transmission targets push out plain targets and refuse new plain ones beside them. Two
''' tests use a panel: one removes a step, and the other drives the designer drag behaviour through
''' the panel's OutControl and InControl.
''' </summary>
Public Class LinkTests
    <Fact>
    Public Sub Link_IsMirroredInTheTargetsInAnchor_AndUnlinkingRemovesIt()
        Dim a = Make(Of SFC_Action)("A"), b = Make(Of SFC_Action)("B")
        a.OutAnchor3 = b
        Assert.Same(b, a.OutAnchor3)
        Assert.Equal({a}, b.InAnchor.ToArray())
        a.OutAnchor3 = Nothing
        Assert.Null(a.OutAnchor3)
        Assert.Empty(b.InAnchor)
        Dim c = Make(Of SFC_Action)("C")
        a.OutAnchor = b
        ' Reassigning the same anchor unlinks the old target first, so b's InAnchor empties and
        ' only c lists a.
        a.OutAnchor = c
        Assert.Empty(b.InAnchor)
        Assert.Equal({a}, c.InAnchor.ToArray())
    End Sub

    <Fact>
    Public Sub Link_ToItselfOrToAnInitialStep_IsRefused()
        Dim a = Make(Of SFC_Action)("A"), i = Make(Of SFC_Init)("I")
        a.OutAnchor = a
        a.OutAnchor1 = i
        ' GetOutAnchorCount counts the anchors that are set, and zero shows that both links were
        ' dropped. a's own InAnchor also stays empty, so the self link left no mirror entry.
        Assert.Equal(0, a.GetOutAnchorCount())
        Assert.Empty(a.InAnchor)
    End Sub

    <Fact>
    Public Sub EndStep_BecomesTheOnlyOutput_AndBlocksFurtherLinks()
        Dim a = Make(Of SFC_Action)("A"), b = Make(Of SFC_Action)("B"), c = Make(Of SFC_Action)("C")
        Dim f = Make(Of SFC_Finish)("F"), pf = Make(Of SFC_ProFinish)("PF"), ta = Make(Of SFC_TransmAction)("TA")
        a.OutAnchor = b
        a.OutAnchor1 = c
        ' Linking to a Finish step clears b and c from a's other anchors and from their InAnchor
        ' lists. F in OutAnchor2 is left as the single output.
        a.OutAnchor2 = f
        Assert.Same(f, a.OutAnchor2)
        Assert.Equal(1, a.GetOutAnchorCount())
        Assert.Empty(b.InAnchor)
        Assert.Empty(c.InAnchor)
        ' While an end step is linked, any further link is refused: a plain step, another end step
        ' or a transmission step. The count stays 1 and pf gets no InAnchor entry.
        a.OutAnchor = b
        a.OutAnchor3 = pf
        a.OutAnchor4 = ta
        Assert.Equal(1, a.GetOutAnchorCount())
        Assert.Empty(pf.InAnchor)
    End Sub

    <Fact>
    Public Sub TransmTargets_PushOutPlainOnes_AndAPlainTargetIsRefusedBesideThem()
        Dim a = Make(Of SFC_Action)("A"), b = Make(Of SFC_Action)("B"), c = Make(Of SFC_Action)("C")
        Dim ta = Make(Of SFC_TransmAction)("TA"), tat = Make(Of SFC_TransmActTran)("TAT")
        a.OutAnchor = b
        a.OutAnchor1 = ta
        Assert.Null(a.OutAnchor)
        Assert.Empty(b.InAnchor)
        ' Setting the same TransmAction again adds no second InAnchor entry. A TransmActTran then
        ' joins beside it without disturbing OutAnchor1.
        a.OutAnchor1 = ta
        Assert.Equal(1, ta.InAnchor.Count)
        a.OutAnchor2 = tat
        Assert.Same(ta, a.OutAnchor1)
        ' Once transmission targets are present, a plain Action is refused. OutAnchor3 stays
        ' Nothing and c does not list a.
        a.OutAnchor3 = c
        Assert.Null(a.OutAnchor3)
        Assert.Empty(c.InAnchor)
    End Sub

    <Fact>
    Public Sub RemovingAStepFromThePanel_ClearsEveryLinkToIt()
        Dim a = Make(Of SFC_Action)("A"), b = Make(Of SFC_Action)("B"), c = Make(Of SFC_Action)("C")
        a.OutAnchor = b
        ' Removing b must clear three links at once: c's stop link to b, a's OutAnchor to b, and
        ' b's own link to c. Clearing the last one is why c's InAnchor ends up empty.
        CType(c, SFC_Base).StopExAnchor = b
        b.OutAnchor = c
        Dim p = Panel(a, b, c)
        p.Controls.Remove(b)
        Assert.Null(a.OutAnchor)
        Assert.Null(CType(c, SFC_Base).StopExAnchor)
        Assert.Empty(c.InAnchor)
    End Sub

    ''' <summary>
    ''' Mono's Behavior is not implemented (its constructor and members throw), so the designer's
    ''' BaseBehavior is made without running the base constructor, and the base OnMouseUp that it
    ''' calls last throws after the link is edited.
    ''' </summary>
    <Fact>
    Public Sub DesignerDrag_LinksOrUnlinksWithTheLeftButton_SetsTheStopLinkWithTheRight_AndReportsTheSourcesChange()
        Dim a = Make(Of SFC_Action)("A"), b = Make(Of SFC_Action)("B")
        Dim p = Panel(a, b)
        Dim type = GetType(BaseGlyph).GetNestedType("BaseBehavior", Reflection.BindingFlags.NonPublic)
        Dim behavior As Design.Behavior.Behavior = Runtime.Serialization.FormatterServices.GetUninitializedObject(type)
        ' The private control field gets b, the same step that each round sets as the panel's
        ' InControl.
        type.GetField("control", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(behavior, b)
        Dim reported As New List(Of Object)
        For Each name In {"OutAnchor", "StopExAnchor"}
            ' AddValueChanged records the sender each time the behaviour reports a change to a's
            ' OutAnchor or StopExAnchor. Three releases should give three reports, all from a.
            ComponentModel.TypeDescriptor.GetProperties(a)(name).AddValueChanged(a, Sub(sender, e) reported.Add(sender))
        Next
        ' The first left release links a to b and the second unlinks it. The right release sets
        ' a's stop link to b. Every release must clear the panel's OutControl and InControl.
        For Each button In {MouseButtons.Left, MouseButtons.Left, MouseButtons.Right}
            p.OutControl = a
            p.InControl = b
            Try
                behavior.OnMouseUp(Nothing, button)
            Catch ex As NotImplementedException
            End Try
            Assert.Null(p.OutControl)
            Assert.Null(p.InControl)
            ' After a left release, a's OutAnchor and b's InAnchor must agree: either both are set
            ' or both are empty.
            If button = MouseButtons.Left Then Assert.Equal(a.OutAnchor Is Nothing, b.InAnchor.Count = 0)
        Next
        Assert.Null(a.OutAnchor)
        Assert.Same(b, CType(a, SFC_Base).StopExAnchor)
        Assert.Equal({a, a, a}, reported.ToArray())
    End Sub
End Class
