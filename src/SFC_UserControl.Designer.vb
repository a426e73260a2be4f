<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SFC_UserControl
    Inherits System.Windows.Forms.UserControl

    'UserControl 重写 Dispose，以清理组件列表。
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
        Me.SfC_Panl1 = New SFC_Control.SFC_Panle()
        Me.SuspendLayout()
        '
        'SfC_Panl1
        '
        Me.SfC_Panl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SfC_Panl1.Location = New System.Drawing.Point(0, 0)
        Me.SfC_Panl1.Name = "SfC_Panl1"
        Me.SfC_Panl1.Size = New System.Drawing.Size(396, 315)
        Me.SfC_Panl1.TabIndex = 0
        Me.SfC_Panl1.Text = "SfC_Panl1"
        '
        'SFC_UserControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SfC_Panl1)
        Me.Name = "SFC_UserControl"
        Me.Size = New System.Drawing.Size(396, 315)
        Me.ResumeLayout(False)

    End Sub

    Public WithEvents SfC_Panl1 As SFC_Control.SFC_Panle

End Class
