''' <summary>
''' Holds one report: its date, the files excluded with the reason for each, and a timestamped list
''' of steps. The constructor creates both lists empty.
''' </summary>
Public Class ClasseReport
    Public Property DataRelatorio As DateTime
    Public Property ListaArquivosExcluidos As List(Of ArquivosExcluidos)
    Public Property ListaSteps As List(Of Steps)
    Public Sub New()
        ListaArquivosExcluidos = New List(Of ArquivosExcluidos)
        ListaSteps = New List(Of Steps)
    End Sub
    Public Class ArquivosExcluidos
        Public Property Nome As String
        Public Property Motivo As String
    End Class
    ''' <summary>
    ''' Entries come from ReportStep in funcoes.vb, which sets Time to the current local time.
    ''' </summary>
    Public Class Steps
        Public Property Description As String
        Public Property Time As DateTime
    End Class
End Class
