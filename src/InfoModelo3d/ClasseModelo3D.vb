Namespace InfoModelo3d
''' <summary>
''' An occurrence read from the assembly, with its children in SubOcorrencias.
''' </summary>
Public Class ClasseOcorrencia
    Public Property TipoDocumento As Inventor.DocumentTypeEnum
    Public Property IsSubstitute As Boolean
    Public Property Name As String
    Public Property DisplayName As String
    Public Property UnicID As String
    Public Property InfoMaterial As MaterialModelo3D
    Public Property Geometria As ClasseModelo3D
    Public Property Origem As OrigemModelo
    Public Property ParentOccurrence As ClasseOcorrencia
    Public Property SubOcorrencias As New List(Of ClasseOcorrencia)
End Class

Public Class OrigemModelo
    Public Property X As Double
    Public Property Y As Double
    Public Property Z As Double
    Public Property VetorX As Double()
    Public Property VetorY As Double()
    Public Property VetorZ As Double()
End Class

Public Class MaterialModelo3D
    Public Property NomeAparencia As String
    Public Property NomeCategoria As String
    Public Property NomeMaterial As String
    Public Property Espessura As String
End Class

Public Class ClasseModelo3D
    Public Property ActiveOccurencce As Inventor.ComponentOccurrence
    Public Property UnicID As String
    Public Property FullFileName As String
    Public Property DisplayName As String
    Public Property Coordenadas As List(Of Double)
    Public Property Indices As List(Of Integer)
    Public Property CorModelo As CorObjeto
End Class

Public Class CorObjeto
    Public Property NomeCor As String
    Public Property R As String
    Public Property G As String
    Public Property B As String
    Public Property Opacidade As Double
End Class
End Namespace
