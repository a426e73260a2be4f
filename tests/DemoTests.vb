<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test builds its own DemoForm and disposes of it. The assembly attribute above turns off
''' parallel test runs, so tests that use forms, timers and the cursor run one at a time.
''' </summary>
Public Class DemoTests
    <Fact>
    Public Sub DemoWindow_HoldsItsChartAndButtons_AndShowsTheFirstCheckErrorInRed()
        Using f As New DemoForm()
            ' The demo chart holds 11 steps of SFC_Base kinds. OfType skips any other child
            ' controls of the panel.
            Assert.Equal(11, f.SfcControl1.Controls.OfType(Of SFC_Base).Count())
            Assert.Equal({"启动", "重新启动", "暂停", "停止"}, {f.Button1.Text, f.Button3.Text, f.Button6.Text, f.Button2.Text})
            ' Init fails because the demo chart is not fully linked. ControlErr then holds 7
            ' messages, and the first names the step SfC_TransmActTran1 inside angle brackets.
            Assert.False(f.SfcControl1.Init())
            Assert.Equal(7, f.SfcControl1.ControlErr.Count)
            Assert.Equal("<SfC_TransmActTran1>输出锚点没有设置", f.SfcControl1.ControlErr(0))
            ' The bitmap is only 14 rows high, so DrawToBitmap keeps just the top strip. The test
            ' counts strongly red pixels there (R over 200, G and B under 90) and expects more
            ' than 10 where the first error text is drawn.
            Using b As New Bitmap(f.SfcControl1.Width, 14)
                f.SfcControl1.DrawToBitmap(b, New Rectangle(0, 0, f.SfcControl1.Width, f.SfcControl1.Height))
                Dim red = Enumerable.Range(0, b.Width * b.Height).Select(Function(n) b.GetPixel(n Mod b.Width, n \ b.Width)).Count(Function(c) c.R > 200 AndAlso c.G < 90 AndAlso c.B < 90)
                Assert.True(red > 10)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheWindow_KeepsTheTimerStopped_WhenATickEndsAfterIt()
        Using f As New DemoForm()
            ' A 20 ms timer is put into the form's private field t so that the close handler acts
            ' on it. ticks counts any Elapsed event that still fires.
            Dim t As New Timers.Timer(20), ticks = 0
            AddHandler t.Elapsed, Sub() ticks += 1
            GetType(DemoForm).GetField("t", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(f, t)
            ' The close handler runs first. Time is then called as a late tick would call it, and
            ' an ObjectDisposedException from it is ignored. The 200 ms wait covers ten timer
            ' periods, so any restart by the handler or by Time would show up as ticks.
            Raise(f, "DemoForm_FormClosed", f, New FormClosedEventArgs(CloseReason.UserClosing))
            Try
                f.Time()
            Catch ex As ObjectDisposedException
            End Try
            Threading.Thread.Sleep(200)
            Assert.Equal(0, ticks)
        End Using
    End Sub

    <Fact>
    Public Sub RightClick_CompletesTheWaitingPhaseOnTheStepsNextEvent()
        Using f As New DemoForm()
            Dim s = f.SFC_ActionTransm1
            s.State = SFC_Base.StateType.Active
            ' A right click while Active does not complete the step by itself. The state stays
            ' Active until the step's next OnActive call, which then moves it to Complete.
            Raise(s, "OnMouseDown", Mouse(MouseButtons.Right, Point.Empty))
            Assert.Equal(SFC_Base.StateType.Active, s.State)
            s.OnActive()
            Assert.Equal(SFC_Base.StateType.Complete, s.State)
        End Using
    End Sub

    <Fact>
    Public Sub RightClick_OnTransmActTran_CompletesEachPhaseInItsOwnState()
        Using f As New DemoForm()
            Dim s = f.SfC_TransmActTran1
            s.State = SFC_Base.StateType.TransmUp
            ' A click in TransmUp is used up by OnActionUp, which moves the step to TransmDown.
            ' The following OnActionDown therefore leaves it in TransmDown, and a second click is
            ' needed before OnActionDown completes it.
            Raise(s, "OnMouseDown", Mouse(MouseButtons.Right, Point.Empty))
            s.OnActionUp()
            Assert.Equal(SFC_Base.StateType.TransmDown, s.State)
            s.OnActionDown()
            Assert.Equal(SFC_Base.StateType.TransmDown, s.State)
            Raise(s, "OnMouseDown", Mouse(MouseButtons.Right, Point.Empty))
            s.OnActionDown()
            Assert.Equal(SFC_Base.StateType.Complete, s.State)
        End Using
    End Sub

    <Fact>
    Public Sub RightClick_IsIgnoredInTheWrongState_AndDroppedByStopAndRestart()
        Using f As New DemoForm()
            Dim s = f.SfC_TransmAction1
            ' A click made before the step is in TransmUp is not kept. Setting TransmUp afterwards
            ' and calling OnActionUp leaves the state unchanged.
            Raise(s, "OnMouseDown", Mouse(MouseButtons.Right, Point.Empty))
            s.State = SFC_Base.StateType.TransmUp
            s.OnActionUp()
            Assert.Equal(SFC_Base.StateType.TransmUp, s.State)

            ' The captions checked in the first test make Button2 the stop button and Button3 the
            ' restart button. A click on either must drop a pending right click.
            For Each button In {f.Button2, f.Button3}
                s.State = SFC_Base.StateType.TransmUp
                Raise(s, "OnMouseDown", Mouse(MouseButtons.Right, Point.Empty))
                Raise(button, "OnClick", EventArgs.Empty)
                ' The state is set again because the button click may have moved the step out of
                ' TransmUp.
                s.State = SFC_Base.StateType.TransmUp
                s.OnActionUp()
                Assert.Equal(SFC_Base.StateType.TransmUp, s.State)
            Next
        End Using
    End Sub
End Class
