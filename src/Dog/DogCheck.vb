' Verifies a SuperDog hardware key. CheckKey logs in to feature 1, sends 16 bytes from a random
' EncryptionArray row through the key's Encrypt and then Decrypt, and checks that the same bytes
' come back. A shared lock makes concurrent callers run this sequence one at a time. The result is
' a DogStatus, with 699 cast in to report a mismatch.
Imports SuperDog

Namespace Dog
Public Class DogCheck
    Friend Const VendorDog1 = "1662290250"
    Friend Const VendorDog2 = "1170546551"
    Friend Const VendorDog3 = "1597526316"
    Friend Const VendorDog4 = "786958064"
    Friend Const VendorDog5 = "299764739"
    Friend Const VendorDog6 = "861010999"
    Friend Const VendorDog7 = "1942428859"
    Friend Const VendorDog8 = "1163607524"
    Friend Const VendorDog9 = "238253210"
    Friend Const VendorDog10 = "613368475"
    Friend Const VendorDog11 = "22009854"
    Friend Const VendorDog12 = "1773357402"
    Friend Const VendorDog13 = "253410930"
    Friend Const VendorDog14 = "994187730"
    Friend Const VendorDog15 = "45666704"
    Friend Const VendorDog16 = "1294066184"
    Friend Const VendorDog17 = "1668291484"
    Friend Const VendorDog18 = "1128552758"
    Friend Const VendorDog19 = "651592511"
    Friend Const VendorDog20 = "568599135"
    Friend Const VendorDog21 = "959490046"
    Friend Const VendorDog22 = "54915225"
    Friend Const VendorDog23 = "2072050106"
    Friend Const VendorDog0 = "245820169"
    Friend Const VendorDog24 = "1416902775"
    Friend Const VendorDog25 = "991756942"
    '定义一个全局锁
    Private Shared ReadOnly Dog_sl As New Object()
    Sub New()
    End Sub
    Friend Shared Function CheckKey() As DogStatus
        '单例模式锁住一个类，线程锁
        Dim mystatus As DogStatus
        Dim encry As New EncryptionArray
        Dim dataBufferSource() As Byte 'send to encrypt
        Dim dataBufferDestination() As Byte 'received from encrypt
        Dim iCounter As Integer
        Dim ArrayNumber As Integer
        Dim licxml As String = "<dogscope />"
        Try
            SyncLock Dog_sl
                Dim mydog As New SuperDog.Dog(New DogFeature(DogFeature.FromFeature(1).Feature))
                mystatus = mydog.Login("VENDOR_CODE_PLACEHOLDER", licxml)
                If DogStatus.StatusOk <> mystatus Then
                    Return mystatus
                End If

                Dim rnd As Random = New Random()
                ' Next(500) yields 0 to 499, so each call tests one of 500 rows, for example row
                ' 137.
                ArrayNumber = rnd.Next(500)

                ' ReDim(15) gives 16 bytes, indices 0 to 15, which is the length copied and
                ' compared below.
                ReDim dataBufferSource(15)
                For iCounter = 0 To 15
                    dataBufferSource(iCounter) = encry.encryptionArray(ArrayNumber, 0)(iCounter)
                Next
                mystatus = mydog.Encrypt(dataBufferSource)
                If DogStatus.StatusOk <> mystatus Then
                    Return mystatus
                End If
                ' Decrypt works in place on the same buffer, so after both calls it should hold
                ' the original row again.
                mystatus = mydog.Decrypt(dataBufferSource)
                If DogStatus.StatusOk <> mystatus Then
                    Return mystatus
                End If

                For iCounter = 0 To 15
                    ' Xor is nonzero exactly when the bytes differ; the first mismatch logs out
                    ' and returns status 699 instead of a library status.
                    If (dataBufferSource(iCounter) Xor encry.encryptionArray(ArrayNumber, 0)(iCounter)) <> 0 Then

                        mydog.Logout()
                        Return CType(699, DogStatus)
                    End If
                Next
                mystatus = mydog.Logout()
                mydog.Dispose()
                Return mystatus
            End SyncLock
        Catch Ex As Exception
            ' On an exception, the status from the last completed key call is returned.
            Return mystatus
        End Try
    End Function
End Class
End Namespace
