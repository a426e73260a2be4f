' Stand-in for the SuperDog dongle licence library, which can't be had here. No key is
' attached to this machine, so every call refuses: Login never returns StatusOk, and the licence
' check in Dog.DogCheck.CheckKey stays in force.
Namespace SuperDog
    Public Enum DogStatus
        StatusOk = 0
        KeyNotFound = 1
    End Enum

    Public Class DogFeature
        Public ReadOnly Property Feature As Integer

        Public Sub New(feature As Integer)
            Me.Feature = feature
        End Sub

        Public Shared Function FromFeature(feature As Integer) As DogFeature
            Return New DogFeature(feature)
        End Function
    End Class

    Public Class Dog
        Implements IDisposable

        Public Sub New(feature As DogFeature)
        End Sub

        Public Function Login(vendorCode As String, scope As String) As DogStatus
            Return DogStatus.KeyNotFound
        End Function

        Public Function Encrypt(data As Byte()) As DogStatus
            Return DogStatus.KeyNotFound
        End Function

        Public Function Decrypt(data As Byte()) As DogStatus
            Return DogStatus.KeyNotFound
        End Function

        Public Function Logout() As DogStatus
            Return DogStatus.KeyNotFound
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
