<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DemoForm
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DemoForm))
        Me.SfcControl1 = New SFC_Control.SFC_Panle()
        Me.SfC_ActionTransm5 = New SFC_Control.SFC_ActionTransm()
        Me.SfC_ActionTransm3 = New SFC_Control.SFC_ActionTransm()
        Me.SfC_ActionTransm4 = New SFC_Control.SFC_ActionTransm()
        Me.SfC_TransmActTran1 = New SFC_Control.SFC_TransmActTran()
        Me.SfC_Finish1 = New SFC_Control.SFC_Finish()
        Me.SfC_TransmAction3 = New SFC_Control.SFC_TransmAction()
        Me.SfC_TransmAction2 = New SFC_Control.SFC_TransmAction()
        Me.SfC_TransmAction1 = New SFC_Control.SFC_TransmAction()
        Me.SfC_Init1 = New SFC_Control.SFC_Init()
        Me.SfC_ActionTransm2 = New SFC_Control.SFC_ActionTransm()
        Me.SFC_ActionTransm1 = New SFC_Control.SFC_ActionTransm()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.SfcControl1.SuspendLayout()
        Me.SuspendLayout()
        '
        'SfcControl1
        '
        Me.SfcControl1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.SfcControl1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.SfcControl1.Controls.Add(Me.SfC_ActionTransm5)
        Me.SfcControl1.Controls.Add(Me.SfC_ActionTransm4)
        Me.SfcControl1.Controls.Add(Me.SfC_TransmActTran1)
        Me.SfcControl1.Controls.Add(Me.SfC_Finish1)
        Me.SfcControl1.Controls.Add(Me.SfC_TransmAction3)
        Me.SfcControl1.Controls.Add(Me.SfC_TransmAction2)
        Me.SfcControl1.Controls.Add(Me.SfC_TransmAction1)
        Me.SfcControl1.Controls.Add(Me.SfC_Init1)
        Me.SfcControl1.Controls.Add(Me.SfC_ActionTransm3)
        Me.SfcControl1.Controls.Add(Me.SfC_ActionTransm2)
        Me.SfcControl1.Controls.Add(Me.SFC_ActionTransm1)
        Me.SfcControl1.Location = New System.Drawing.Point(6, 7)
        Me.SfcControl1.Name = "SfcControl1"
        Me.SfcControl1.Size = New System.Drawing.Size(1016, 979)
        Me.SfcControl1.TabIndex = 0
        Me.SfcControl1.Text = "SfcControl1"
        '
        'SfC_ActionTransm5
        '
        Me.SfC_ActionTransm5.BackColor = System.Drawing.Color.Transparent
        Me.SfC_ActionTransm5.LineSelect = SFC_Control.SFC_Base.LineType.Left
        Me.SfC_ActionTransm5.Location = New System.Drawing.Point(253, 221)
        Me.SfC_ActionTransm5.MaximumSize = New System.Drawing.Size(100, 79)
        Me.SfC_ActionTransm5.MinimumSize = New System.Drawing.Size(100, 79)
        Me.SfC_ActionTransm5.Name = "SfC_ActionTransm5"
        Me.SfC_ActionTransm5.OutAnchor = Me.SfC_ActionTransm3
        Me.SfC_ActionTransm5.OutAnchor1 = Nothing
        Me.SfC_ActionTransm5.OutAnchor2 = Nothing
        Me.SfC_ActionTransm5.OutAnchor3 = Nothing
        Me.SfC_ActionTransm5.OutAnchor4 = Nothing
        Me.SfC_ActionTransm5.OutAnchor5 = Nothing
        Me.SfC_ActionTransm5.OutAnchor6 = Nothing
        Me.SfC_ActionTransm5.OutAnchor7 = Nothing
        Me.SfC_ActionTransm5.OutAnchor8 = Nothing
        Me.SfC_ActionTransm5.OutAnchor9 = Nothing
        Me.SfC_ActionTransm5.Size = New System.Drawing.Size(100, 79)
        Me.SfC_ActionTransm5.TabIndex = 21
        Me.SfC_ActionTransm5.Text = "SfC_ActionTransm5"
        Me.SfC_ActionTransm5.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'SfC_ActionTransm3
        '
        Me.SfC_ActionTransm3.BackColor = System.Drawing.Color.Transparent
        Me.SfC_ActionTransm3.LineSelect = SFC_Control.SFC_Base.LineType.Right
        Me.SfC_ActionTransm3.Location = New System.Drawing.Point(162, 89)
        Me.SfC_ActionTransm3.MaximumSize = New System.Drawing.Size(100, 79)
        Me.SfC_ActionTransm3.MinimumSize = New System.Drawing.Size(100, 79)
        Me.SfC_ActionTransm3.Name = "SfC_ActionTransm3"
        Me.SfC_ActionTransm3.OutAnchor = Me.SfC_ActionTransm4
        Me.SfC_ActionTransm3.OutAnchor1 = Me.SfC_ActionTransm5
        Me.SfC_ActionTransm3.OutAnchor2 = Nothing
        Me.SfC_ActionTransm3.OutAnchor3 = Nothing
        Me.SfC_ActionTransm3.OutAnchor4 = Nothing
        Me.SfC_ActionTransm3.OutAnchor5 = Nothing
        Me.SfC_ActionTransm3.OutAnchor6 = Nothing
        Me.SfC_ActionTransm3.OutAnchor7 = Nothing
        Me.SfC_ActionTransm3.OutAnchor8 = Nothing
        Me.SfC_ActionTransm3.OutAnchor9 = Nothing
        Me.SfC_ActionTransm3.Size = New System.Drawing.Size(100, 79)
        Me.SfC_ActionTransm3.TabIndex = 11
        Me.SfC_ActionTransm3.Text = "SfC_ActionTransm3"
        Me.SfC_ActionTransm3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'SfC_ActionTransm4
        '
        Me.SfC_ActionTransm4.BackColor = System.Drawing.Color.Transparent
        Me.SfC_ActionTransm4.LineSelect = SFC_Control.SFC_Base.LineType.Left
        Me.SfC_ActionTransm4.Location = New System.Drawing.Point(75, 221)
        Me.SfC_ActionTransm4.MaximumSize = New System.Drawing.Size(100, 79)
        Me.SfC_ActionTransm4.MinimumSize = New System.Drawing.Size(100, 79)
        Me.SfC_ActionTransm4.Name = "SfC_ActionTransm4"
        Me.SfC_ActionTransm4.OutAnchor = Me.SfC_ActionTransm3
        Me.SfC_ActionTransm4.OutAnchor1 = Nothing
        Me.SfC_ActionTransm4.OutAnchor2 = Nothing
        Me.SfC_ActionTransm4.OutAnchor3 = Nothing
        Me.SfC_ActionTransm4.OutAnchor4 = Nothing
        Me.SfC_ActionTransm4.OutAnchor5 = Nothing
        Me.SfC_ActionTransm4.OutAnchor6 = Nothing
        Me.SfC_ActionTransm4.OutAnchor7 = Nothing
        Me.SfC_ActionTransm4.OutAnchor8 = Nothing
        Me.SfC_ActionTransm4.OutAnchor9 = Nothing
        Me.SfC_ActionTransm4.Size = New System.Drawing.Size(100, 79)
        Me.SfC_ActionTransm4.TabIndex = 20
        Me.SfC_ActionTransm4.Text = "SfC_ActionTransm4"
        Me.SfC_ActionTransm4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'SfC_TransmActTran1
        '
        Me.SfC_TransmActTran1.BackColor = System.Drawing.Color.Transparent
        Me.SfC_TransmActTran1.LineSelect = SFC_Control.SFC_Base.LineType.Right
        Me.SfC_TransmActTran1.Location = New System.Drawing.Point(233, 714)
        Me.SfC_TransmActTran1.MaximumSize = New System.Drawing.Size(100, 100)
        Me.SfC_TransmActTran1.MinimumSize = New System.Drawing.Size(100, 100)
        Me.SfC_TransmActTran1.Name = "SfC_TransmActTran1"
        Me.SfC_TransmActTran1.OutAnchor = Nothing
        Me.SfC_TransmActTran1.OutAnchor1 = Nothing
        Me.SfC_TransmActTran1.OutAnchor2 = Nothing
        Me.SfC_TransmActTran1.OutAnchor3 = Nothing
        Me.SfC_TransmActTran1.OutAnchor4 = Nothing
        Me.SfC_TransmActTran1.OutAnchor5 = Nothing
        Me.SfC_TransmActTran1.OutAnchor6 = Nothing
        Me.SfC_TransmActTran1.OutAnchor7 = Nothing
        Me.SfC_TransmActTran1.OutAnchor8 = Nothing
        Me.SfC_TransmActTran1.OutAnchor9 = Nothing
        Me.SfC_TransmActTran1.Size = New System.Drawing.Size(100, 100)
        Me.SfC_TransmActTran1.TabIndex = 19
        Me.SfC_TransmActTran1.Text = "SfC_TransmActTran1"
        Me.SfC_TransmActTran1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'SfC_Finish1
        '
        Me.SfC_Finish1.BackColor = System.Drawing.Color.Transparent
        Me.SfC_Finish1.LineSelect = SFC_Control.SFC_Base.LineType.Left
        Me.SfC_Finish1.Location = New System.Drawing.Point(89, 723)
        Me.SfC_Finish1.MaximumSize = New System.Drawing.Size(100, 46)
        Me.SfC_Finish1.MinimumSize = New System.Drawing.Size(100, 46)
        Me.SfC_Finish1.Name = "SfC_Finish1"
        Me.SfC_Finish1.OutAnchor = Nothing
        Me.SfC_Finish1.OutAnchor1 = Nothing
        Me.SfC_Finish1.OutAnchor2 = Nothing
        Me.SfC_Finish1.OutAnchor3 = Nothing
        Me.SfC_Finish1.OutAnchor4 = Nothing
        Me.SfC_Finish1.OutAnchor5 = Nothing
        Me.SfC_Finish1.OutAnchor6 = Nothing
        Me.SfC_Finish1.OutAnchor7 = Nothing
        Me.SfC_Finish1.OutAnchor8 = Nothing
        Me.SfC_Finish1.OutAnchor9 = Nothing
        Me.SfC_Finish1.Size = New System.Drawing.Size(100, 46)
        Me.SfC_Finish1.TabIndex = 18
        Me.SfC_Finish1.Text = "SfC_Finish1"
        Me.SfC_Finish1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'SfC_TransmAction3
        '
        Me.SfC_TransmAction3.BackColor = System.Drawing.Color.Transparent
        Me.SfC_TransmAction3.LineSelect = SFC_Control.SFC_Base.LineType.Right
        Me.SfC_TransmAction3.Location = New System.Drawing.Point(162, 332)
        Me.SfC_TransmAction3.MaximumSize = New System.Drawing.Size(100, 79)
        Me.SfC_TransmAction3.MinimumSize = New System.Drawing.Size(100, 79)
        Me.SfC_TransmAction3.Name = "SfC_TransmAction3"
        Me.SfC_TransmAction3.OutAnchor = Me.SfC_ActionTransm3
        Me.SfC_TransmAction3.OutAnchor1 = Nothing
        Me.SfC_TransmAction3.OutAnchor2 = Nothing
        Me.SfC_TransmAction3.OutAnchor3 = Nothing
        Me.SfC_TransmAction3.OutAnchor4 = Nothing
        Me.SfC_TransmAction3.OutAnchor5 = Nothing
        Me.SfC_TransmAction3.OutAnchor6 = Nothing
        Me.SfC_TransmAction3.OutAnchor7 = Nothing
        Me.SfC_TransmAction3.OutAnchor8 = Nothing
        Me.SfC_TransmAction3.OutAnchor9 = Nothing
        Me.SfC_TransmAction3.Size = New System.Drawing.Size(100, 79)
        Me.SfC_TransmAction3.TabIndex = 15
        Me.SfC_TransmAction3.Text = "SfC_TransmAction3"
        Me.SfC_TransmAction3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'SfC_TransmAction2
        '
        Me.SfC_TransmAction2.BackColor = System.Drawing.Color.Transparent
        Me.SfC_TransmAction2.LineSelect = SFC_Control.SFC_Base.LineType.Left
        Me.SfC_TransmAction2.Location = New System.Drawing.Point(233, 465)
        Me.SfC_TransmAction2.MaximumSize = New System.Drawing.Size(100, 79)
        Me.SfC_TransmAction2.MinimumSize = New System.Drawing.Size(100, 79)
        Me.SfC_TransmAction2.Name = "SfC_TransmAction2"
        Me.SfC_TransmAction2.OutAnchor = Me.SfC_ActionTransm3
        Me.SfC_TransmAction2.OutAnchor1 = Nothing
        Me.SfC_TransmAction2.OutAnchor2 = Nothing
        Me.SfC_TransmAction2.OutAnchor3 = Nothing
        Me.SfC_TransmAction2.OutAnchor4 = Nothing
        Me.SfC_TransmAction2.OutAnchor5 = Nothing
        Me.SfC_TransmAction2.OutAnchor6 = Nothing
        Me.SfC_TransmAction2.OutAnchor7 = Nothing
        Me.SfC_TransmAction2.OutAnchor8 = Nothing
        Me.SfC_TransmAction2.OutAnchor9 = Nothing
        Me.SfC_TransmAction2.Size = New System.Drawing.Size(100, 79)
        Me.SfC_TransmAction2.TabIndex = 14
        Me.SfC_TransmAction2.Text = "SfC_TransmAction2"
        Me.SfC_TransmAction2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'SfC_TransmAction1
        '
        Me.SfC_TransmAction1.BackColor = System.Drawing.Color.Transparent
        Me.SfC_TransmAction1.LineSelect = SFC_Control.SFC_Base.LineType.Left
        Me.SfC_TransmAction1.Location = New System.Drawing.Point(89, 465)
        Me.SfC_TransmAction1.MaximumSize = New System.Drawing.Size(100, 79)
        Me.SfC_TransmAction1.MinimumSize = New System.Drawing.Size(100, 79)
        Me.SfC_TransmAction1.Name = "SfC_TransmAction1"
        Me.SfC_TransmAction1.OutAnchor = Nothing
        Me.SfC_TransmAction1.OutAnchor1 = Nothing
        Me.SfC_TransmAction1.OutAnchor2 = Nothing
        Me.SfC_TransmAction1.OutAnchor3 = Nothing
        Me.SfC_TransmAction1.OutAnchor4 = Nothing
        Me.SfC_TransmAction1.OutAnchor5 = Nothing
        Me.SfC_TransmAction1.OutAnchor6 = Nothing
        Me.SfC_TransmAction1.OutAnchor7 = Nothing
        Me.SfC_TransmAction1.OutAnchor8 = Nothing
        Me.SfC_TransmAction1.OutAnchor9 = Nothing
        Me.SfC_TransmAction1.Size = New System.Drawing.Size(100, 79)
        Me.SfC_TransmAction1.TabIndex = 13
        Me.SfC_TransmAction1.Text = "SfC_TransmAction1"
        Me.SfC_TransmAction1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'SfC_Init1
        '
        Me.SfC_Init1.BackColor = System.Drawing.Color.Transparent
        Me.SfC_Init1.LineSelect = SFC_Control.SFC_Base.LineType.Left
        Me.SfC_Init1.Location = New System.Drawing.Point(162, 20)
        Me.SfC_Init1.MaximumSize = New System.Drawing.Size(100, 46)
        Me.SfC_Init1.MinimumSize = New System.Drawing.Size(100, 46)
        Me.SfC_Init1.Name = "SfC_Init1"
        Me.SfC_Init1.OutAnchor = Me.SfC_ActionTransm3
        Me.SfC_Init1.OutAnchor1 = Nothing
        Me.SfC_Init1.OutAnchor2 = Nothing
        Me.SfC_Init1.OutAnchor3 = Nothing
        Me.SfC_Init1.OutAnchor4 = Nothing
        Me.SfC_Init1.OutAnchor5 = Nothing
        Me.SfC_Init1.OutAnchor6 = Nothing
        Me.SfC_Init1.OutAnchor7 = Nothing
        Me.SfC_Init1.OutAnchor8 = Nothing
        Me.SfC_Init1.OutAnchor9 = Nothing
        Me.SfC_Init1.Size = New System.Drawing.Size(100, 46)
        Me.SfC_Init1.TabIndex = 12
        Me.SfC_Init1.Text = "SfC_Init1"
        Me.SfC_Init1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'SfC_ActionTransm2
        '
        Me.SfC_ActionTransm2.BackColor = System.Drawing.Color.Transparent
        Me.SfC_ActionTransm2.LineSelect = SFC_Control.SFC_Base.LineType.Left
        Me.SfC_ActionTransm2.Location = New System.Drawing.Point(233, 603)
        Me.SfC_ActionTransm2.MaximumSize = New System.Drawing.Size(100, 79)
        Me.SfC_ActionTransm2.MinimumSize = New System.Drawing.Size(100, 79)
        Me.SfC_ActionTransm2.Name = "SfC_ActionTransm2"
        Me.SfC_ActionTransm2.OutAnchor = Me.SfC_TransmActTran1
        Me.SfC_ActionTransm2.OutAnchor1 = Nothing
        Me.SfC_ActionTransm2.OutAnchor2 = Nothing
        Me.SfC_ActionTransm2.OutAnchor3 = Nothing
        Me.SfC_ActionTransm2.OutAnchor4 = Nothing
        Me.SfC_ActionTransm2.OutAnchor5 = Nothing
        Me.SfC_ActionTransm2.OutAnchor6 = Nothing
        Me.SfC_ActionTransm2.OutAnchor7 = Nothing
        Me.SfC_ActionTransm2.OutAnchor8 = Nothing
        Me.SfC_ActionTransm2.OutAnchor9 = Nothing
        Me.SfC_ActionTransm2.Size = New System.Drawing.Size(100, 79)
        Me.SfC_ActionTransm2.TabIndex = 5
        Me.SfC_ActionTransm2.Text = "SfC_ActionTransm2"
        Me.SfC_ActionTransm2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'SFC_ActionTransm1
        '
        Me.SFC_ActionTransm1.BackColor = System.Drawing.Color.Transparent
        Me.SFC_ActionTransm1.LineSelect = SFC_Control.SFC_Base.LineType.Left
        Me.SFC_ActionTransm1.Location = New System.Drawing.Point(89, 603)
        Me.SFC_ActionTransm1.MaximumSize = New System.Drawing.Size(100, 79)
        Me.SFC_ActionTransm1.MinimumSize = New System.Drawing.Size(100, 79)
        Me.SFC_ActionTransm1.Name = "SFC_ActionTransm1"
        Me.SFC_ActionTransm1.OutAnchor = Me.SfC_Finish1
        Me.SFC_ActionTransm1.OutAnchor1 = Nothing
        Me.SFC_ActionTransm1.OutAnchor2 = Nothing
        Me.SFC_ActionTransm1.OutAnchor3 = Nothing
        Me.SFC_ActionTransm1.OutAnchor4 = Nothing
        Me.SFC_ActionTransm1.OutAnchor5 = Nothing
        Me.SFC_ActionTransm1.OutAnchor6 = Nothing
        Me.SFC_ActionTransm1.OutAnchor7 = Nothing
        Me.SFC_ActionTransm1.OutAnchor8 = Nothing
        Me.SFC_ActionTransm1.OutAnchor9 = Nothing
        Me.SFC_ActionTransm1.Size = New System.Drawing.Size(100, 79)
        Me.SFC_ActionTransm1.TabIndex = 2
        Me.SFC_ActionTransm1.Text = "SFC_ActionTransm1"
        Me.SFC_ActionTransm1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(1041, 26)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 1
        Me.Button1.Text = "启动"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(1041, 165)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(75, 23)
        Me.Button2.TabIndex = 2
        Me.Button2.Text = "停止"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Button6
        '
        Me.Button6.Location = New System.Drawing.Point(1041, 127)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(75, 23)
        Me.Button6.TabIndex = 6
        Me.Button6.Text = "暂停"
        Me.Button6.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(1041, 57)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(75, 23)
        Me.Button3.TabIndex = 7
        Me.Button3.Text = "重新启动"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'DemoForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1146, 993)
        Me.Controls.Add(Me.SfcControl1)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button6)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Name = "DemoForm"
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SFC_Form"
        Me.SfcControl1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents SfcControl1 As SFC_Panle
    Friend WithEvents SFC_ActionTransm1 As SFC_ActionTransm
    Friend WithEvents SfC_ActionTransm2 As SFC_ActionTransm
    Friend WithEvents Button1 As Button
    Friend WithEvents Button2 As Button
    Friend WithEvents SfC_ActionTransm3 As SFC_ActionTransm
    Friend WithEvents Button6 As Button
    Friend WithEvents SfC_TransmAction1 As SFC_TransmAction
    Friend WithEvents SfC_Init1 As SFC_Init
    Friend WithEvents SfC_TransmAction2 As SFC_TransmAction
    Friend WithEvents Button3 As Button
    Friend WithEvents SfC_TransmAction3 As SFC_TransmAction
    Friend WithEvents SfC_Finish1 As SFC_Finish
    Friend WithEvents SfC_TransmActTran1 As SFC_TransmActTran
    Friend WithEvents SfC_ActionTransm5 As SFC_ActionTransm
    Friend WithEvents SfC_ActionTransm4 As SFC_ActionTransm
End Class
