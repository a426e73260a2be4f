Imports System.Reflection

''' <summary>
''' Builds charts on a real SFC_Panle and readies them behind the licence check: the key
''' stand-in always refuses, so Ready does what SFC_Panle.Init does after the key.
''' </summary>
Friend Module Chart
    Private Const Hidden As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    Function Make(Of T As {SFC_Base, New})(text As String) As T
        Return New T With {.Text = text}
    End Function

    Function Panel(ParamArray steps As SFC_Base()) As SFC_Panle
        Dim p As New SFC_Panle With {.Text = "P", .Size = New Size(600, 600)}
        p.Controls.AddRange(steps)
        Return p
    End Function

    ''' <summary>
    ''' IsOK from Check, Num 0 for the first initial step, ControlObj rebuilt from it, Sort.
    ''' </summary>
    Function Ready(p As SFC_Panle) As Boolean
        Dim ok As Boolean = GetType(SFC_Panle).GetMethod("Check", Hidden).Invoke(p, Nothing)
        GetType(SFC_Panle).GetProperty("IsOK").SetValue(p, ok)
        If ok Then
            p.InitControl(0).Num = 0
            p.ControlObj.Clear()
            p.ControlObj.Add(p.InitControl(0))
            GetType(SFC_Panle).GetMethod("Sort", Hidden).Invoke(p, {p.InitControl(0)})
        End If
        Return ok
    End Function

    ''' <summary>
    ''' Calls a protected or private method, such as OnMouseDown, as the window system would.
    ''' </summary>
    Sub Raise(target As Object, method As String, ParamArray args As Object())
        target.GetType().GetMethod(method, Hidden).Invoke(target, args)
    End Sub

    Function Mouse(button As MouseButtons, at As Point, Optional clicks As Integer = 1) As MouseEventArgs
        Return New MouseEventArgs(button, clicks, at.X, at.Y, 0)
    End Function

    Function Pixel(c As Control, x As Integer, y As Integer) As Color
        Using b As New Bitmap(c.Width, c.Height)
            c.DrawToBitmap(b, New Rectangle(0, 0, c.Width, c.Height))
            Return b.GetPixel(x, y)
        End Using
    End Function
End Module
