' Stand-in for the maker's application framework (Garretor.App), which can't be had here. It
' only keeps the command-line arguments and the data path that SFC_Panle.Init hands it.
Namespace Garretor.App
    Public Class DefaultAppBuilder
        Public ReadOnly Property Args As String()
        Public ReadOnly Property DataPath As String

        Public Sub Config(args As String(), dataPath As String)
            _Args = args
            _DataPath = dataPath
        End Sub
    End Class
End Namespace
