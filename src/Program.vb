''' <summary>
''' 程序入口：打开演示窗体。
''' </summary>
Module Program
    Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New DemoForm())
    End Sub
End Module
