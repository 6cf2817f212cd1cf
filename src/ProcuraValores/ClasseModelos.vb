' Plain data holders that pair an ID with a display name, a color name with its value, and an ID
' with an index.
Namespace ProcuraValores
Public Class ClasseModelos
    Public Property ID As String
    Public Property DisplayName As String
End Class

Public Class ProcuraCor
    Public Property NomeCor As String
    Public Property Valor As String
End Class

Public Class ClassePropriedades
    Public Property ID As String
    Public Property Index As String
End Class
End Namespace
