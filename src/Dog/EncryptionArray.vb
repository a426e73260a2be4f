Namespace Dog
''' <summary>
''' Challenge data for CheckKey: 500 rows by one column of 16-byte blocks, filled when made.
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
