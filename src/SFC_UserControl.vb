''' <summary>
''' Declares an empty public class with no members of its own.
''' </summary>
Public Class SFC_UserControl
End Class
