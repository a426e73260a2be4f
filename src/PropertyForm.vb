''' <summary>
''' Dialog that shows an SFC_Base in a PropertyGrid, titled on load with the object's Text plus a
''' properties suffix.
''' </summary>
Public Class PropertyForm
    Public Sub New(ByVal SelectedObject As SFC_Base)

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        PropertyGrid1.SelectedObject = SelectedObject
    End Sub
    Private Sub PropertyForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim sfc As SFC_Base = PropertyGrid1.SelectedObject
        Me.Text = sfc.Text & " 属性"
    End Sub
End Class
