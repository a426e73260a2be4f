' Attaches a design-time adorner to each SFC_Base control so that presses and drags over its
' anchor regions can link controls that sit on an SFC_Panle. BaseDesigner installs one Adorner
' holding one BaseGlyph. As the pointer moves, the behavior service calls the glyph's GetHitTest,
' which sets the control's IsSelect, IsInSelect and IsOutSelect flags and tracks the hovered
' target on the parent panel. BaseBehavior then reads those flags: a press on an out anchor
' records the control as the panel's OutControl, and a release writes or clears a link in one of
' the OutControl's anchor properties. The panel's InControl, OutControl and MouseLoc are the
' shared drag state, and a left or right release over a control on a panel normally clears the
' first two.
Imports System.Windows.Forms.Design
Imports System.Windows.Forms.Design.Behavior
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms

''' <summary>
''' Designer for SFC_Base controls; the only behaviour it adds to ControlDesigner is the adorner
''' that carries the connection glyph.
''' </summary>
Public Class BaseDesigner
    Inherits ControlDesigner
    ''' <summary>
    ''' Created in Initialize and removed from the behavior service in Dispose; it stays Nothing
    ''' until Initialize has run.
    ''' </summary>
    Private myAdorner As Adorner

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' There is only an adorner to remove on a managed dispose after Initialize, and the
        ' service check covers a designer that no longer has a behavior service.
        If disposing AndAlso myAdorner IsNot Nothing Then
            Dim svc As BehaviorService = Me.BehaviorService
            If svc IsNot Nothing Then
                svc.Adorners.Remove(myAdorner)
            End If
        End If
        ' Base disposal runs last so the behavior service can still be reached above.
        MyBase.Dispose(disposing)
    End Sub

    Public Overrides Sub Initialize(component As System.ComponentModel.IComponent)
        ' The base call must come first: it stores the component that Control is read from below.
        MyBase.Initialize(component)

        Me.myAdorner = New Adorner()
        ' Once the adorner is registered with the behavior service, its glyphs take part in hit
        ' testing and painting on the adorner window.
        Me.BehaviorService.Adorners.Add(Me.myAdorner)
        ' The cast fails for a component that is not an SFC_Base, so this designer must only be
        ' attached to that type.
        Me.myAdorner.Glyphs.Add(New BaseGlyph(Me.BehaviorService, CType(Me.Control, SFC_Base)))
    End Sub

