Imports System.ComponentModel
Imports System.Xml.Serialization
Imports ExportIFC_API

''' <summary>
''' The export settings, read with XmlSerializer; the properties carry the library's own names.
''' </summary>
Public Class Configuracao
    Public Property Info As New ClasseInfoExportIFC
    Public Property Propriedades As New List(Of PropriedadeArquivos.ClassePropriedadeArquivos)
    Public Property Elementos As New List(Of ClasseElementosIFC)
    Public Property TransformMontagem As New Transform.TransformAssembly
    Public Property NomeAbaPropriedades As String
    Public Property IncluirOcorrenciaInvisivel As Boolean
    Public Property IncluirOcorrenciaReferencia As Boolean
    Public Property IncluirOcorrenciaFantasma As Boolean
    Public Property IncluirSurface As Boolean
    Public Property IncluirMaterial As Boolean
    Public Property Fator As Double
    Public Property TipoConversao As String
End Class

''' <summary>
''' Does the caller's part: exports an assembly description, opened by the Inventor stand-in, to
''' the IFC file that the settings name, printing the progress and the report.
''' Usage: Example ASSEMBLY.xml SETTINGS.xml
''' </summary>
Module Programa
    Sub Main(args As String())
        Dim app As New Inventor.Application
        Dim montagem = app.Documents.Open(args(0))
        Dim config As Configuracao
        Using leitor = IO.File.OpenRead(args(1))
            config = CType(New XmlSerializer(GetType(Configuracao)).Deserialize(leitor), Configuracao)
        End Using

        Dim processo As New BackgroundWorker With {.WorkerReportsProgress = True, .WorkerSupportsCancellation = True}
        AddHandler processo.ProgressChanged, Sub(s, e) Console.WriteLine($"{e.ProgressPercentage,3}% {If(e.UserState Is Nothing, "", String.Join(" ", CType(e.UserState, String())))}")
        AddHandler Console.CancelKeyPress, Sub(s, e)
                                               e.Cancel = True
                                               processo.CancelAsync()
                                           End Sub

        ExportIFC_API.Main.TransformMontagem = config.TransformMontagem
        ExportIFC_API.Main.NomeAbaPropriedades = config.NomeAbaPropriedades
        Dim exportacao As New ExportIFC_API.Main(app, montagem, config.Info, config.Propriedades, processo, config.Elementos,
                                                 config.IncluirOcorrenciaInvisivel, config.IncluirOcorrenciaReferencia, config.IncluirOcorrenciaFantasma,
                                                 config.IncluirSurface, config.IncluirMaterial, config.Fator, config.TipoConversao)
        If exportacao.ArquivoIFC.Count = 0 OrElse processo.CancellationPending Then
            Console.WriteLine("Nothing was written: the assembly has no occurrences, or the export was cancelled.")
            Return
        End If

        IO.File.WriteAllLines(config.Info.NomeArquivo, exportacao.ArquivoIFC)
        Console.WriteLine($"Written: {config.Info.NomeArquivo}")
        For Each passo In exportacao.Relatorio.ListaSteps
            Console.WriteLine($"Step {passo.Time:HH:mm:ss} {passo.Description}")
        Next
        For Each excluido In exportacao.Relatorio.ListaArquivosExcluidos
            Console.WriteLine($"Excluded {excluido.Nome}: {excluido.Motivo}")
        Next
    End Sub
End Module
