Imports System.ComponentModel
Imports ExportIFC_API

''' <summary>
''' Opens an assembly description through the Inventor stand-in and exports it as the caller does.
''' </summary>
Module Apoio
    Function Abrir(Xml As String) As Inventor.Application
        Dim arquivo = IO.Path.GetTempFileName()
        IO.File.WriteAllText(arquivo, Xml)
        Dim app As New Inventor.Application
        app.Documents.Open(arquivo)
        Return app
    End Function

    Function Exportar(Xml As String, Optional Info As ClasseInfoExportIFC = Nothing,
                      Optional Propriedades As List(Of PropriedadeArquivos.ClassePropriedadeArquivos) = Nothing,
                      Optional Elementos As List(Of ClasseElementosIFC) = Nothing, Optional Processo As BackgroundWorker = Nothing,
                      Optional Flags As Boolean = False, Optional Surface As Boolean = False, Optional Material As Boolean = False,
                      Optional Conversao As String = "Occurrence", Optional Transform As Transform.TransformAssembly = Nothing) As ExportIFC_API.Main
        Dim app = Abrir(Xml)
        ExportIFC_API.Main.TransformMontagem = If(Transform, New Transform.TransformAssembly)
        ExportIFC_API.Main.NomeAbaPropriedades = "Inventor"
        Return New ExportIFC_API.Main(app, app.ActiveDocument, If(Info, New ClasseInfoExportIFC), If(Propriedades, New List(Of PropriedadeArquivos.ClassePropriedadeArquivos)),
                        Processo, If(Elementos, New List(Of ClasseElementosIFC)), Flags, Flags, Flags, Surface, Material, 0.01, Conversao)
    End Function

    ''' <summary>
    ''' The lines of the export that hold Text.
    ''' </summary>
    Function Linhas(Exportacao As ExportIFC_API.Main, Text As String) As List(Of String)
        Return Exportacao.ArquivoIFC.Where(Function(l) l.Contains(Text)).ToList
    End Function

    ''' <summary>
    ''' The id ("#N") of a line.
    ''' </summary>
    Function Id(Linha As String) As String
        Return Linha.Substring(0, Linha.IndexOf("="))
    End Function

    ''' <summary>
    ''' An occurrence of a part with one square face of 1 cm.
    ''' </summary>
    Function Peca(Nome As String, Optional Atributos As String = "", Optional Arquivo As String = "Plate", Optional Conteudo As String = "") As String
        Return $"<occurrence name=""{Nome}"" {Atributos}><part file=""C:\Models\{Arquivo}.ipt"" material=""Steel"">{Conteudo}" &
               "<body vertices=""0 0 0  1 0 0  1 1 0  0 1 0"" faces=""1 2 3 4""/></part></occurrence>"
    End Function

    Function SubMontagem(Nome As String, Atributos As String, ParamArray Ocorrencias As String()) As String
        Return $"<occurrence name=""{Nome}"" {Atributos}><assembly file=""C:\Models\{Nome.Split(":")(0)}.iam"">{String.Concat(Ocorrencias)}</assembly></occurrence>"
    End Function

    Function Montagem(ParamArray Ocorrencias As String()) As String
        Return $"<assembly file=""C:\Models\Frame.iam"" name=""Frame.iam""><ucs name=""Base"" origin=""100 0 0""/>{String.Concat(Ocorrencias)}</assembly>"
    End Function

    ''' <summary>
    ''' The origin, axis and reference direction of the placement of the first line that holds
    ''' Text, each as written in its IFCCARTESIANPOINT or IFCDIRECTION.
    ''' </summary>
    Function Posicao(Exportacao As ExportIFC_API.Main, Text As String) As String()
        Dim linha = Function(i As String) Exportacao.ArquivoIFC.First(Function(l) l.StartsWith(i & "="))
        Dim local = linha(Linhas(Exportacao, Text)(0).Split(","c)(5))
        Dim eixos = linha(local.Split(","c)(1).TrimEnd(")"c, ";"c)).Split("("c, ","c, ")"c).Skip(1).Take(3)
        Return eixos.Select(Function(i) linha(i).Substring(linha(i).IndexOf("(("))).ToArray
    End Function
End Module
