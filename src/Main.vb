' Turns an Inventor assembly into a tree of ClasseOcorrencia nodes and hands that tree, with
' per-document property lists, to Metodos, which writes the IFC lines and builds the report. All
' of this runs in the constructor. It first stores the export options in module-level settings,
' which the helper methods read later. It then counts occurrences for progress and collects the
' file names of substitute documents. Next it reads the configured properties and builds the tree
' recursively through NovaEstrutura, where each kept occurrence gets a placement, a material, a
' color and a triangle mesh. Read failures go into RelatorioLocal as excluded files, and that list
' is merged into the Metodos report at the end.
Imports System.ComponentModel
Imports ExportIFC_API.InfoModelo3d

Public Class Main
    Shared Property NomeAbaPropriedades As String
    Shared Property TransformMontagem As Transform.TransformAssembly
    ''' <summary>
    ''' Optional worker. When it is Nothing, every progress report and cancellation check in this
    ''' class is skipped.
    ''' </summary>
    Property ProcessoGeral As BackgroundWorker

    ''' <summary>
    ''' Replaced by the Metodos output only when TotalOcc &gt; 0. Otherwise it stays an empty list.
    ''' </summary>
    Property ArquivoIFC As New List(Of String)
    ''' <summary>
    ''' Stays Nothing unless Metodos ran. RelatorioLocal gathers the steps and exclusions found
    ''' while the tree is read.
    ''' </summary>
    Property Relatorio As ClasseReport
    Property RelatorioLocal As ClasseReport

    ''' <summary>
    ''' Progress denominator. For each referenced document, it adds the number of occurrences that
    ''' reference it.
    ''' </summary>
    Private TotalOcc As Integer

    Private C_InfoExportIFC As ClasseInfoExportIFC
    Private ListaOpenDocs As List(Of ExportIFC_API.InfoModelo3d.ClasseOcorrencia)
    Private ClassePropriedadeModelos As List(Of PropriedadeArquivos.ClassePropriedadeArquivos)

    Enum tiposUnidadesEnum
        Texto
        Comprimento
        Area
        Volume
        Massa
        Data
    End Enum
#Region "Esse bloco le toda estrutura de montagem e subs converte para classe ocorrecia."
    ''' <summary>
    ''' Full file names of documents placed as substitute occurrences, each stored once.
    ''' ReadFullfileName looks names up here.
    ''' </summary>
    Private ListaDocSubs As List(Of String)
    ''' <summary>
    ''' Counts every occurrence that NovaEstrutura visits at any depth, skipped ones included. It is
    ''' never reset, so one instance covers one run.
    ''' </summary>
    Private Contador As Integer
    Private Porcentagem As Double
    Private MontagemPrincipal As Inventor.AssemblyDocument


    ''' <summary>
    ''' The work runs in order: store the settings, count, read the properties, build the tree, then
    ''' write the IFC. The helpers read the settings, so the settings must be stored before
    ''' NovaEstrutura runs.
    ''' </summary>
    Public Sub New(ByVal InventorApp As Inventor.Application,
     ByVal ActiveAssembly As Inventor.AssemblyDocument,
     ByVal ClasseInfo As ClasseInfoExportIFC,
     ByVal ClasseProp As List(Of PropriedadeArquivos.ClassePropriedadeArquivos),
     ByVal Processo As BackgroundWorker,
     ByVal ElementosIFC As List(Of ClasseElementosIFC),
     ByVal incluirOccInvisivel As Boolean, ByVal incluirOccReferencia As Boolean,
     ByVal incluirOccFantasma As Boolean, ByVal IncluirWorkSurface As Boolean,
     ByVal IncluirMaterialLayer As Boolean, ByVal fatorTolerancia As Double, ByVal TipoConversao As String)

        ' The module-level settings set here are read without qualification by NovaEstrutura,
        ' ReadOccurrence, OccurrenceModel3D and GetColorModel.
        ModuleGeral.ThisApplication = InventorApp
        MontagemPrincipal = ActiveAssembly
        ClassePropriedadeModelos = ClasseProp
        Porcentagem = 0
        TotalOcc = 0
        ProcessoGeral = Processo
        C_InfoExportIFC = ClasseInfo

        ModuleGeral.IncluirOcorrenciaInvisivel = incluirOccInvisivel
        ModuleGeral.IncluirOcorrenciaReferencia = incluirOccReferencia
        ModuleGeral.IncluirOcorrenciaFantasma = incluirOccFantasma
        ModuleGeral.IncluirSurface = IncluirWorkSurface
        ModuleGeral.IncluirMaterial = IncluirMaterialLayer
        ModuleGeral.Fator = fatorTolerancia
        ModuleGeral.ConversionType = TipoConversao
        ListaDocSubs = New List(Of String)
        ' Created before any read, so that the catch blocks in the helpers always have a report to
        ' add to.
        RelatorioLocal = New ClasseReport

        If ProcessoGeral IsNot Nothing Then
            Funcoes.ReportStep(RelatorioLocal, "Reading properties")
            ProcessoGeral.ReportProgress(0, {"Reading properties, please wait..."})
        End If

        ' AllReferencedOccurrences returns the occurrences of any depth that reference oDoc.
        ' Summing their counts over all referenced documents gives TotalOcc.
        For Each oDoc As Inventor.Document In ActiveAssembly.AllReferencedDocuments
            Dim oOccs As Inventor.ComponentOccurrencesEnumerator = ActiveAssembly.ComponentDefinition.Occurrences.AllReferencedOccurrences(oDoc)
            Dim ListaOccs = From f As Inventor.ComponentOccurrence In oOccs Where f.IsSubstituteOccurrence.Equals(True)

            For Each f As Inventor.ComponentOccurrence In ListaOccs
                ' The Contains check keeps each substitute document's file name in the list only
                ' once.
                If Not ListaDocSubs.Contains(f.Definition.Document.InventorDocument.FullFileName) Then
                    ListaDocSubs.Add(f.Definition.Document.InventorDocument.FullFileName)
                End If
            Next

            TotalOcc += oOccs.Count
        Next

        Dim massaGeral As Double = ActiveAssembly.ComponentDefinition.MassProperties.Mass
        ' Builds one property entry for each referenced document, keyed by ReadFullfileName, for
        ' Metodos to match against the tree.
        Dim ListaPropriedades As List(Of PropriedadeArquivos.Class_PropOcorrencia) = CriarListaProp(ActiveAssembly.AllReferencedDocuments)

        ' The root node only gets a DisplayName. The top-level occurrences become its
        ' SubOcorrencias.
        Dim ModeloPrincipal As New InfoModelo3d.ClasseOcorrencia
        ModeloPrincipal.DisplayName = ActiveAssembly.DisplayName

        NovaEstrutura(ActiveAssembly.ComponentDefinition.Occurrences, ModeloPrincipal)

        ' After a cancelled traversal the constructor returns early, so ArquivoIFC stays empty and
        ' Relatorio stays Nothing.
        If ProcessoGeral IsNot Nothing Then
            If ProcessoGeral.CancellationPending = True Then
                Exit Sub
            End If
        End If

        If ProcessoGeral IsNot Nothing Then
            Funcoes.ReportStep(RelatorioLocal, "Starting to record the IFC file")
            ProcessoGeral.ReportProgress(0, {"Writing IFC File", ""})
        End If
        ' With no occurrences counted, Metodos is never created, and Relatorio stays Nothing.
        If TotalOcc > 0 Then
            ' Metodos receives the whole tree, the property list, the options, the worker, the IFC
            ' elements and TotalOcc. Its IFC and Report are read right after construction.
            Dim C_metodos As New Metodos(ModeloPrincipal, ListaPropriedades, C_InfoExportIFC, ProcessoGeral, ElementosIFC, TotalOcc)
            Funcoes.ReportStep(RelatorioLocal, "Finishing to record the IFC file")
            ArquivoIFC = C_metodos.IFC
            ' The local exclusions and steps are appended after the entries Metodos already holds.
            ' This includes the "Finishing" step added just above.
            C_metodos.Report.ListaArquivosExcluidos.AddRange(RelatorioLocal.ListaArquivosExcluidos)
            C_metodos.Report.ListaSteps.AddRange(RelatorioLocal.ListaSteps)

            Relatorio = C_metodos.Report
        End If


    End Sub



    ''' <summary>
    ''' Recursive step. Each kept occurrence in Ocorrencias is converted and added to
    ''' i.SubOcorrencias. Occurrences with no descriptor, a missing reference, or that are
    ''' suppressed are skipped. Reference and invisible occurrences are skipped unless their options
    ''' are set. Phantom and substitute wrappers can be dissolved, so that their children attach to
    ''' i directly.
    ''' </summary>
    Private Sub NovaEstrutura(ByVal Ocorrencias As Inventor.ComponentOccurrences,
                              ByVal i As InfoModelo3d.ClasseOcorrencia)
        For Each Occ As Inventor.ComponentOccurrence In Ocorrencias
            If ProcessoGeral IsNot Nothing Then
                If ProcessoGeral.CancellationPending = True Then
                    Exit Sub
                End If
            End If
            ' Every skip jumps to proximo, so skipped occurrences still advance the progress
            ' counter.
            If Occ.ReferencedDocumentDescriptor Is Nothing Then
                GoTo proximo
            End If
            If Occ.ReferencedDocumentDescriptor.ReferenceMissing Then GoTo proximo
            If Occ.Suppressed Then GoTo proximo
            If Not Occ.Suppressed Then
                ' Reference occurrences are dropped unless IncluirOcorrenciaReferencia is set.
                ' Invisible ones are dropped unless IncluirOcorrenciaInvisivel is set.
                If Occ.Reference.Equals(True) And Not IncluirOcorrenciaReferencia Then GoTo proximo
                If Occ.Visible.Equals(False) And Not IncluirOcorrenciaInvisivel Then GoTo proximo

                '#### READ OCCURRENCE
                Dim OccConvertida As ClasseOcorrencia = ReadOccurrence(Occ)
                ' ReadOccurrence returns Nothing after any exception. The occurrence is then
                ' logged as excluded, and its children are never visited.
                If OccConvertida Is Nothing Then
                    RelatorioLocal.ListaArquivosExcluidos.Add(New ClasseReport.ArquivosExcluidos With {.Motivo = "General error on try to read occurrence",
                                                                                                                     .Nome = Occ.Name})
                Else
                    ' The children are converted before OccConvertida is added to i, so the parent
                    ' receives a node whose subtree is already complete.
                    If Occ.SubOccurrences.Count > 0 Then
                        Select Case Occ.SubOccurrences.Count
                            ' With exactly one child that is a substitute, and phantoms not
                            ' included, the child is added directly to i. GoTo then skips adding
                            ' Occ itself, so the substitute takes its parent's place in the tree.
                            Case = 1
                                If Not IncluirOcorrenciaFantasma Then
                                    If Occ.SubOccurrences(1).IsSubstituteOccurrence Then
                                        NovaEstrutura(Occ.SubOccurrences, i)
                                        GoTo proximo
                                    Else
                                        NovaEstrutura(Occ.SubOccurrences, OccConvertida)
                                    End If
                                Else
                                    NovaEstrutura(Occ.SubOccurrences, OccConvertida)
                                End If
                            Case Else
                                ' With two or more children, a phantom-BOM occurrence is dissolved
                                ' unless IncluirOcorrenciaFantasma is set. Its children hang on i,
                                ' and the phantom node is not added.
                                If Occ.BOMStructure = Inventor.BOMStructureEnum.kPhantomBOMStructure Then
                                    If Not IncluirOcorrenciaFantasma Then
                                        NovaEstrutura(Occ.SubOccurrences, i)
                                        GoTo proximo
                                    Else
                                        NovaEstrutura(Occ.SubOccurrences, OccConvertida)
                                    End If
                                Else
                                    NovaEstrutura(Occ.SubOccurrences, OccConvertida)
                                End If
                        End Select
                    End If
                    i.SubOcorrencias.Add(OccConvertida)
                End If

            End If

' Example: Contador 50 with TotalOcc 200 reports 25. A Contador above TotalOcc is clamped to 100.
' With TotalOcc 0, the Double division gives Infinity, which also takes the 100 branch.
proximo:
            If ProcessoGeral IsNot Nothing Then
                Contador += 1
                Porcentagem = (Contador / TotalOcc) * 100
                If Porcentagem > 100 Then
                    ProcessoGeral.ReportProgress(100)
                Else
                    ProcessoGeral.ReportProgress(CInt(Porcentagem))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds one node with type, name, file id, material, mesh and placement. Any exception
    ''' returns Nothing, and NovaEstrutura then logs the occurrence as excluded.
    ''' </summary>
    Private Function ReadOccurrence(ByVal occ As Inventor.ComponentOccurrence) As ClasseOcorrencia
        Try


            Dim punto As Inventor.Point = Nothing
            Dim vecx As Inventor.Vector = Nothing
            Dim vecy As Inventor.Vector = Nothing
            Dim vecz As Inventor.Vector = Nothing
            ' Fills the origin and the three axis vectors from the occurrence's placement matrix.
            ' These are used as they are when no user coordinate system is named.
            occ.Transformation.GetCoordinateSystem(punto, vecx, vecy, vecz)

            ' With a named user coordinate system, the occurrence matrix is transformed by that
            ' system's matrix, and origin and axes are then read from the combined matrix. A name
            ' left Nothing counts as "", as no system.
            If C_InfoExportIFC.UCSName <> "" Then
                ' The named system is looked up on the application's active document, not on
                ' MontagemPrincipal. If the active document is not an assembly, or the name is
                ' unknown, the exception ends in the catch.
                Dim asm As Inventor.AssemblyDocument = ThisApplication.ActiveDocument

                Dim oUCS As Inventor.UserCoordinateSystem = asm.ComponentDefinition.UserCoordinateSystems(C_InfoExportIFC.UCSName)

                Dim oEntityMatrix As Inventor.Matrix = oUCS.Transformation

                Dim oMatrix As Inventor.Matrix = occ.Transformation
                oMatrix.TransformBy(oEntityMatrix)

                ' The world origin is mapped through the combined matrix to get punto.
                ' GetCoordinateSystem then overwrites the axis vectors from that same matrix.
                Dim oPoint As Inventor.Point = ThisApplication.TransientGeometry.CreatePoint(0, 0, 0)
                oPoint.TransformBy(oMatrix)
                punto = oPoint

                oMatrix.GetCoordinateSystem(oPoint, vecx, vecy, vecz)
            End If

            Dim oOccurence As New InfoModelo3d.ClasseOcorrencia

            oOccurence.TipoDocumento = occ.DefinitionDocumentType
            oOccurence.IsSubstitute = occ.IsSubstituteOccurrence
            oOccurence.DisplayName = occ._DisplayName
            oOccurence.InfoMaterial = GetMaterialModel(occ)
            oOccurence.Geometria = OccurrenceModel3D(occ)
            oOccurence.Name = occ.Name
            oOccurence.UnicID = occ.Definition.Document.InventorDocument.FullFileName
            ' Inventor API lengths are in centimeters, so multiplying by 10 gives millimeters. For
            ' example, X = 2.5 becomes 25. The axis vectors are unit directions and are left
            ' unscaled.
            oOccurence.Origem = New InfoModelo3d.OrigemModelo With
                                    {
                                     .X = punto.X * 10D,
                                     .Y = punto.Y * 10D,
                                     .Z = punto.Z * 10D,
                                     .VetorX = New Double() {vecx.X, vecx.Y, vecx.Z},
                                     .VetorY = New Double() {vecy.X, vecy.Y, vecy.Z},
                                     .VetorZ = New Double() {vecz.X, vecz.Y, vecz.Z}
                                     }

            ' When phantoms are included, the substitute flag is cleared, so these nodes are
            ' treated downstream as ordinary occurrences.
            If IncluirOcorrenciaFantasma Then
                oOccurence.IsSubstitute = False
            End If

            If occ.IsSubstituteOccurrence Then
                ' The parent is read with the same method. It gets its own ParentOccurrence only
                ' if it is itself a substitute. A failure there only leaves ParentOccurrence as
                ' Nothing.
                oOccurence.ParentOccurrence = ReadOccurrence(occ.ParentOccurrence)
            End If

            Return oOccurence
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing for any non-part occurrence. For parts, it returns the appearance, material
    ''' category, material name and sheet-metal thickness.
    ''' </summary>
    Private Function GetMaterialModel(ByVal Ocorrencia As Inventor.ComponentOccurrence) As InfoModelo3d.MaterialModelo3D
        Try
            Dim material As InfoModelo3d.MaterialModelo3D

            If Ocorrencia.DefinitionDocumentType <> Inventor.DocumentTypeEnum.kPartDocumentObject Then Return Nothing

            Dim oOcc As Inventor.PartDocument = Ocorrencia.Definition.Document
            Dim tipoMaterial As Object = Nothing


            ' A material with no category is recorded under the marker "$" instead of a category
            ' name.
            If oOcc.ActiveMaterial.Category Is Nothing Then
                tipoMaterial = "$"
            Else
                tipoMaterial = oOcc.ActiveMaterial.CategoryName
            End If

            Dim valorEspessura As String = Nothing
            ' This subtype check guards the cast to SheetMetalComponentDefinition on the next
            ' line.
            If oOcc.DocumentSubType.DocumentSubTypeID = "{9C464203-9BAE-11D3-8BAD-0060B0CE6BB4}" Then
                Dim tk As Inventor.SheetMetalComponentDefinition = oOcc.ComponentDefinition
                ' Thickness is in centimeters, so multiplying by 10 gives millimeters. The number
                ' becomes text in the current culture, and Replace swaps a decimal comma for a
                ' dot. For example, 0.15 becomes 1.5, which is "1,5" in a comma-decimal locale and
                ' ends up as "1.5".
                valorEspessura = Replace(tk.Thickness.Value * 10, ",", ".")
            Else
                ' Assigning 0 to a String stores "0" as the thickness of parts that are not sheet
                ' metal.
                valorEspessura = 0
            End If

            material = New InfoModelo3d.MaterialModelo3D With {
                    .NomeAparencia = oOcc.ActiveAppearance.DisplayName,
                    .NomeCategoria = tipoMaterial,
                    .NomeMaterial = oOcc.ActiveMaterial.DisplayName,
                    .Espessura = valorEspessura
                    }

            Return material

        Catch ex As Exception
            ' A failure is logged as excluded, but the occurrence itself is still kept, with
            ' InfoMaterial set to Nothing.
            RelatorioLocal.ListaArquivosExcluidos.Add(New ClasseReport.ArquivosExcluidos With {.Motivo = "Error in material collection",
                                                                                               .Nome = Ocorrencia.Name})
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Reading Mass is the whole body of this method. It only matters through the catch, which logs
    ''' an occurrence whose mass cannot be read.
    ''' </summary>
    Private Sub UpdateMass(ByVal Ocorrencia As Inventor.ComponentOccurrence)
        Try
            Dim a As Double = Ocorrencia.MassProperties.Mass

        Catch ex As Exception
            RelatorioLocal.ListaArquivosExcluidos.Add(New ClasseReport.ArquivosExcluidos With {.Motivo = "Error in update mass occurrence",
                                                                                               .Nome = Ocorrencia.Name})
        End Try
    End Sub

    Private Function GetColorModel(ByVal Ocorrencia As Inventor.ComponentOccurrence) As InfoModelo3d.CorObjeto
        Try
            ' In "Document Model" mode, a part takes its document's active appearance. An assembly
            ' occurrence falls through to the occurrence's own appearance at the end.
            If ConversionType = "Document Model" Then
                If Ocorrencia.DefinitionDocumentType = Inventor.DocumentTypeEnum.kPartDocumentObject Then
                    Return Funcoes.ReadColorObject(Ocorrencia.Definition.Document.ActiveAppearance)
                End If

            Else
                Dim oasset As Inventor.Asset = Nothing

                Dim pai As Inventor.ComponentOccurrence = Ocorrencia.ParentOccurrence
                ' The nearest ancestor with an override appearance wins, and its appearance
                ' overrides the occurrence's own.
                While pai IsNot Nothing
                    If pai.AppearanceSourceType = Inventor.AppearanceSourceTypeEnum.kOverrideAppearance Then
                        oasset = pai.Appearance
                        Exit While
                    End If
                    pai = pai.ParentOccurrence
                End While

                If oasset Is Nothing Then
                    Return Funcoes.ReadColorObject(Ocorrencia.Appearance)
                Else
                    Return Funcoes.ReadColorObject(oasset)
                End If
            End If
        Catch ex As Exception
            RelatorioLocal.ListaArquivosExcluidos.Add(New ClasseReport.ArquivosExcluidos With {.Motivo = "Error collecting the color of occurrence",
                                                                                               .Nome = Ocorrencia.Name})
        End Try

        ' Reached after an error, and in "Document Model" mode for non-part occurrences. It uses
        ' the occurrence's own appearance.
        Return Funcoes.ReadColorObject(Ocorrencia.Appearance)
    End Function

    ''' <summary>
    ''' Builds one entry for each document, holding a copy of every configured property whose value
    ''' can be read. A property whose read returns Nothing is left out of that document's entry.
    ''' </summary>
    Private Function CriarListaProp(ByVal ListaDocumentos As Inventor.DocumentsEnumerator) As List(Of PropriedadeArquivos.Class_PropOcorrencia)
        Dim ListaDadosModelos As New List(Of PropriedadeArquivos.Class_PropOcorrencia)
        ' item is untyped, so DisplayName and PropertySets below are resolved by late binding.
        Dim item

        For Each item In ListaDocumentos

            Dim NovoModelo As New PropriedadeArquivos.Class_PropOcorrencia With {
                                                                        .DisplayName = item.DisplayName,
                                                                        .UnicID = ReadFullfileName(item)
                                                                        }
            For Each Propriedade In ClassePropriedadeModelos
                If Not IsNothing(Funcoes.readPropertySets(item.PropertySets,
                                                          Propriedade.Categoria,
                                                          Propriedade.PropriedadeDefaut)) Then
                    ' Each kept property carries the configured names and type, plus the value
                    ' read from the document. readPropertySets runs a second time here to get that
                    ' value.
                    NovoModelo.ClasseProp.Add(New PropriedadeArquivos.ClassePropriedadeArquivos With {
                                    .Categoria = Propriedade.Categoria,
                                    .PropriedadeAlterada = Propriedade.PropriedadeAlterada,
                                    .PropriedadeDefaut = Propriedade.PropriedadeDefaut,
                                    .TipoPropriedade = Propriedade.TipoPropriedade,
                                    .Valor = Funcoes.readPropertySets(item.PropertySets, Propriedade.Categoria, Propriedade.PropriedadeDefaut)
                                               })
                End If
            Next

            ListaDadosModelos.Add(NovoModelo)
        Next

        Return ListaDadosModelos

    End Function

    ''' <summary>
    ''' Combines the facets of the visible work-surface bodies, when IncluirSurface is set and the
    ''' definition is not an assembly, with those of the visible solid bodies. Together they form
    ''' one mesh with a flat x, y, z coordinate list and a shared index list. Cancellation returns
    ''' Nothing, which leaves the node without geometry.
    ''' </summary>
    Private Function OccurrenceModel3D(ByVal Occurrence As Inventor.ComponentOccurrence) As InfoModelo3d.ClasseModelo3D
        Dim ListaCoordenadas As New List(Of Double)
        Dim ListaIndices As New List(Of Integer)

        Dim VertexCount As Long
        Dim FacetCount As Long
        Dim VertexCoordinates() As Double = New Double() {}
        Dim NormalVectors() As Double = New Double() {}
        Dim VertexIndices() As Integer = New Integer() {}
        Dim TextureCoordinates() As Double = New Double() {}
        ' Running index offset. Example: the first body's indices run 1..8, so Max is 8. The next
        ' body's index 1 is then stored as 9 and points just past the first body's eight vertices.
        Dim Deslocamento As Integer = 0

        If IncluirSurface Then
            If Not Occurrence.DefinitionDocumentType = Inventor.DocumentTypeEnum.kAssemblyDocumentObject Then

                For Each oWorkSurface As Inventor.WorkSurface In Occurrence.Definition.WorkSurfaces
                    If ProcessoGeral IsNot Nothing Then
                        If ProcessoGeral.CancellationPending = True Then
                            Return Nothing
                        End If
                    End If
                    For Each oSurfaceBody As Inventor.SurfaceBody In oWorkSurface.SurfaceBodies
                        If oSurfaceBody.Visible = True Then
                            ' Calculate the facets for the current surface body. Fator is passed as
                            ' the facet tolerance: a smaller value gives a finer mesh with more
                            ' coordinates.
                            oSurfaceBody.CalculateFacetsAndTextureMap(Fator,
                                                                      VertexCount, FacetCount,
                                                                      VertexCoordinates,
                                                                      NormalVectors,
                                                                      VertexIndices,
                                                                      TextureCoordinates)
                            ' The guard also keeps VertexIndices.Max from running on an empty
                            ' array, which would throw.
                            If FacetCount > 0 Then
                                For Each coord In VertexCoordinates
                                    ' Coordinates are rounded to 4 decimals and stay in Inventor's
                                    ' units. Unlike the origin in ReadOccurrence, no factor of 10
                                    ' is applied.
                                    ListaCoordenadas.Add(Math.Round(coord, 4))
                                Next

                                For Each valor In VertexIndices
                                    ListaIndices.Add(valor + Deslocamento)
                                Next

                                Deslocamento += VertexIndices.Max
                            End If
                        End If
                    Next
                Next
            End If
        End If

        ' Solid bodies are processed after the work surfaces, so their indices continue from the
        ' offset the surfaces left.
        For Each oSurfaceBody As Inventor.SurfaceBody In Occurrence.Definition.SurfaceBodies
            If ProcessoGeral IsNot Nothing Then
                If ProcessoGeral.CancellationPending = True Then
                    Return Nothing
                End If
            End If

            If oSurfaceBody.Visible = True Then
                ' Calculate the facets for the current surface body.
                oSurfaceBody.CalculateFacetsAndTextureMap(Fator,
                                                          VertexCount, FacetCount,
                                                          VertexCoordinates,
                                                          NormalVectors,
                                                          VertexIndices,
                                                          TextureCoordinates)


                If FacetCount > 0 Then
                    For Each coord In VertexCoordinates
                        ListaCoordenadas.Add(Math.Round(coord, 4))
                    Next

                    For Each valor In VertexIndices
                        ListaIndices.Add(valor + Deslocamento)
                    Next

                    Deslocamento += VertexIndices.Max
                End If

            End If
        Next


        ' The live Inventor occurrence is kept in ActiveOccurencce next to the extracted data. The
        ' color comes from GetColorModel, which reads the appearance source and, in the
        ' non-document mode, looks through the ancestors for an override.
        Dim model3D As New InfoModelo3d.ClasseModelo3D With {
                .ActiveOccurencce = Occurrence,
                .UnicID = ReadFullfileName(Occurrence.Definition.Document),
                .FullFileName = ReadFullfileName(Occurrence.Definition.Document),
                .DisplayName = Occurrence._DisplayName,
                .Coordenadas = ListaCoordenadas,
                .Indices = ListaIndices,
                .CorModelo = GetColorModel(Occurrence)
                }

        Return model3D

    End Function

    ''' <summary>
    ''' Same mesh building as OccurrenceModel3D, but it starts from a part document. Work surfaces
    ''' are included without any assembly check, and no color or occurrence is attached.
    ''' </summary>
    Private Function GetClasseModelo3D(ByVal Modelo3D As Inventor.PartDocument) As InfoModelo3d.ClasseModelo3D
        Dim ListaCoordenadas As New List(Of Double)
        Dim ListaIndices As New List(Of Integer)

        Dim VertexCount As Long
        Dim FacetCount As Long
        Dim VertexCoordinates() As Double = New Double() {}
        Dim NormalVectors() As Double = New Double() {}
        Dim VertexIndices() As Integer = New Integer() {}
        Dim TextureCoordinates() As Double = New Double() {}
        ' Deslocamento carries the running index offset across work surfaces and solid bodies, so the
        ' order of the two loops must match the order of the coordinates.
        Dim Deslocamento As Integer = 0

        If IncluirSurface Then

            For Each oWorkSurface As Inventor.WorkSurface In Modelo3D.ComponentDefinition.WorkSurfaces
                If ProcessoGeral IsNot Nothing Then
                    If ProcessoGeral.CancellationPending = True Then
                        Return Nothing
                    End If
                End If
                For Each oSurfaceBody As Inventor.SurfaceBody In oWorkSurface.SurfaceBodies
                    If oSurfaceBody.Visible = True Then
                        ' Calculate the facets for the current surface body.
                        oSurfaceBody.CalculateFacetsAndTextureMap(Fator,
                                                                  VertexCount, FacetCount,
                                                                  VertexCoordinates,
                                                                  NormalVectors,
                                                                  VertexIndices,
                                                                  TextureCoordinates)
                        If FacetCount > 0 Then
                            For Each coord In VertexCoordinates
                                ListaCoordenadas.Add(Math.Round(coord, 4))
                            Next

                            For Each valor In VertexIndices
                                ListaIndices.Add(valor + Deslocamento)
                            Next

                            Deslocamento += VertexIndices.Max
                        End If
                    End If
                Next
            Next

        End If

        For Each oSurfaceBody As Inventor.SurfaceBody In Modelo3D.ComponentDefinition.SurfaceBodies
            If ProcessoGeral IsNot Nothing Then
                If ProcessoGeral.CancellationPending = True Then
                    Return Nothing
                End If
            End If

            If oSurfaceBody.Visible = True Then
                ' Calculate the facets for the current surface body.
                oSurfaceBody.CalculateFacetsAndTextureMap(Fator,
                                                          VertexCount, FacetCount,
                                                          VertexCoordinates,
                                                          NormalVectors,
                                                          VertexIndices,
                                                          TextureCoordinates)

                If FacetCount > 0 Then
                    For Each coord In VertexCoordinates
                        ListaCoordenadas.Add(Math.Round(coord, 4))
                    Next

                    For Each valor In VertexIndices
                        ListaIndices.Add(valor + Deslocamento)
                    Next

                    Deslocamento += VertexIndices.Max
                End If
            End If
        Next


        Dim model3D As New InfoModelo3d.ClasseModelo3D With {
            .UnicID = ReadFullfileName(Modelo3D),
            .FullFileName = ReadFullfileName(Modelo3D),
            .DisplayName = Modelo3D.DisplayName,
            .Coordenadas = ListaCoordenadas,
            .Indices = ListaIndices}
        Return model3D

    End Function

    ''' <summary>
    ''' Returns the occurrence's part document. It tries to activate the level-of-detail
    ''' representation named by the occurrence's reference, then to switch to the document of the
    ''' active model state. If any step throws, the original definition document is returned.
    ''' </summary>
    Private Function SetPartDocument(ByVal Ocorrencia As Inventor.ComponentOccurrence) As Inventor.Document
        Dim Document As Inventor.PartDocument = Ocorrencia.Definition.Document
        Dim Solido As Inventor.DerivedPartComponent = Nothing
        Dim NomeModelo As String = Document.DisplayName

        ' A single derived-part component is kept only if it has a referenced file and at least
        ' one solid body. Otherwise Solido is reset to Nothing.
        If Document.ComponentDefinition.ReferenceComponents.DerivedPartComponents.Count = 1 Then
            Solido = Document.ComponentDefinition.ReferenceComponents.DerivedPartComponents(1)
            If IsNothing(Solido.SolidBodies) Then
                Solido = Nothing
            Else
                If IsNothing(Solido.ReferencedFile) Or Solido.SolidBodies.Count = 0 Then Solido = Nothing
            End If
        End If

        Dim ModeloPeca As Inventor.PartComponentDefinition = Document.ComponentDefinition

        Dim nomeVistaActive As String = ModeloPeca.RepresentationsManager.ActiveDesignViewRepresentation.Name

        Try
            Dim activeRepresentation As String = Ocorrencia.DefinitionReference.ImmediateOccurrences(1).ActiveLevelOfDetailRepresentation
            ModeloPeca.RepresentationsManager.LevelOfDetailRepresentations(activeRepresentation).Activate()
            Dim ModeloFilho As Object = ModeloPeca.ModelStates.Item(Document.ModelStateName)
            Document = ModeloFilho.Document
            ModeloPeca = Document.ComponentDefinition
        Catch ex As Exception
            Exit Try
        End Try

        Return Document
    End Function


    ''' <summary>
    ''' Find compares with Equals, so a match is a string equal to oPart.FullFileName. The result is
    ''' therefore that name in both branches.
    ''' </summary>
    Private Function ReadFullfileName(ByVal oPart As Inventor.Document) As String
        Dim PrimeiraOcr As String = ListaDocSubs.Find(Function(x) x.Equals(oPart.FullFileName))
        If PrimeiraOcr IsNot Nothing Then Return PrimeiraOcr
        Return oPart.FullFileName
    End Function


#End Region


End Class
