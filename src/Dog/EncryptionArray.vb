Namespace Dog
''' <summary>
''' CheckKey的校验数据：500行×1列，每格16字节，创建时填充。
''' </summary>
Friend Class EncryptionArray
    Friend ReadOnly encryptionArray(499, 0)() As Byte
    Sub New()
        Dim rnd As New Random()
        For i As Integer = 0 To 499
            encryptionArray(i, 0) = New Byte(15) {}
            rnd.NextBytes(encryptionArray(i, 0))
        Next
    End Sub
End Class
End Namespace
