' Describes one occurrence by a unique ID, full file name, display name and occurrence name,
' together with a list of property records. Each record gives a value, a category, a default and a
' changed property name, and a unit type from Main.tiposUnidadesEnum. The constructor starts that
' list empty.
Imports System.Collections.Generic
Namespace PropriedadeArquivos
Public Class Class_PropOcorrencia
    Public Property UnicID As String
    Public Property FullFileName As String
    Public Property DisplayName As String
    Public Property NomeOcorrencia As String
    Public Property ClasseProp As List(Of ClassePropriedadeArquivos)
    Public Sub New()
        ClasseProp = New List(Of ClassePropriedadeArquivos)
    End Sub
End Class
Public Class ClassePropriedadeArquivos
    Public Property Valor As String
    Public Property Categoria As String
    Public Property PropriedadeDefaut As String
    Public Property PropriedadeAlterada As String
    Public Property TipoPropriedade As Main.tiposUnidadesEnum
End Class
End Namespace