End Class
''' <summary>
''' Glyph for one SFC_Base. Its bounds are a small square at the top right of MainRegion, and its
''' hit test keeps the control's selection flags and the panel's drag state up to date.
''' </summary>
Public Class BaseGlyph
    Inherits Glyph

    Private ReadOnly control As SFC_Base
    Private ReadOnly behaviorSvc As BehaviorService

    ''' <summary>
    ''' behaviorSvc and control are used by Bounds, GetHitTest and Paint with no null check, so both
    ''' must be supplied.
    ''' </summary>
    Public Sub New(behaviorSvc As BehaviorService, control As SFC_Base)
        ' Each glyph gets its own BaseBehavior; the behavior service hands it mouse events while
        ' this glyph reports a hit.
        MyBase.New(New BaseBehavior(control))
        Me.behaviorSvc = behaviorSvc
        Me.control = control
    End Sub

    Public Overrides ReadOnly Property Bounds As Rectangle
        Get
            ' ControlToAdornerWindow gives the control's top-left corner in adorner-window
            ' coordinates, the same space the behavior service uses for mouse points.
            Dim p = behaviorSvc.ControlToAdornerWindow(control)
            ' Worked example: a control at (100, 50) on the adorner window, MainRegion at (0, 0)
            ' and 120 wide, and AnchorWidth 10 give (210, 50, 10, 10), a square flush with
            ' MainRegion's top and right edges.
            Return New Rectangle(p.X + control.MainRegion.X + control.MainRegion.Width - SFC_Base.AnchorWidth, p.Y + control.MainRegion.Y, SFC_Base.AnchorWidth, SFC_Base.AnchorWidth)
        End Get
    End Property
    ''' <summary>
    ''' p arrives in adorner-window coordinates. Returning a cursor tells the behavior service this
    ''' glyph is hit, so its BaseBehavior gets the mouse; returning Nothing leaves the point to
    ''' other glyphs. Besides answering, the method updates the flags that Paint and BaseBehavior
    ''' read and, during a drag, the panel's InControl and MouseLoc.
    ''' </summary>
    Public Overrides Function GetHitTest(p As Point) As Cursor
        ' Any exception, including a failed cast of the parent, is swallowed, and the method falls
        ' through to Return Nothing, so the glyph reports no hit.
        Try
            Dim adornerP = behaviorSvc.ControlToAdornerWindow(control)
            ' myPoint is p in the control's own coordinates, the space the anchor regions are
            ' given in; for example, p (130, 70) on a control at (100, 50) gives (30, 20).
            Dim myPoint As New Point
            myPoint.X = p.X - adornerP.X
            myPoint.Y = p.Y - adornerP.Y
            ' The type decides which anchors are tested: Init has only an out anchor, Finish and
            ' ProFinish have only an in anchor, and the other listed types have both. IsSelect is
            ' tested with p rather than myPoint because Bounds is already in adorner coordinates.
            Select Case control.Type
                Case SFC_Base.ControlType.Init
                    control.IsSelect = Bounds.Contains(p)
                    control.IsOutSelect = control.OutAnchorRegion.Contains(myPoint)
                Case SFC_Base.ControlType.Finish, SFC_Base.ControlType.ProFinish
                    control.IsSelect = Bounds.Contains(p)
                    control.IsInSelect = control.InAnchorRegion.Contains(myPoint)
                Case SFC_Base.ControlType.Action
                    control.IsSelect = Bounds.Contains(p)
                    control.IsInSelect = control.InAnchorRegion.Contains(myPoint)
                    control.IsOutSelect = control.OutAnchorRegion.Contains(myPoint)
                Case SFC_Base.ControlType.Macro
                    control.IsSelect = Bounds.Contains(p)
                    control.IsInSelect = control.InAnchorRegion.Contains(myPoint)
                    control.IsOutSelect = control.OutAnchorRegion.Contains(myPoint)
                Case SFC_Base.ControlType.ActionTransm
                    control.IsSelect = Bounds.Contains(p)
                    control.IsInSelect = control.InAnchorRegion.Contains(myPoint)
                    control.IsOutSelect = control.OutAnchorRegion.Contains(myPoint)
                Case SFC_Base.ControlType.TransmAction
                    control.IsSelect = Bounds.Contains(p)
                    control.IsInSelect = control.InAnchorRegion.Contains(myPoint)
                    control.IsOutSelect = control.OutAnchorRegion.Contains(myPoint)
                Case SFC_Base.ControlType.TranActionTran
                    control.IsSelect = Bounds.Contains(p)
                    control.IsInSelect = control.InAnchorRegion.Contains(myPoint)
                    control.IsOutSelect = control.OutAnchorRegion.Contains(myPoint)
                ' Any other type clears all three flags, so it falls through to the sibling search
                ' below.
                Case Else
                    control.IsSelect = False
                    control.IsInSelect = False
                    control.IsOutSelect = False
            End Select

            ' Select Case True takes the first flag that is set, so an in anchor wins over an out
            ' anchor, and either wins over the plain selection square.
            Select Case True
                Case control.IsInSelect
                    ' This cast throws if the parent is not an SFC_Panle, and the Catch then turns
                    ' that into a no-hit result.
                    Dim parent = CType(control.Parent, SFC_Panle)
                    ' A non-null OutControl means a drag from some out anchor is under way; only
                    ' then does hovering an in anchor make this control the target.
                    If parent.OutControl IsNot Nothing Then
                        parent.InControl = control
                        ' MouseLoc is converted to the parent panel's coordinates before the panel
                        ' is refreshed.
                        Dim adorner = behaviorSvc.ControlToAdornerWindow(control.Parent)
                        parent.MouseLoc.X = p.X - adorner.X
                        parent.MouseLoc.Y = p.Y - adorner.Y
                        parent.Refresh()
                    End If
                    Return Cursors.Arrow
                Case control.IsOutSelect
                    Return Cursors.Arrow
                Case control.IsSelect
                    Return Cursors.Arrow
                ' The pointer is over none of this control's regions, so during a drag the code
                ' looks for a sibling whose in anchor is under the pointer.
                Case Else
                    If (TypeOf (control.Parent) Is SFC_Panle) Then
                        Dim parent = CType(control.Parent, SFC_Panle)
                        If parent.OutControl IsNot Nothing Then

                            ' The loop runs one step past the last child on purpose: reaching
                            ' index = Count means no sibling matched.
                            For index = 0 To parent.Controls.Count()
                                If (index = parent.Controls.Count) Then
                                    ' No target was found. The drag goes on with no in control,
                                    ' and returning a cursor keeps this glyph reporting a hit, so
                                    ' its behavior still gets the mouse.
                                    parent.InControl = Nothing
                                    Dim adorner = behaviorSvc.ControlToAdornerWindow(control.Parent)
                                    parent.MouseLoc.X = p.X - adorner.X
                                    parent.MouseLoc.Y = p.Y - adorner.Y
                                    parent.Refresh()
                                    Return Cursors.Arrow
                                Else
                                    If (TypeOf (parent.Controls.Item(index)) Is SFC_Base) Then
                                        Dim lastC = CType(parent.Controls.Item(index), SFC_Base)
                                        ' Each sibling needs its own conversion because its anchor
                                        ' regions are in that sibling's own coordinates.
                                        Dim adorner = behaviorSvc.ControlToAdornerWindow(parent.Controls.Item(index))
                                        myPoint.X = p.X - adorner.X
                                        myPoint.Y = p.Y - adorner.Y
                                        ' This applies the same type rule as above to in anchors
                                        ' only: Init and unlisted types can never be a target.
                                        Select Case lastC.Type
                                            Case SFC_Base.ControlType.Finish, SFC_Base.ControlType.ProFinish
                                                lastC.IsInSelect = lastC.InAnchorRegion.Contains(myPoint)
                                            Case SFC_Base.ControlType.Action, SFC_Base.ControlType.Macro
                                                lastC.IsInSelect = lastC.InAnchorRegion.Contains(myPoint)
                                            Case SFC_Base.ControlType.ActionTransm
                                                lastC.IsInSelect = lastC.InAnchorRegion.Contains(myPoint)
                                            Case SFC_Base.ControlType.TransmAction
                                                lastC.IsInSelect = lastC.InAnchorRegion.Contains(myPoint)
                                            Case SFC_Base.ControlType.TranActionTran
                                                lastC.IsInSelect = lastC.InAnchorRegion.Contains(myPoint)
                                            Case Else
                                                lastC.IsInSelect = False
                                        End Select
                                        ' The first sibling, in Controls order, whose in anchor
                                        ' contains the point becomes InControl. The loop then
                                        ' exits and the method returns Nothing without refreshing
                                        ' the panel.
                                        If lastC.IsInSelect Then
                                            parent.InControl = lastC
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next

                        End If
                    End If
            End Select
        Catch ex As Exception

        End Try
        ' Reached after a sibling match, when there is no panel or no drag, or after an exception.
        Return Nothing
    End Function

    ''' <summary>
    ''' Draws nothing unless an anchor flag is set. A green dot for an in anchor takes priority over
    ''' a blue-violet dot for an out anchor; each dot is an AnchorWidth square placed at the anchor
    ''' region's top-left corner.
    ''' </summary>
    Public Overrides Sub Paint(e As PaintEventArgs)
        Select Case True
            Case control.IsInSelect
                Dim p = behaviorSvc.ControlToAdornerWindow(control)
                e.Graphics.FillEllipse(Brushes.Green, New Rectangle(p.X + control.InAnchorRegion.X, p.Y + control.InAnchorRegion.Y, SFC_Base.AnchorWidth, SFC_Base.AnchorWidth))
            Case control.IsOutSelect
                Dim p = behaviorSvc.ControlToAdornerWindow(control)
                e.Graphics.FillEllipse(Brushes.BlueViolet, New Rectangle(p.X + control.OutAnchorRegion.X, p.Y + control.OutAnchorRegion.Y, SFC_Base.AnchorWidth, SFC_Base.AnchorWidth))
        End Select
    End Sub

    ''' <summary>
    ''' Gets the mouse for one BaseGlyph and turns presses and releases on anchors into links
    ''' between SFC_Base controls.
    ''' </summary>
    Private Class BaseBehavior
        Inherits Behavior

        Private ReadOnly control As SFC_Base
        ''' <summary>
        ''' Property dialog for the control, built once with the behavior and reused on every left
        ''' press on the selection square.
        ''' </summary>
        Dim f As PropertyForm

        Public Sub New(control As SFC_Base)
            Me.control = control
            ' The form gets the control when it is built, so every dialog opened through this
            ' behavior edits that same control.
            f = New PropertyForm(Me.control)
        End Sub

        ''' <summary>
        ''' Handles a press on this glyph using the flags GetHitTest left set: it starts or cancels
        ''' a drag on the parent panel, then may open the property dialog.
        ''' </summary>
        Public Overrides Function OnMouseDown(g As Glyph, button As MouseButtons, mouseLoc As Point) As Boolean
            Try
                ' mouseLoc comes from the behavior service, so the control receives it in
                ' adorner-window coordinates.
                control.MouseLoc = mouseLoc
                Select Case button
                    ' Either button can start or cancel a drag: a left release links through the
                    ' numbered OutAnchor slots, a right release through StopExAnchor.
                    Case MouseButtons.Left, MouseButtons.Right
                        Select Case True
                            ' A press on an in anchor abandons any drag in progress.
                            Case control.IsInSelect
                                If (TypeOf (control.Parent) Is SFC_Panle) Then
                                    Dim parent = CType(control.Parent, SFC_Panle)
                                    parent.InControl = Nothing
                                    parent.OutControl = Nothing
                                    parent.Refresh()
                                End If
                            Case control.IsOutSelect
                                ' A press on an out anchor starts a drag from this control, and
                                ' the panel's MouseLoc starts at the anchor's position, converted
                                ' with CInt.
                                If (TypeOf (control.Parent) Is SFC_Panle) Then
                                    Dim parent = CType(control.Parent, SFC_Panle)
                                    parent.OutControl = control
                                    parent.MouseLoc.X = CInt(control.OutAnchorPos.X)
                                    parent.MouseLoc.Y = CInt(control.OutAnchorPos.Y)
                                    parent.Refresh()
                                End If
                        End Select
                End Select
                ' A second pass on the button, kept apart from the drag handling, so that only the
                ' left button opens the dialog.
                Select Case button
                    Case MouseButtons.Left
                        If control.IsSelect Then
                            ' ShowDialog is modal, so the base call below waits until the form
                            ' closes.
                            f.ShowDialog()
                        End If
                End Select


            Catch ex As Exception
                ' Errors are shown to the user instead of being rethrown, and the base result is
                ' still returned.
                MsgBox(ex.ToString)
            End Try
            Return MyBase.OnMouseDown(g, button, mouseLoc)
        End Function

        ''' <summary>
        ''' Completes or toggles a link when a drag ends. The slot that gets written holds this
        ''' behavior's own control, not parent.InControl; InControl only signals that a target was
        ''' found.
        ''' </summary>
        Public Overrides Function OnMouseUp(g As Glyph, button As MouseButtons) As Boolean

            Try
                Select Case button
                    Case MouseButtons.Left
                        If (TypeOf (control.Parent) Is SFC_Panle) Then
                            Dim parent = CType(control.Parent, SFC_Panle)

                            ' Both ends must be set: OutControl by a press on an out anchor, and
                            ' InControl by the hit test.
                            If parent.InControl IsNot Nothing AndAlso parent.OutControl IsNot Nothing Then
                                ' index is -1 when control is not yet in OutControl's anchor
                                ' array.
                                Dim index = Array.IndexOf(parent.OutControl.MyOutAnchor, control)
                                Select Case index
                                    ' A match in slots 0 to Length - 2 means the link already
                                    ' exists, so the release removes it. For example, with an
                                    ' array of 11, indexes 0 to 9 are cleared here, while -1 or 10
                                    ' go to Case Else.
                                    Case 0 To parent.OutControl.MyOutAnchor.Length - 2
                                        ' Slot 0 maps to OutAnchor and slot k to OutAnchork, up to
                                        ' 9; an index above 9 matches no case and changes nothing.
                                        Select Case index
                                            Case 0
                                                ' The property is set directly, then set again
                                                ' through its PropertyDescriptor so the designer's
                                                ' change notifications see the change. The
                                                ' descriptor is looked up by name, and that step is
                                                ' skipped if no such property is found.
                                                parent.OutControl.OutAnchor = Nothing
                                                Dim propertyDescriptor As PropertyDescriptor = TypeDescriptor.GetProperties(parent.OutControl)("OutAnchor")
                                                If (propertyDescriptor Is Nothing) Then Exit Select
                                                propertyDescriptor.SetValue(parent.OutControl, parent.OutControl.OutAnchor)
                                            Case 1
                                                parent.OutControl.OutAnchor1 = Nothing
                                                Dim propertyDescriptor As PropertyDescriptor = TypeDescriptor.GetProperties(parent.OutControl)("OutAnchor1")
                                                If (propertyDescriptor Is Nothing) Then Exit Select
                                                propertyDescriptor.SetValue(parent.OutControl, parent.OutControl.OutAnchor1)
                                            Case 2
                                                parent.OutControl.OutAnchor2 = Nothing
                                                Dim propertyDescriptor As PropertyDescriptor = TypeDescriptor.GetProperties(parent.OutControl)("OutAnchor2")
                                                If (propertyDescriptor Is Nothing) Then Exit Select
                                                propertyDescriptor.SetValue(parent.OutControl, parent.OutControl.OutAnchor2)
                                            Case 3
                                                parent.OutControl.OutAnchor3 = Nothing
                                                Dim propertyDescriptor As PropertyDescriptor = TypeDescriptor.GetProperties(parent.OutControl)("OutAnchor3")
                                                If (propertyDescriptor Is Nothing) Then Exit Select
                                                propertyDescriptor.SetValue(parent.OutControl, parent.OutControl.OutAnchor3)
                                            Case 4
                                                parent.OutControl.OutAnchor4 = Nothing
                                                Dim propertyDescriptor As PropertyDescriptor = TypeDescriptor.GetProperties(parent.OutControl)("OutAnchor4")
                                                If (propertyDescriptor Is Nothing) Then Exit Select
                                                propertyDescriptor.SetValue(parent.OutControl, parent.OutControl.OutAnchor4)
                                            Case 5
                                                parent.OutControl.OutAnchor5 = Nothing
                                                Dim propertyDescriptor As PropertyDescriptor = TypeDescriptor.GetProperties(parent.OutControl)("OutAnchor5")
                                                If (propertyDescriptor Is Nothing) Then Exit Select
                                                propertyDescriptor.SetValue(parent.OutControl, parent.OutControl.OutAnchor5)
                                            Case 6
                                                parent.OutControl.OutAnchor6 = Nothing
                                                Dim propertyDescriptor As PropertyDescriptor = TypeDescriptor.GetProperties(parent.OutControl)("OutAnchor6")
                                                If (propertyDescriptor Is Nothing) Then Exit Select
                                                propertyDescriptor.SetValue(parent.OutControl, parent.OutControl.OutAnchor6)
                                            Case 7
                                                parent.OutControl.OutAnchor7 = Nothing
                                                Dim propertyDescriptor As PropertyDescriptor = TypeDescriptor.GetProperties(parent.OutControl)("OutAnchor7")
                                                If (propertyDescriptor Is Nothing) Then Exit Select
                                                propertyDescriptor.SetValue(parent.OutControl, parent.OutControl.OutAnchor7)
                                            Case 8
                                                parent.OutControl.OutAnchor8 = Nothing
                                                Dim propertyDescriptor As PropertyDescriptor = TypeDescriptor.GetProperties(parent.OutControl)("OutAnchor8")
                                                If (propertyDescriptor Is Nothing) Then Exit Select
                                                propertyDescriptor.SetValue(parent.OutControl, parent.OutControl.OutAnchor8)
                                            Case 9
                                                parent.OutControl.OutAnchor9 = Nothing
                                                Dim propertyDescriptor As PropertyDescriptor = TypeDescriptor.GetProperties(parent.OutControl)("OutAnchor9")
                                                If (propertyDescriptor Is Nothing) Then Exit Select
                                                propertyDescriptor.SetValue(parent.OutControl, parent.OutControl.OutAnchor9)
                                        End Select
                                    ' Not linked yet: control goes into the first empty slot among
                                    ' 0 to Length - 2, and if every slot is taken, nothing is
                                    ' linked.
                                    Case Else
                                        For i = 0 To parent.OutControl.MyOutAnchor.Length - 2
                                            If (parent.OutControl.MyOutAnchor(i) Is Nothing) Then
                                                Select Case i
                                                    Case 0
                                                        parent.OutControl.OutAnchor = control
                                                        Dim propertyDescriptor As PropertyDescriptor = TypeDescriptor.GetProperties(parent.OutControl)("OutAnchor")
                                                        If (propertyDescriptor Is Nothing) Then Exit Select
                                                        propertyDescriptor.SetValue(parent.OutControl, parent.OutControl.OutAnchor)
                                                    Case 1
                                                        parent.OutControl.OutAnchor1 = control
                                                        Dim propertyDescriptor As PropertyDescriptor = TypeDescriptor.GetProperties(parent.OutControl)("OutAnchor1")
                                                        If (propertyDescriptor Is Nothing) Then Exit Select
                                                        propertyDescriptor.SetValue(parent.OutControl, parent.OutControl.OutAnchor1)
                                                    Case 2
                                                        parent.OutControl.OutAnchor2 = control
                                                        Dim propertyDescriptor As PropertyDescriptor = TypeDescriptor.GetProperties(parent.OutControl)("OutAnchor2")
                                                        If (propertyDescriptor Is Nothing) Then Exit Select
                                                        propertyDescriptor.SetValue(parent.OutControl, parent.OutControl.OutAnchor2)
                                                    Case 3
                                                        parent.OutControl.OutAnchor3 = control
                                                        Dim propertyDescriptor As PropertyDescriptor = TypeDescriptor.GetProperties(parent.OutControl)("OutAnchor3")
                                                        If (propertyDescriptor Is Nothing) Then Exit Select
                                                        propertyDescriptor.SetValue(parent.OutControl, parent.OutControl.OutAnchor3)
                                                    Case 4
                                                        parent.OutControl.OutAnchor4 = control
                                                        Dim propertyDescriptor As PropertyDescriptor = TypeDescriptor.GetProperties(parent.OutControl)("OutAnchor4")
                                                        If (propertyDescriptor Is Nothing) Then Exit Select
                                                        propertyDescriptor.SetValue(parent.OutControl, parent.OutControl.OutAnchor4)
                                                    Case 5
                                                        parent.OutControl.OutAnchor5 = control
                                                        Dim propertyDescriptor As PropertyDescriptor = TypeDescriptor.GetProperties(parent.OutControl)("OutAnchor5")
                                                        If (propertyDescriptor Is Nothing) Then Exit Select
                                                        propertyDescriptor.SetValue(parent.OutControl, parent.OutControl.OutAnchor5)
                                                    Case 6
                                                        parent.OutControl.OutAnchor6 = control
                                                        Dim propertyDescriptor As PropertyDescriptor = TypeDescriptor.GetProperties(parent.OutControl)("OutAnchor6")
                                                        If (propertyDescriptor Is Nothing) Then Exit Select
                                                        propertyDescriptor.SetValue(parent.OutControl, parent.OutControl.OutAnchor6)
                                                    Case 7
                                                        parent.OutControl.OutAnchor7 = control
                                                        Dim propertyDescriptor As PropertyDescriptor = TypeDescriptor.GetProperties(parent.OutControl)("OutAnchor7")
                                                        If (propertyDescriptor Is Nothing) Then Exit Select
                                                        propertyDescriptor.SetValue(parent.OutControl, parent.OutControl.OutAnchor7)
                                                    Case 8
                                                        parent.OutControl.OutAnchor8 = control
                                                        Dim propertyDescriptor As PropertyDescriptor = TypeDescriptor.GetProperties(parent.OutControl)("OutAnchor8")
                                                        If (propertyDescriptor Is Nothing) Then Exit Select
                                                        propertyDescriptor.SetValue(parent.OutControl, parent.OutControl.OutAnchor8)
                                                    Case 9
                                                        parent.OutControl.OutAnchor9 = control
                                                        Dim propertyDescriptor As PropertyDescriptor = TypeDescriptor.GetProperties(parent.OutControl)("OutAnchor9")
                                                        If (propertyDescriptor Is Nothing) Then Exit Select
                                                        propertyDescriptor.SetValue(parent.OutControl, parent.OutControl.OutAnchor9)
                                                End Select
                                                ' The loop stops after filling one slot, so control
                                                ' is linked only once.
                                                Exit For
                                            End If
                                        Next
                                End Select
                            End If

                            ' Whether or not a link changed, the drag state is cleared and the
                            ' panel is redrawn.
                            parent.InControl = Nothing
                            parent.OutControl = Nothing
                            parent.Refresh()
                        End If
                    ' A right release toggles the single StopExAnchor link, which the code checks
                    ' at array index 10.
                    Case MouseButtons.Right
                        If (TypeOf (control.Parent) Is SFC_Panle) Then
                            Dim parent = CType(control.Parent, SFC_Panle)
                            If parent.InControl IsNot Nothing AndAlso parent.OutControl IsNot Nothing Then
                                Select Case True
                                    ' If control is already there, the link is cleared; if the
                                    ' slot is empty, it is set; if another control holds it,
                                    ' neither case matches and the link is left as it is.
                                    Case (parent.OutControl.MyOutAnchor(10) Is control)
                                        parent.OutControl.StopExAnchor = Nothing
                                        Dim propertyDescriptor As PropertyDescriptor = TypeDescriptor.GetProperties(parent.OutControl)("StopExAnchor")
                                        If (propertyDescriptor IsNot Nothing) Then
                                            propertyDescriptor.SetValue(parent.OutControl, parent.OutControl.StopExAnchor)
                                        End If
                                    Case (parent.OutControl.MyOutAnchor(10) Is Nothing)
                                        parent.OutControl.StopExAnchor = control
                                        Dim propertyDescriptor As PropertyDescriptor = TypeDescriptor.GetProperties(parent.OutControl)("StopExAnchor")
                                        If (propertyDescriptor IsNot Nothing) Then
                                            propertyDescriptor.SetValue(parent.OutControl, parent.OutControl.StopExAnchor)
                                        End If

                                End Select

                            End If
                            ' As with the left button, the drag state always ends here.
                            parent.InControl = Nothing
                            parent.OutControl = Nothing
                            parent.Refresh()
                        End If
                End Select

            Catch ex As Exception
                ' Errors are shown in a message box, and the base result is still returned.
                MsgBox(ex.ToString)
            End Try
            Return MyBase.OnMouseUp(g, button)
        End Function

        ''' <summary>
        ''' Adds no handling of its own: every button is passed to the base behavior, and any
        ''' exception is shown in a message box.
        ''' </summary>
        Public Overrides Function OnMouseDoubleClick(g As Glyph, button As MouseButtons, mouseLoc As Point) As Boolean
            Try


                Select Case button
                    Case MouseButtons.Left

                End Select

            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
            Return MyBase.OnMouseDoubleClick(g, button, mouseLoc)
        End Function
    End Class


End Class
