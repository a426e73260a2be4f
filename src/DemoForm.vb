''' <summary>
''' Drives SfcControl1 from a 20 ms timer whose Elapsed event calls Work, while four buttons call
''' its Start, Restart, Stop and Wait methods and switch which of Button1, Button2 and Button6 can
''' be pressed next. The Transm array links right-clicks to later control events: a right-click on
''' one of the listed child controls, while its State is TransmUp, TransmDown or Active, sets a flag
''' in the row given by that control's position in SfcControl1.Controls. When the control next
''' raises Active, ActionUp or ActionDown, its handler clears that flag and calls
''' OnTransmDownComplete or OnTransmUpComplete, so each armed flag completes at most one transition.
''' Stop and Restart clear all flags so none carry over.
''' </summary>
Public Class DemoForm

    ''' <summary>
    ''' Created in the Load handler with a 20 ms interval and AutoReset on, so Elapsed keeps firing
    ''' until FormClosed stops and disposes it.
    ''' </summary>
    Dim t As System.Timers.Timer

    Sub DemoForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        t = New System.Timers.Timer(20)
        AddHandler t.Elapsed, AddressOf Me.Time
        ' Stop and Wait stay disabled until Start or Restart has run.
        Button2.Enabled = False
        Button6.Enabled = False
        t.AutoReset = True
        t.Start()
        ' When Init returns False, each entry of ControlErr is shown in its own message box in
        ' index order; three entries give three boxes, items 0 to 2.
        If SfcControl1.Init() = False Then
            Dim i As Integer
            For i = 0 To SfcControl1.ControlErr.Count - 1
                MsgBox(SfcControl1.ControlErr.Item(i))
            Next
        End If

    End Sub

    ''' <summary>
    ''' Elapsed handler: Work is called once per tick, roughly every 20 ms, and Start afterwards
    ''' keeps the timer enabled.
    ''' </summary>
    Sub Time()
        SfcControl1.Work()
        t.Start()
    End Sub

    Private Sub DemoForm_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' The timer is stopped and disposed before the chart is stopped, so a tick still inside
        ' Work cannot start it again and no new tick calls Work once the chart is stopped.
        t.Stop()
        t.Dispose()
        SfcControl1.Stop()
    End Sub

    ''' <summary>
    ''' After Start only Stop and Wait are enabled, so Start cannot be pressed twice in a row.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        SfcControl1.Start()
        Button1.Enabled = False
        Button2.Enabled = True
        Button6.Enabled = True
    End Sub

    ''' <summary>
    ''' One row per position in SfcControl1.Controls, 0 to 99 (100 rows); column 0 holds the request
    ''' armed by a right-click in TransmUp or Active state, column 1 the one armed in TransmDown
    ''' state, which only SfC_TransmActTran1 uses.
    ''' </summary>
    Dim Transm(99, 1) As Boolean
    ''' <summary>
    ''' Restart clears every pending flag first (Transm.Length is 100 x 2 = 200), so a right-click
    ''' made before the restart cannot complete a transition afterwards; the buttons end as after
    ''' Start.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Array.Clear(Transm, 0, Transm.Length)
        SfcControl1.Restart()
        Button1.Enabled = False
        Button2.Enabled = True
        Button6.Enabled = True
    End Sub

    ''' <summary>
    ''' Stop also drops all 200 pending flags; only Start is enabled afterwards.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button2.Click
        SfcControl1.Stop()
        Array.Clear(Transm, 0, Transm.Length)
        Button1.Enabled = True
        Button2.Enabled = False
        Button6.Enabled = False
    End Sub
    ''' <summary>
    ''' Unlike Stop and Restart, Wait keeps pending flags, and it enables both Start and Stop so
    ''' either can follow.
    ''' </summary>
    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        SfcControl1.Wait()
        Button1.Enabled = True
        Button2.Enabled = True
        Button6.Enabled = False
    End Sub

    ''' <summary>
    ''' The step completes only if a right-click armed column 0 of this control's row; clearing the
    ''' flag first means later Active events do nothing until it is armed again. The row comes from
    ''' the control's current position in SfcControl1.Controls, so it matches the row set in
    ''' MouseDown only while that position is unchanged.
    ''' </summary>
    Private Sub SFC_ActionTransm1_Action(ByVal sender As Object) Handles SFC_ActionTransm1.Active
        Dim Index As Integer = SfcControl1.Controls.IndexOf(Me.SFC_ActionTransm1)

        If (Transm(Index, 0) = True) Then
            Transm(Index, 0) = False
            SFC_ActionTransm1.OnTransmDownComplete()
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for the other ActionTransm controls: an armed column 0 flag is consumed and
    ''' OnTransmDownComplete is called.
    ''' </summary>
    Private Sub SfC_ActionTransm2_Action(ByVal sender As Object) Handles SfC_ActionTransm2.Active
        Dim Index As Integer = SfcControl1.Controls.IndexOf(Me.SfC_ActionTransm2)
        If (Transm(Index, 0) = True) Then
            Transm(Index, 0) = False
            SfC_ActionTransm2.OnTransmDownComplete()
        End If
    End Sub

    Private Sub SfC_ActionTransm3_Action(ByVal sender As Object) Handles SfC_ActionTransm3.Active
        Dim Index As Integer = SfcControl1.Controls.IndexOf(Me.SfC_ActionTransm3)
        If (Transm(Index, 0) = True) Then
            Transm(Index, 0) = False
            SfC_ActionTransm3.OnTransmDownComplete()
        End If
    End Sub

    Private Sub SfC_ActionTransm4_Action(ByVal sender As Object) Handles SfC_ActionTransm4.Active
        Dim Index As Integer = SfcControl1.Controls.IndexOf(Me.SfC_ActionTransm4)
        If (Transm(Index, 0) = True) Then
            Transm(Index, 0) = False
            SfC_ActionTransm4.OnTransmDownComplete()
        End If
    End Sub

    Private Sub SfC_ActionTransm5_Action(ByVal sender As Object) Handles SfC_ActionTransm5.Active
        Dim Index As Integer = SfcControl1.Controls.IndexOf(Me.SfC_ActionTransm5)
        If (Transm(Index, 0) = True) Then
            Transm(Index, 0) = False
            SfC_ActionTransm5.OnTransmDownComplete()
        End If
    End Sub

    ''' <summary>
    ''' ActionUp handlers of the TransmAction controls consume the column 0 flag and call
    ''' OnTransmUpComplete rather than the down variant.
    ''' </summary>
    Private Sub SfC_TransmAction1_Action(sender As Object) Handles SfC_TransmAction1.ActionUp
        Dim Index As Integer = SfcControl1.Controls.IndexOf(Me.SfC_TransmAction1)
        If (Transm(Index, 0) = True) Then
            Transm(Index, 0) = False
            SfC_TransmAction1.OnTransmUpComplete()
        End If
    End Sub

    Private Sub SfC_TransmAction2_Action(sender As Object) Handles SfC_TransmAction2.ActionUp
        Dim Index As Integer = SfcControl1.Controls.IndexOf(Me.SfC_TransmAction2)
        If (Transm(Index, 0) = True) Then
            Transm(Index, 0) = False
            SfC_TransmAction2.OnTransmUpComplete()
        End If
    End Sub

    Private Sub SfC_TransmAction3_Action(sender As Object) Handles SfC_TransmAction3.ActionUp
        Dim Index As Integer = SfcControl1.Controls.IndexOf(Me.SfC_TransmAction3)
        If (Transm(Index, 0) = True) Then
            Transm(Index, 0) = False
            SfC_TransmAction3.OnTransmUpComplete()
        End If
    End Sub

    ''' <summary>
    ''' SfC_TransmActTran1 uses both columns: ActionUp consumes column 0 and ActionDown column 1, so
    ''' its up and down requests are tracked separately.
    ''' </summary>
    Private Sub SfC_TransmActTran1_Action(sender As Object) Handles SfC_TransmActTran1.ActionUp
        Dim Index As Integer = SfcControl1.Controls.IndexOf(Me.SfC_TransmActTran1)
        If (Transm(Index, 0) = True) Then
            Transm(Index, 0) = False
            SfC_TransmActTran1.OnTransmUpComplete()
        End If
    End Sub

    Private Sub SfC_TransmActTran1_ActionDown(sender As Object) Handles SfC_TransmActTran1.ActionDown
        Dim Index As Integer = SfcControl1.Controls.IndexOf(Me.SfC_TransmActTran1)
        If (Transm(Index, 1) = True) Then
            Transm(Index, 1) = False
            SfC_TransmActTran1.OnTransmDownComplete()
        End If
    End Sub

    ''' <summary>
    ''' The flag is armed only for a right-click while State is TransmUp; a left click, or a click
    ''' in any other state, leaves Transm unchanged.
    ''' </summary>
    Private Sub SfC_TransmAction1_MouseDown(sender As Object, e As MouseEventArgs) Handles SfC_TransmAction1.MouseDown
        If (e.Button = MouseButtons.Right AndAlso SfC_TransmAction1.State = SFC_Base.StateType.TransmUp) Then
            Dim Index As Integer = SfcControl1.Controls.IndexOf(Me.SfC_TransmAction1)
            Transm(Index, 0) = True
        End If
    End Sub
    Private Sub SfC_TransmAction2_MouseDown(sender As Object, e As MouseEventArgs) Handles SfC_TransmAction2.MouseDown
        If (e.Button = MouseButtons.Right AndAlso SfC_TransmAction2.State = SFC_Base.StateType.TransmUp) Then
            Dim Index As Integer = SfcControl1.Controls.IndexOf(Me.SfC_TransmAction2)
            Transm(Index, 0) = True
        End If
    End Sub
    Private Sub SfC_TransmAction3_MouseDown(sender As Object, e As MouseEventArgs) Handles SfC_TransmAction3.MouseDown
        If (e.Button = MouseButtons.Right AndAlso SfC_TransmAction3.State = SFC_Base.StateType.TransmUp) Then
            Dim Index As Integer = SfcControl1.Controls.IndexOf(Me.SfC_TransmAction3)
            Transm(Index, 0) = True
        End If
    End Sub
    ''' <summary>
    ''' Each check reads State on its own: in TransmUp the click arms column 0, in TransmDown column
    ''' 1; a right-click in TransmDown sets Transm(row, 1), which the later ActionDown event
    ''' consumes.
    ''' </summary>
    Private Sub SfC_TransmActTran1_MouseDown(sender As Object, e As MouseEventArgs) Handles SfC_TransmActTran1.MouseDown
        If (e.Button = MouseButtons.Right AndAlso SfC_TransmActTran1.State = SFC_Base.StateType.TransmUp) Then
            Dim Index As Integer = SfcControl1.Controls.IndexOf(Me.SfC_TransmActTran1)
            Transm(Index, 0) = True
        End If
        If (e.Button = MouseButtons.Right AndAlso SfC_TransmActTran1.State = SFC_Base.StateType.TransmDown) Then
            Dim Index As Integer = SfcControl1.Controls.IndexOf(Me.SfC_TransmActTran1)
            Transm(Index, 1) = True
        End If
    End Sub

    ''' <summary>
    ''' ActionTransm controls are armed only in the Active state, matching the Active event that
    ''' later consumes the flag.
    ''' </summary>
    Private Sub SFC_ActionTransm1_MouseDown(sender As Object, e As MouseEventArgs) Handles SFC_ActionTransm1.MouseDown
        If (e.Button = MouseButtons.Right AndAlso SFC_ActionTransm1.State = SFC_Base.StateType.Active) Then
            Dim Index As Integer = SfcControl1.Controls.IndexOf(Me.SFC_ActionTransm1)
            Transm(Index, 0) = True
        End If
    End Sub

    Private Sub SfC_ActionTransm2_MouseDown(sender As Object, e As MouseEventArgs) Handles SfC_ActionTransm2.MouseDown
        If (e.Button = MouseButtons.Right AndAlso SfC_ActionTransm2.State = SFC_Base.StateType.Active) Then
            Dim Index As Integer = SfcControl1.Controls.IndexOf(Me.SfC_ActionTransm2)
            Transm(Index, 0) = True
        End If
    End Sub

    Private Sub SfC_ActionTransm3_MouseDown(sender As Object, e As MouseEventArgs) Handles SfC_ActionTransm3.MouseDown
        If (e.Button = MouseButtons.Right AndAlso SfC_ActionTransm3.State = SFC_Base.StateType.Active) Then
            Dim Index As Integer = SfcControl1.Controls.IndexOf(Me.SfC_ActionTransm3)
            Transm(Index, 0) = True
        End If
    End Sub
    Private Sub SfC_ActionTransm4_MouseDown(sender As Object, e As MouseEventArgs) Handles SfC_ActionTransm4.MouseDown
        If (e.Button = MouseButtons.Right AndAlso SfC_ActionTransm4.State = SFC_Base.StateType.Active) Then
            Dim Index As Integer = SfcControl1.Controls.IndexOf(Me.SfC_ActionTransm4)
            Transm(Index, 0) = True
        End If
    End Sub
    ''' <summary>
    ''' The row index comes from SfcControl1.Controls, so the control must sit within its first 100
    ''' positions to fit Transm.
    ''' </summary>
    Private Sub SfC_ActionTransm5_MouseDown(sender As Object, e As MouseEventArgs) Handles SfC_ActionTransm5.MouseDown
        If (e.Button = MouseButtons.Right AndAlso SfC_ActionTransm5.State = SFC_Base.StateType.Active) Then
            Dim Index As Integer = SfcControl1.Controls.IndexOf(Me.SfC_ActionTransm5)
            Transm(Index, 0) = True
        End If
    End Sub

End Class
