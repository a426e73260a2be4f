Imports SFC_Control.SFC_Base

Public Class ViewTests
    ''' <summary>
    ''' A pixel counts as line or text colour when every channel is below 90.
    ''' </summary>
    Private Shared Function Dark(c As Color) As Boolean
        Return c.R < 90 AndAlso c.G < 90 AndAlso c.B < 90
    End Function

    <Fact>
    Public Sub Drawing_ElbowsDownward_LabelledStubsForLongUpwardLinks_ThickGreenWhenComplete()
        Dim a = Make(Of SFC_Action)("A"), b = Make(Of SFC_Action)("B")
        Dim p = Panel(a, b)
        ' A sits above B in the same column, so A→B is drawn downward: it is dark at (100,200) and
        ' leaves (100,30) above A clear.
        a.Location = New Point(50, 50)
        b.Location = New Point(50, 300)
        a.OutAnchor = b
        ' B→A runs a long way upward, so it is drawn as labelled stubs instead of a full line. B's
        ' output stub is labelled A, and A's input stub is labelled B.
        b.OutAnchor = a
        Assert.True(Dark(Pixel(p, 100, 200)))
        Assert.False(Dark(Pixel(p, 100, 30)))
        Assert.Equal({"A"}, b.OutAnchorText.ToArray())
        Assert.Equal({"B"}, a.InAnchorText.ToArray())
        ' Setting LineSelect to Left also sets InDirSelect. The stub at (112,354) then moves to
        ' the left side at (88,354).
        Assert.True(Dark(Pixel(p, 112, 354)))
        b.LineSelect = LineType.Left
        Assert.Equal(LineType.Left, b.InDirSelect)
        Assert.True(Dark(Pixel(p, 88, 354)))
        Assert.False(Dark(Pixel(p, 112, 354)))

        Dim before = Pixel(p, 102, 200)
        ' Setting the first OutState to Complete redraws A→B thicker and in green. At x 102, just
        ' beside the thin line, the pixel changes and its green exceeds its red by more than 30.
        a.OutState(0) = StateType.Complete
        Dim after = Pixel(p, 102, 200)
        Assert.NotEqual(before, after)
        Assert.True(after.G > after.R + 30)
    End Sub

    <Fact>
    Public Sub Drawing_ShortUpwardLinksAsZRoutes_AndStepColoursByState()
        Dim c = Make(Of SFC_Action)("C"), d = Make(Of SFC_Action)("D")
        Dim p = Panel(c, d)
        c.Location = New Point(300, 100)
        d.Location = New Point(450, 140)
        ' For this short offset the link is drawn as a Z-shaped route through (425,149), and no
        ' stub text is made.
        c.OutAnchor = d
        Assert.True(Dark(Pixel(p, 425, 149)))
        Assert.Empty(c.OutAnchorText)

        ' The pixel at (0,30) on the step's edge shows the state colour: black at first, red for
        ' Err and green for Active. Blue violet for a selected step takes precedence over Active.
        Assert.Equal(Color.Black.ToArgb(), Pixel(c, 0, 30).ToArgb())
        c.State = StateType.Err
        Assert.Equal(Color.Red.ToArgb(), Pixel(c, 0, 30).ToArgb())
        c.State = StateType.Active
        Assert.Equal(Color.Green.ToArgb(), Pixel(c, 0, 30).ToArgb())
        c.IsSelect = True
        Assert.Equal(Color.BlueViolet.ToArgb(), Pixel(c, 0, 30).ToArgb())
    End Sub

    <Fact>
    Public Sub Drawing_MiddleAndBottomAlignedTextStaysInsideTheBody()
        For Each align In {ContentAlignment.MiddleLeft, ContentAlignment.BottomLeft}
            Dim a = Make(Of SFC_Action)("WWW")
            ' For each alignment, every dark text pixel in columns 3 to 32 must lie within
            ' MainRegion's top and bottom.
            a.TextAlign = align
            Dim body = a.MainRegion
            Using b As New Bitmap(a.Width, a.Height), g = Graphics.FromImage(b)
                g.Clear(Color.White)
                a.DrawToBitmap(b, New Rectangle(0, 0, a.Width, a.Height))
                Dim textRows = Enumerable.Range(0, a.Height).Where(Function(y) Enumerable.Range(3, 30).Any(Function(x) Dark(b.GetPixel(x, y))))
                Assert.All(textRows, Sub(y) Assert.InRange(y, body.Top, body.Bottom))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub Mouse_LeftDragMovesAStepInsideThePanel_AndADoubleClickOnAnAnchorFlipsItsLabelSide()
        Dim a = Make(Of SFC_Action)("A")
        Dim p = Panel(a)
        Using f As New Form With {.ClientSize = New Size(700, 700)}
            f.Controls.Add(p)
            f.Show()
            Application.DoEvents()
            a.Location = New Point(100, 100)
            ' Dragging keeps the grab offset. A press at (50,30) inside A and the cursor at panel
            ' point (250,230) put A at (200,200).
            Cursor.Position = a.PointToScreen(New Point(50, 30))
            Raise(a, "OnMouseDown", Mouse(MouseButtons.Left, New Point(50, 30)))
            Cursor.Position = p.PointToScreen(New Point(250, 230))
            Raise(a, "OnMouseMove", Mouse(MouseButtons.Left, New Point(50, 30)))
            Assert.Equal(New Point(200, 200), a.Location)
            ' A move to panel y 40 would put A's top at 10. The vertical part is dropped, so A
            ' keeps y 200 while x follows to 300.
            Cursor.Position = p.PointToScreen(New Point(350, 40))
            Raise(a, "OnMouseMove", Mouse(MouseButtons.Left, New Point(50, 30)))
            Assert.Equal(New Point(300, 200), a.Location)
            ' Setting Location directly is also limited: a top of 5 becomes 20.
            a.Location = New Point(300, 5)
            Assert.Equal(20, a.Top)
        End Using

        ' A double click at (50,53) swaps the label sides, setting the output to Left and the
        ' input to Right.
        Raise(a, "OnMouseDown", Mouse(MouseButtons.Left, New Point(50, 53)))
        Raise(a, "OnMouseDoubleClick", Mouse(MouseButtons.Left, New Point(50, 53), 2))
        Assert.Equal(LineType.Left, a.OutDirSelect)
        Assert.Equal(LineType.Right, a.InDirSelect)
    End Sub

    <Fact>
    Public Sub PropertyDialog_IsTitledWithTheStepsText()
        Dim a = Make(Of SFC_Action)("A")
        Using f As New PropertyForm(a)
            ' OnLoad sets the caption to the step's Text followed by a fixed suffix.
            Raise(f, "OnLoad", EventArgs.Empty)
            Assert.Equal("A 属性", f.Text)
        End Using
    End Sub
End Class
