''' <summary>
''' Pairs a string identifier with a display name and holds no logic.
''' </summary>
Public Class IFCPropriedades
    Public Property ID As String
    Public Property DisplayName As String

End Class
