' Builds an IFC model as a list of STEP text lines from an assembly tree of occurrences, their
' property lists and export settings, and does all of it inside the constructor. The constructor
' first writes the fixed project, owner, site and building entities, then one property set for
' each occurrence that has properties. It then walks the tree: each sub-assembly becomes an
' element assembly aggregated with its children, and each leaf with coordinates becomes a placed
' element with shape, color, properties and optionally a material. Every entity builder takes the
' next number from the shared ID counter and appends its line to IFC, but nested builders run
' first, so lines arrive out of numeric order; ReordenaLista sorts them before Header and Foot
' wrap the data section. Fields such as IDOwnerHistory, IDGeometric and IDLocalPlaceament are set
' by the early builders and read by later ones, so that call order must hold.
Imports System.Reflection
Imports System.ComponentModel

Class Metodos
    ''' <summary>
    ''' Shared entity counter; a builder adds one and writes its line under the new value, so
    ''' numbers only grow during an export.
    ''' </summary>
    Private ID As Integer
    ''' <summary>
    ''' References in the "#n" form to the project, site, building, owner history, the site's local
    ''' placement and the geometric context, set by the builders that create them and reused by
    ''' later lines.
    ''' </summary>
    Private IDProject, IDSite, IDBuilding, IDOwnerHistory, IDLocalPlaceament, IDGeometric As String
    ''' <summary>
    ''' References of the top-level elements and assemblies, listed together in the single spatial
    ''' containment relation to the building.
    ''' </summary>
    Private ListaProxy As List(Of String)
    ''' <summary>
    ''' Export settings: names, descriptions, author, app version, output file name and IFC format,
    ''' which chooses between faceted BREP and triangulated geometry.
    ''' </summary>
    Dim InfoIFC As ClasseInfoExportIFC
    Private Porcent As Integer
    ''' <summary>
    ''' Elements matched by Name to choose the IFC class written for a leaf; a leaf with no match is
    ''' written as IFCBUILDINGELEMENTPROXY.
    ''' </summary>
    Private lstElementos As List(Of ClasseElementosIFC)
    Private Cont As Integer '--> Controlar Processo Cancelado
    Dim ListaGeralCores As List(Of ProcuraValores.ProcuraCor)
    ''' <summary>
    ''' Pairs each occurrence UnicID with the reference of its property set, so elements written
    ''' later can be linked to it.
    ''' </summary>
    Dim ListaGeralPropriedades As List(Of ProcuraValores.ClassePropriedades)
    Private TotalOcc As Integer
    ''' <summary>
    ''' The output lines; entity lines begin with "#n=" until Header and Foot add the STEP wrapper.
    ''' </summary>
    Property IFC As List(Of String)
    Public Property ProcessoGeral As BackgroundWorker
    Public Property Report As ClasseReport

    ''' <summary>
    ''' Runs the whole export, so IFC holds the finished file when it returns. A cancellation
    ''' returns before ReordenaLista, Header and Foot, leaving only unsorted entity lines. Only the
    ''' children of EstruturaMontagem are written; the root itself gets no entity.
    ''' </summary>
    Sub New(EstruturaMontagem As InfoModelo3d.ClasseOcorrencia, ListaPropriedades As List(Of PropriedadeArquivos.Class_PropOcorrencia),
            ClasseInfo As ClasseInfoExportIFC, Processo As BackgroundWorker, ListaElementosIFC As List(Of ClasseElementosIFC), TotalOcorrencias As Integer)

        Me.ProcessoGeral = Processo
        Me.InfoIFC = ClasseInfo
        ListaProxy = New List(Of String)
        lstElementos = ListaElementosIFC
        TotalOcc = TotalOcorrencias
        ID = 99 '--> Cria um iD técnico para manipular as duplicações 
        Me.IFC = New List(Of String)
        Me.Report = New ClasseReport
        Me.Report.DataRelatorio = Now
        ListaGeralPropriedades = New List(Of ProcuraValores.ClassePropriedades)
        ListaGeralCores = New List(Of ProcuraValores.ProcuraCor)

        'Inicio Monta Arquivo IFC
        ifcproject()
        ' ifcproject must run first because it creates the owner history and geometric context
        ' that later entities and shapes cite. ifcSite must come before ifcbuilding, since the
        ' building takes the site's placement from IDLocalPlaceament.
        ifcSite()
        ifcrelaggreates(Me.IDProject, IDSite)
        ifcbuilding()
        ifcrelaggreates(Me.IDSite, Me.IDBuilding)

        ReportStep(Report, "Create IFC Models")

        '-->Cria Pset de Propriedades
        For Each propOcc In ListaPropriedades
            ' Property sets are written before any element, so the lookups in
            ' ifcbuildingelementproxy and ifcElementAssembly can find them. An occurrence with an
            ' empty property list gets no set, and its element gets no property relation.
            If propOcc.ClasseProp.Count > 0 Then ListaGeralPropriedades.Add(New ProcuraValores.ClassePropriedades With {.Index = ifcPropertySet(propOcc.ClasseProp), .ID = propOcc.UnicID})
        Next

        ReportStep(Report, "Create IFC Body")

        ' Any exception while writing an occurrence is caught here, including one thrown deep in
        ' its subtree by ListaSubOcc. The whole top-level occurrence is then listed as excluded
        ' and the export goes on; lines already appended for it stay in IFC.
        For Each Oc As InfoModelo3d.ClasseOcorrencia In EstruturaMontagem.SubOcorrencias
            Try
                Cont += 1
                If ProcessoCancelado() Then Return

                ' A node with children becomes an assembly whatever geometry it has. A leaf with
                ' no coordinates is skipped and leaves no entry in ListaProxy.
                If Oc.SubOcorrencias.Count > 0 Then '--> Verifica a existencia de subMontagens
                    If ProcessoCancelado() Then Return
                    Dim IDAssembly As String = ifcElementAssembly(Oc)
                    ifcrelaggreates(IDAssembly, String.Join(",", ListaSubOcc(Oc.SubOcorrencias))) '--> Inclui Relação de SubMontagem (ElementoPai, SubMontagem)
                    ListaProxy.Add(IDAssembly)
                Else
                    If ProcessoCancelado() Then Return
                    If Oc.Geometria.Coordenadas.Count > 0 Then ListaProxy.Add(ifcbuildingelementproxy(Oc)) '--> Se a lista de pontos for diferente de zero adicionar figura 3D
                End If
            Catch ex As Exception
                ReportStep(Report, String.Format("Ignore File: {0}", Oc.Name))
                Report.ListaArquivosExcluidos.Add(New ClasseReport.ArquivosExcluidos With {.Motivo = ex.Message, .Nome = Oc.Name})
            End Try

        Next
        ' Every collected top-level reference is placed in the building through one relation line.
        ifcrelcontainedinspatialstructure(ListaProxy, Me.IDBuilding)

        ' Sorting must follow all entity writing and precede Header, whose lines do not start with
        ' a number.
        ReordenaLista() '--> Reordena Lista do Arquivo IFC
        ReportStep(Report, "Create Header")
        Header()
        ReportStep(Report, "Create Foot")
        Foot()

    End Sub

    ''' <summary>
    ''' Repeats the constructor loop for nested levels and returns the references of the direct
    ''' children, each assembly first aggregating its own children. An assembly's number is taken
    ''' before its children are written, so a parent has a lower number than all its descendants.
    ''' Null entries are skipped, and exceptions are not caught here but reach the constructor's
    ''' handler.
    ''' </summary>
    Private Function ListaSubOcc(Ocorrencias As List(Of InfoModelo3d.ClasseOcorrencia)) As List(Of String)
        If ProcessoCancelado() Then Return Nothing
        Dim lstId As New List(Of String)
        For Each Oc As InfoModelo3d.ClasseOcorrencia In Ocorrencias
            Cont += 1

            If Oc IsNot Nothing Then
                If Oc.SubOcorrencias.Count > 0 Then
                    Dim IDAssembly As String = ifcElementAssembly(Oc)
                    ifcrelaggreates(IDAssembly, String.Join(",", ListaSubOcc(Oc.SubOcorrencias))) '--> Inclui Relação de SubMontagem (ElementoPai, SubMontagem)
                    lstId.Add(IDAssembly)
                Else
                    If Oc.Geometria.Coordenadas.Count > 0 Then lstId.Add(ifcbuildingelementproxy(Oc))
                End If
            End If
        Next
        Return lstId
    End Function

#Region "Static"

    Private Sub ifcproject()
        ' Each entry is the argument text of one IFCSIUNIT: a dimensions placeholder, the unit
        ' type, a prefix or $ for none, and the name. Lengths are therefore millimetres, areas
        ' square metres, volumes cubic metres and masses kilograms.
        Dim ListaUnit As New List(Of String)
        ListaUnit.Add("*,.LENGTHUNIT.,.MILLI.,.METRE.")
        ListaUnit.Add("*,.AREAUNIT.,$,.SQUARE_METRE.")
        ListaUnit.Add("*,.VOLUMEUNIT.,$,.CUBIC_METRE.")
        ListaUnit.Add("*,.MASSUNIT.,.KILO.,.GRAM.")

        ' ID starts at 99, so IFCPROJECT is #100. Owner history then takes #101, person #102,
        ' organization #103, person and organization #104 and application #105. The context takes
        ' #106, its axis #107 and point #108, the unit assignment #109, and the four units #110 to
        ' #113.
        ID += 1
        ' String.Format evaluates its arguments before IFC.Add, so the project line is appended
        ' after all its children. The order of addition is #102 to #105, #101, #108, #107, #106,
        ' #110 to #113, #109 and finally #100, which is why ReordenaLista sorts the list.
        Me.IDProject = String.Format("#{0}", ID)
        IFC.Add(String.Format("#{0}=IFCPROJECT('{1}',{2},{3},{4},$,$,$,({5}),{6});", _
                   ID, rndString(), ifcownerhistory(), ReadString(InfoIFC.ifcproject), ReadString(InfoIFC.ifcprojectDescription),
                       ifcgeometricrepresentationcontext({"0.0", "0.0", "0.0"}, Nothing, Nothing), ifcUnitAssigment(ListaUnit)))
    End Sub

    ''' <summary>
    ''' Sets IDOwnerHistory before any nested line is written, and every later rooted entity reuses
    ''' that reference. The person, organization, their pairing and the application are all added
    ''' before the owner history line itself.
    ''' </summary>
    Function ifcownerhistory() As String
        ID += 1
        Dim ID_Owner As Integer = ID
        IDOwnerHistory = String.Format("#{0}", ID_Owner)
        ' The owning user is the person with the organization, which also develops the owning
        ' application. The creation date is in seconds since 1970.
        Dim ID_Person As String = ifcperson()
        Dim ID_Organization As String = ifcorganization()
        IFC.Add(String.Format("#{0}=IFCOWNERHISTORY({1},{2},$,.ADDED.,$,$,$,{3});", ID_Owner, ifcpersonandorganization(ID_Person, ID_Organization),
                              ifcapplication(ID_Organization), DateTimeOffset.UtcNow.ToUnixTimeSeconds))
        Return String.Format("#{0}", ID_Owner)
    End Function

    Function ifcpersonandorganization(IDPerson As String, IDOrganization As String) As String
        ID += 1
        Dim ID_PersonAndOrganization As Integer = ID
        IFC.Add(String.Format("#{0}=IFCPERSONANDORGANIZATION({1},{2},$);", ID_PersonAndOrganization, IDPerson, IDOrganization))
        Return String.Format("#{0}", ID_PersonAndOrganization)
    End Function

    Function ifcapplication(IDOrganization As String) As String
        ID += 1
        Dim ID_Application As Integer = ID
        ' The application line gives the organization as its developer and takes the version from
        ' InfoIFC.VersaoApp, quoted through ReadString.
        IFC.Add(String.Format("#{0}=IFCAPPLICATION({1},{2},'Export IFC','Export IFC');", ID_Application, IDOrganization, ReadString(InfoIFC.VersaoApp)))
        Return String.Format("#{0}", ID_Application)
    End Function

    ''' <summary>
    ''' Also stores its number in IDGeometric, which every shape representation cites as its
    ''' context. With the Nothing directions passed from ifcproject, the placement has a location
    ''' only.
    ''' </summary>
    Function ifcgeometricrepresentationcontext(cartesiansPts As String(), direction1 As String(), direction2 As String()) As String
        ID += 1
        Dim ID_GeometrucRepCont As Integer = ID
        IDGeometric = String.Format("#{0}", ID_GeometrucRepCont)
        ' The 3 is the coordinate space dimension and 1.0E-5 the precision.
        IFC.Add(String.Format("#{0}=IFCGEOMETRICREPRESENTATIONCONTEXT($,'Model',3,1.0E-5,{1},$);", ID, ifcaxis2placement3d(cartesiansPts, direction1, direction2)))
        Return String.Format("#{0}", ID_GeometrucRepCont)
    End Function

    ''' <summary>
    ''' Builds the site placement, defaulting to the origin with axis (0,0,1) and reference
    ''' direction (1,0,0). When Main.TransformMontagem.Trans is set, its X, Y and Z become the
    ''' location and AngRotacao, in degrees, turns the axes about EixoRotacao. When Origin is set it
    ''' wins, replacing the location and restoring the unrotated axes. An EixoRotacao other than X,
    ''' Y or Z keeps the default axes.
    ''' </summary>
    Private Sub ifcSite()
        ' Replace(",", ".") here and throughout turns a comma decimal separator, produced under
        ' cultures that use one, into the point that STEP requires.
        Dim Px As String = Format(0, "0.00").Replace(",", ".")
        Dim Py As String = Format(0, "0.00").Replace(",", ".")
        Dim Pz As String = Format(0, "0.00").Replace(",", ".")
        Dim Qa1 As String = Convert.ToDecimal(0.0).ToString("0.0").Replace(",", ".")
        Dim Qa2 As String = Convert.ToDecimal(0.0).ToString("0.0").Replace(",", ".")
        Dim Qa3 As String = Convert.ToDecimal(1.0).ToString("0.0").Replace(",", ".")
        Dim Qb1 As String = Convert.ToDecimal(1.0).ToString("0.0").Replace(",", ".")
        Dim Qb2 As String = Convert.ToDecimal(0.0).ToString("0.0").Replace(",", ".")
        Dim Qb3 As String = Convert.ToDecimal(0.0).ToString("0.0").Replace(",", ".")

        '*** Alterar Posição do Arquivo IFC ***'
        If Not Main.TransformMontagem.Trans Is Nothing Then
            Px = Main.TransformMontagem.Trans.X
            Py = Main.TransformMontagem.Trans.Y
            Pz = Main.TransformMontagem.Trans.Z
            ' Degrees to radians, so 90 gives π/2.
            Dim RanX As Double = Math.PI * CDbl(Main.TransformMontagem.Trans.AngRotacao) / 180
            Select Case Main.TransformMontagem.Trans.EixoRotacao
                Case "X"
                    Qa1 = Convert.ToDecimal(0.0).ToString("0.0000").Replace(",", ".")
                    Qa2 = Convert.ToDecimal(Math.Sin(RanX)).ToString("0.0000").Replace(",", ".")
                    Qa3 = Convert.ToDecimal(Math.Cos(RanX)).ToString("0.0000").Replace(",", ".")
                    Qb1 = Convert.ToDecimal(1.0).ToString("0.0000").Replace(",", ".")
                    Qb2 = Convert.ToDecimal(0.0).ToString("0.0000").Replace(",", ".")
                    Qb3 = Convert.ToDecimal(0.0).ToString("0.0000").Replace(",", ".")
                Case "Y"
                    Qa1 = Convert.ToDecimal(Math.Sin(-RanX)).ToString("0.0000").Replace(",", ".")
                    Qa2 = Convert.ToDecimal(0.0).ToString("0.0000").Replace(",", ".")
                    Qa3 = Convert.ToDecimal(Math.Cos(RanX)).ToString("0.0000").Replace(",", ".")
                    Qb1 = Convert.ToDecimal(Math.Cos(RanX)).ToString("0.0000").Replace(",", ".")
                    Qb2 = Convert.ToDecimal(0.0).ToString("0.0000").Replace(",", ".")
                    Qb3 = Convert.ToDecimal(Math.Sin(RanX)).ToString("0.0000").Replace(",", ".")
                ' Worked example for Z at 90 degrees: the axis stays (0.0000,0.0000,1.0000), and
                ' the reference direction becomes (cos(-π/2), sin(-π/2), 0), written as
                ' (0.0000,-1.0000,0.0000).
                Case "Z"
                    Qa1 = Convert.ToDecimal(0.0).ToString("0.0000").Replace(",", ".")
                    Qa2 = Convert.ToDecimal(0.0).ToString("0.0000").Replace(",", ".")
                    Qa3 = Convert.ToDecimal(1.0).ToString("0.0000").Replace(",", ".")
                    Qb1 = Convert.ToDecimal(Math.Cos(-RanX)).ToString("0.0000").Replace(",", ".")
                    Qb2 = Convert.ToDecimal(Math.Sin(-RanX)).ToString("0.0000").Replace(",", ".")
                    Qb3 = Convert.ToDecimal(0.0).ToString("0.0000").Replace(",", ".")
            End Select
        End If

        ' Origin is checked after Trans, so it overrides both the location and any rotation.
        If Not Main.TransformMontagem.Origin Is Nothing Then
            ' "#0.000000" keeps six decimals, so 12.5 is written as 12.500000.
            Px = Format(Main.TransformMontagem.Origin.X, "#0.000000").Replace(",", ".")
            Py = Format(Main.TransformMontagem.Origin.Y, "#0.000000").Replace(",", ".")
            Pz = Format(Main.TransformMontagem.Origin.Z, "#0.000000").Replace(",", ".")
            Qa1 = Convert.ToDecimal(0.0).ToString("0.000000").Replace(",", ".")
            Qa2 = Convert.ToDecimal(0.0).ToString("0.000000").Replace(",", ".")
            Qa3 = Convert.ToDecimal(1.0).ToString("0.000000").Replace(",", ".")
            Qb1 = Convert.ToDecimal(1.0).ToString("0.000000").Replace(",", ".")
            Qb2 = Convert.ToDecimal(0.0).ToString("0.000000").Replace(",", ".")
            Qb3 = Convert.ToDecimal(0.0).ToString("0.000000").Replace(",", ".")
        End If

        ID += 1
        Dim ID_Site As Integer = ID
        Me.IDSite = String.Format("#{0}", ID_Site)
        ' Passing "ifcSite" as context makes ifclocalplaceament store this placement in
        ' IDLocalPlaceament, and "$" gives it no parent placement.
        IFC.Add(String.Format("#{0}=IFCSITE('{1}',{2},{3},{4},$,{5},$,$,.ELEMENT.,$,$,$,$,$);", ID_Site, rndString(), Me.IDOwnerHistory,
                              ReadString(InfoIFC.ifcsite), ReadString(InfoIFC.ifcsitedescription), ifclocalplaceament({Px, Py, Pz}, {Qa1, Qa2, Qa3}, {Qb1, Qb2, Qb3}, "ifcSite", "$")))
    End Sub

    ''' <summary>
    ''' Must follow ifcSite, because the building reuses the site's placement reference instead of
    ''' creating its own.
    ''' </summary>
    Private Sub ifcbuilding()
        ID += 1
        Dim ID_Building As Integer = ID
        Me.IDBuilding = String.Format("#{0}", ID_Building)
        IFC.Add(String.Format("#{0}=IFCBUILDING('{1}',{2},{3},{4},'',{5},$,'',.ELEMENT.,$,$,$);",
                              ID_Building, rndString(), IDOwnerHistory, ReadString(InfoIFC.ifcbuilding), ReadString(InfoIFC.ifcbuildingdescription), Me.IDLocalPlaceament))
    End Sub

    ''' <summary>
    ''' Writes one aggregation: IDPrincipal is the relating object and IDInterno a comma-joined list
    ''' of related references, wrapped in parentheses.
    ''' </summary>
    Private Sub ifcrelaggreates(IDPrincipal As String, IDInterno As String)
        ID += 1
        IFC.Add(String.Format("#{0}=IFCRELAGGREGATES('{1}',{2},$,$,{3},({4}));", ID, rndString(), IDOwnerHistory, IDPrincipal, IDInterno))
    End Sub

    ''' <summary>
    ''' The unit lines are added before the assignment line, which lists them in the order of
    ''' listaUnit.
    ''' </summary>
    Function ifcUnitAssigment(listaUnit As List(Of String)) As String
        ID += 1
        Dim ID_ifcUnitAssigment As Integer = ID
        IFC.Add(String.Format("#{0}=IFCUNITASSIGNMENT(({1}));", ID_ifcUnitAssigment, String.Join(",", ifcUnit(listaUnit))))
        Return String.Format("#{0}", ID_ifcUnitAssigment)
    End Function

    ''' <summary>
    ''' Uses one ID per entry, so the four units from ifcproject take four consecutive numbers.
    ''' </summary>
    Function ifcUnit(listaUnit As List(Of String)) As List(Of String)
        Dim lstUnidades As List(Of String) = New List(Of String)
        For Each GrupoUnit As String In listaUnit
            ID += 1
            Dim ID_ifcUnit As Integer = ID
            lstUnidades.Add(String.Format("#{0}", ID_ifcUnit))
            IFC.Add(String.Format("#{0}=IFCSIUNIT({1});", ID_ifcUnit, GrupoUnit))
        Next
        Return lstUnidades

    End Function

    ''' <summary>
    ''' InfoIFC.Autor is written in the family name slot, quoted through ReadString.
    ''' </summary>
    Function ifcperson() As String
        ID += 1
        Dim ID_Person As Integer = ID
        IFC.Add(String.Format("#{0}=IFCPERSON($,{1},'$',$,$,$,$,$);", ID, ReadString(InfoIFC.Autor)))
        Return String.Format("#{0}", ID_Person)
    End Function

    Function ifcorganization() As String
        ID += 1
        Dim ID_Organization As Integer = ID
        IFC.Add(String.Format("#{0}=IFCORGANIZATION($,'buildingSMART International',$,$,$);", ID))
        Return String.Format("#{0}", ID_Organization)
    End Function

    ''' <summary>
    ''' Writes location, axis and reference direction in that order; the point line is added first,
    ''' then any directions, then this line.
    ''' </summary>
    Function ifcaxis2placement3d(cartesianPts As String(), direction1 As String(), direction2 As String()) As String
        ID += 1
        Dim ID_axis2 As Integer = ID
        IFC.Add(String.Format("#{0}=IFCAXIS2PLACEMENT3D({1},{2},{3});", ID, ifccartesianpoint(cartesianPts), ifcDirection(direction1), ifcDirection(direction2)))
        Return String.Format("#{0}", ID_axis2)
    End Function

    ''' <summary>
    ''' Nothing yields the STEP unset marker "$" without using an ID, which lets a placement omit
    ''' its axis or reference direction.
    ''' </summary>
    Function ifcDirection(direction As String()) As String
        If IsNothing(direction) Then Return "$"
        ID += 1
        Dim ID_ifcDirection As Integer = ID
        IFC.Add(String.Format("#{0}=IFCDIRECTION(({1},{2},{3}));", ID_ifcDirection, direction(0), direction(1), direction(2)))
        Return String.Format("#{0}", ID_ifcDirection)
    End Function

    ''' <summary>
    ''' Follows the same Nothing rule as ifcDirection. Commas in each component become points, so
    ''' {"1,5","2","0"} is written as (1.5,2,0).
    ''' </summary>
    Function ifccartesianpoint(cartesianPts As String()) As String
        If IsNothing(cartesianPts) Then Return "$"
        ID += 1
        Dim ID_ifcCartesian As Integer = ID
        IFC.Add(String.Format("#{0}=IFCCARTESIANPOINT(({1},{2},{3}));", ID, cartesianPts(0).Replace(",", "."), cartesianPts(1).Replace(",", "."), cartesianPts(2).Replace(",", ".")))
        Return String.Format("#{0}", ID_ifcCartesian)
    End Function

    ''' <summary>
    ''' Context matters only when it equals "ifcSite". IDRelativo names the parent placement, with
    ''' "$" meaning none; element placements pass IDLocalPlaceament, so they sit relative to the
    ''' site.
    ''' </summary>
    Public Function ifclocalplaceament(cartesiansPts As String(), direction1 As String(), direction2 As String(), Optional Context As String = Nothing, Optional IDRelativo As String = "$") As String
        ID += 1
        Dim ID_LocalPlaceament As Integer = ID
        IFC.Add(String.Format("#{0}=IFCLOCALPLACEMENT({1},{2});", ID, IDRelativo, ifcaxis2placement3d(cartesiansPts, direction1, direction2)))
        If Context = "ifcSite" Then Me.IDLocalPlaceament = String.Format("#{0}", ID_LocalPlaceament) '--> Armazena o valor do LocalPlaceament do Site
        Return String.Format("#{0}", ID_LocalPlaceament)
    End Function

    ''' <summary>
    ''' Writes one leaf as a placed element. The element number is taken first, so the placement,
    ''' shape and color lines get higher numbers yet are added before the element line. The property
    ''' and material relations come after, because they cite the element number. The returned
    ''' reference goes into ListaProxy or into the parent's list.
    ''' </summary>
    Function ifcbuildingelementproxy(Ocorrencia As InfoModelo3d.ClasseOcorrencia) As String

        ID += 1
        Dim ID_Proxy As Integer = ID
        Dim TipoElemento As String = "IFCBUILDINGELEMENTPROXY"
        ' Matches on the exact, case-sensitive Name; the class found is upper-cased when written,
        ' so a mapping of "IfcBeam" is written as IFCBEAM.
        Dim ClasseElemento As ClasseElementosIFC = lstElementos.Find(Function(x As ClasseElementosIFC) x.Name.Equals(Ocorrencia.Name))
        If ClasseElemento IsNot Nothing Then
            TipoElemento = ClasseElemento.IFCElement
        Else
            Debug.Print("Aqui")
        End If

        ' The Z vector becomes the placement axis and the X vector the reference direction, both
        ' with six decimals; the origin uses four.
        Dim Zx As String = Format(Ocorrencia.Origem.VetorZ(0), "0.000000").Replace(",", ".")
        Dim Zy As String = Format(Ocorrencia.Origem.VetorZ(1), "0.000000").Replace(",", ".")
        Dim Zz As String = Format(Ocorrencia.Origem.VetorZ(2), "0.000000").Replace(",", ".")
        Dim Xx As String = Format(Ocorrencia.Origem.VetorX(0), "0.000000").Replace(",", ".")
        Dim Xy As String = Format(Ocorrencia.Origem.VetorX(1), "0.000000").Replace(",", ".")
        Dim Xz As String = Format(Ocorrencia.Origem.VetorX(2), "0.000000").Replace(",", ".")

        Dim Ox As String = Format(Ocorrencia.Origem.X, "0.0000").Replace(",", ".")
        Dim Oy As String = Format(Ocorrencia.Origem.Y, "0.0000").Replace(",", ".")
        Dim Oz As String = Format(Ocorrencia.Origem.Z, "0.0000").Replace(",", ".")
        Dim CampoOrigem() As String = {Ox, Oy, Oz}
        Dim CampoEixoZ() As String = {Zx, Zy, Zz}
        Dim CampoVetorX() As String = {Xx, Xy, Xz}

        ' Name fills the Name slot and DisplayName the Description slot, both from GetNameDisplay.
        IFC.Add(String.Format("#{0}={1}('{2}',{3},{4},{5},$,{6},{7},$,$);", ID, TipoElemento.ToUpper, rndString, IDOwnerHistory,
                              GetNameDisplay(Ocorrencia, "Name"), GetNameDisplay(Ocorrencia, "DisplayName"),
                              ifclocalplaceament(CampoOrigem, CampoEixoZ, CampoVetorX, "ifcbuldingelementproxy", IDLocalPlaceament),
                              ifcproductdefinitionshape(Ocorrencia)))

        Dim ID_ProxyPropriedades As String = Nothing
        ' A substitute occurrence takes its properties from the parent occurrence. This happens
        ' whatever IncluirOcorrenciaFantasma is set to, unlike the names in GetNameDisplay.
        If Ocorrencia.IsSubstitute Then
            ID_ProxyPropriedades = Ocorrencia.ParentOccurrence.UnicID
        Else
            ID_ProxyPropriedades = Ocorrencia.UnicID
        End If

        ' The first set with that ID is used; an occurrence without a set gets no relation.
        Dim ClassePropriedade As ProcuraValores.ClassePropriedades = ListaGeralPropriedades.Find(Function(x As ProcuraValores.ClassePropriedades) x.ID.Equals(ID_ProxyPropriedades))

        If ClassePropriedade IsNot Nothing Then ifcRelDefinesByProperties(ID_Proxy, ClassePropriedade.Index)

        ' Material links are written only when IncluirMaterial is set and the part's material could
        ' be read. ifcsurfacestyle follows the same flag for the style name.
        If IncluirMaterial AndAlso Ocorrencia.InfoMaterial IsNot Nothing Then ifcRelAssociatesMaterial(ID_Proxy, Ocorrencia)

        Return String.Format("#{0}", ID_Proxy)

    End Function

    ''' <summary>
    ''' Assemblies carry no placement or shape, only names, a property relation and the fixed types
    ''' NOTDEFINED and ACCESSORY_ASSEMBLY. Unlike leaves, the property lookup uses the occurrence's
    ''' own UnicID even for substitutes.
    ''' </summary>
    Function ifcElementAssembly(Ocorrencia As InfoModelo3d.ClasseOcorrencia) As String
        ID += 1 '--> Inserir Referencia ID ao obejeto
        Dim ID_Assembly As Integer = ID
        IFC.Add(String.Format("#{0}=IFCELEMENTASSEMBLY('{1}',{2},{3},{4},$,$,$,$,.NOTDEFINED.,.ACCESSORY_ASSEMBLY.);", ID_Assembly, rndString, Me.IDOwnerHistory, GetNameDisplay(Ocorrencia, "Name"), GetNameDisplay(Ocorrencia, "DisplayName")))

        Dim ClassePropriedade As ProcuraValores.ClassePropriedades = ListaGeralPropriedades.Find(Function(x As ProcuraValores.ClassePropriedades) x.ID.Equals(Ocorrencia.UnicID))

        If ClassePropriedade IsNot Nothing Then ifcRelDefinesByProperties(ID_Assembly, ClassePropriedade.Index)

        Return String.Format("#{0}", ID_Assembly)
    End Function

    ''' <summary>
    ''' Wraps the single representation from ifcshaperepresentation; its number is lower than the
    ''' geometry lines, which are added before it.
    ''' </summary>
    Function ifcproductdefinitionshape(Ocorrecia As InfoModelo3d.ClasseOcorrencia) As String
        ID += 1
        Dim ID_Product As Integer = ID
        IFC.Add(String.Format("#{0}=IFCPRODUCTDEFINITIONSHAPE($,$,({1}));", ID, ifcshaperepresentation(Ocorrecia)))
        Return String.Format("#{0}", ID_Product)
    End Function

    ''' <summary>
    ''' The format selects the geometry: IFC2X3 gets a faceted BREP tagged 'Brep', and IFC4 gets a
    ''' triangulated face set tagged 'Tesselation'. Both use the IDGeometric context.
    ''' </summary>
    Function ifcshaperepresentation(Ocorrecia As InfoModelo3d.ClasseOcorrencia) As String
        ID += 1
        Dim ID_Shape As Integer = ID

        Select Case InfoIFC.FormatoIFC
            Case IFCFormtTypeEnum.ifc2x3
                IFC.Add(String.Format("#{0}=IFCSHAPEREPRESENTATION({1},'Body','Brep',({2}));", ID, IDGeometric, ifcfacetbrep(Ocorrecia.Geometria)))
            Case IFCFormtTypeEnum.ifc4
                IFC.Add(String.Format("#{0}=IFCSHAPEREPRESENTATION({1},'Body','Tesselation',({2}));", ID, IDGeometric, ifcTriangularFacedSet(Ocorrecia.Geometria)))
        End Select

        Return String.Format("#{0}", ID_Shape)
    End Function

    ''' <summary>
    ''' Indices and Coordenadas are flat lists read three at a time: each three indices form one
    ''' triangle and each three values one point. A count that is not a multiple of three makes the
    ''' last read go out of range and throw, which the constructor turns into an excluded
    ''' occurrence. Indices are written unchanged, so they are expected to be 1-based, the same
    ''' values from which ifcclosedshell subtracts one.
    ''' </summary>
    Function ifcTriangularFacedSet(Modelo3D As InfoModelo3d.ClasseModelo3D) As String
        'https://standards.buildingsmart.org/IFC/DEV/IFC4_2/RC1/HTML/schema/ifcgeometryresource/lexical/ifctriangulatedfaceset.htm
        'Remontar os vetores dos Indices Triangulares
        Dim Indices As New List(Of String)
        For i = 0 To Modelo3D.Indices.Count - 1 Step 3
            Indices.Add($"({Modelo3D.Indices(i)},{Modelo3D.Indices(i + 1)},{Modelo3D.Indices(i + 2)})")
        Next

        Dim lstCoord As New List(Of String)
        For i = 0 To Modelo3D.Coordenadas.Count - 1 Step 3
            ' Each coordinate is multiplied by 10 and written with four decimals, so 1.5 becomes
            ' 15.0000.
            Dim xx As String = Format((Modelo3D.Coordenadas(i + 0) * 10), "0.0000").Replace(",", ".")
            Dim yy As String = Format((Modelo3D.Coordenadas(i + 1) * 10), "0.0000").Replace(",", ".")
            Dim zz As String = Format((Modelo3D.Coordenadas(i + 2) * 10), "0.0000").Replace(",", ".")
            lstCoord.Add($"({xx},{yy},{zz})")
        Next

        ID += 1
        Dim ID_TriangularB As Integer = ID
        ' The point list line is added before this one; .T. marks the face set as closed.
        IFC.Add(String.Format("#{0}=IFCTRIANGULATEDFACESET({1},$,.T.,({2}),$);", ID_TriangularB, ifcCartesianPointList3D(lstCoord), String.Join(",", Indices)))

        ' The color is attached by number once the face set line exists; the styled item, style
        ' assignment, surface style, rendering and colour lines follow it.
        ifcstyleditem(ID_TriangularB, Modelo3D.CorModelo)

        Return String.Format("#{0}", ID_TriangularB)
    End Function

    Function ifcCartesianPointList3D(ListaCoordenadas As List(Of String)) As String
        ID += 1
        Dim ID_Cartesianl3D As Integer = ID
        IFC.Add(String.Format("#{0}=IFCCARTESIANPOINTLIST3D(({1}));", ID_Cartesianl3D, String.Join(",", ListaCoordenadas)))
        Return String.Format("#{0}", ID_Cartesianl3D)
    End Function

    Public Sub ifcIndexColourMap(Documento As InfoModelo3d.ClasseModelo3D, idIfcTriangular As String)
    End Sub

    Function ifcColourRGBList(ListaRGB As String) As String
        ID += 1
        Dim ID_ColourRGB As Integer = ID
        IFC.Add(String.Format("#{0}=IFCCOLOURRGBLIST(({1}));", ID_ColourRGB, ListaRGB))
        Return ID_ColourRGB
    End Function

#Region "BREP"
    ''' <summary>
    ''' The shell and every face under it are added before this line, and the color is attached to
    ''' the BREP as a whole.
    ''' </summary>
    Function ifcfacetbrep(Modelo3D As InfoModelo3d.ClasseModelo3D) As String
        '    #Z = IFCFACETEDBREP(#X);
        '#X = IFCCLOSEDSHELL((#1, #2, #3, #4, #5, #6, #7));

        ID += 1
        Dim ID_FacedBrep = ID
        IFC.Add(String.Format("#{0}=IFCFACETEDBREP({1});", ID, ifcclosedshell(Modelo3D)))

        'Cor
        ifcstyleditem(ID_FacedBrep, Modelo3D.CorModelo)

        Return String.Format("#{0}", ID_FacedBrep)
    End Function

    ''' <summary>
    ''' Builds one IFCFACE per triangle. Points are not shared between triangles: each writes its
    ''' own three IFCCARTESIANPOINT lines, so a triangle costs six numbers (face, bound, loop and
    ''' three points), and 100 triangles add 600 lines plus the shell.
    ''' </summary>
    Function ifcclosedshell(Modelo3D As InfoModelo3d.ClasseModelo3D) As String
        '#X = IFCCLOSEDSHELL((#1, #2, #3, #4, #5, #6, #7));

        ID += 1
        Dim ID_Shell = ID

        '--> Monta a declaração das faces em IFC
        Dim ListaIFCFace As New List(Of String)
        Dim ListaCoordenadas = New List(Of String)

        '-->Monta o Vetor de Coordenadas dos Pontos
        For i = 0 To Modelo3D.Coordenadas.Count - 1 Step 3
            ' Coordinates are scaled by 10 as in ifcTriangularFacedSet and joined as "x,y,z" text,
            ' which ifcpolyloop splits again.
            ListaCoordenadas.Add($"{FormatDouble2String(Modelo3D.Coordenadas(i + 0) * 10)},{FormatDouble2String(Modelo3D.Coordenadas(i + 1) * 10)},{FormatDouble2String(Modelo3D.Coordenadas(i + 2) * 10)}")
        Next

        For i = 0 To Modelo3D.Indices.Count - 1 Step 3
            '    '--> Gerar Lista de Coordenadas para Face
            Dim ListaIFC As List(Of String) = New List(Of String)({ListaCoordenadas(Modelo3D.Indices(i + 0) - 1), ListaCoordenadas(Modelo3D.Indices(i + 1) - 1), ListaCoordenadas(Modelo3D.Indices(i + 2) - 1)})

            ListaIFCFace.Add(Me.ifcface(ListaIFC))

        Next
        'Vertices = Seccionar os Vetores de Pontos {{1}}
        IFC.Add(String.Format("#{0}=IFCCLOSEDSHELL(({1}));", ID_Shell, String.Join(",", ListaIFCFace)))

        Return String.Format("#{0}", ID_Shell)


    End Function

    ''' <summary>
    ''' The chain runs face, outer bound, loop, then points; each level takes its number before
    ''' calling the next, so numbers rise inward while lines are added from the points outward.
    ''' </summary>
    Function ifcface(Coordenadas As List(Of String)) As String
        '    #X = IFCFACE((#2));

        ID += 1
        Dim ID_Face = ID
        IFC.Add(String.Format("#{0}=IFCFACE(({1}));", ID, ifcfaceouterbound(Coordenadas)))
        Return String.Format("#{0}", ID_Face)

    End Function

    Function ifcfaceouterbound(Coordenadas As List(Of String)) As String
        '    #X = IFCFACEOUTERBOUND(#2, .T.);

        ID += 1
        Dim ID_FaceOuterBound = ID
        ' .T. keeps the loop orientation as given.
        IFC.Add(String.Format("#{0}=IFCFACEOUTERBOUND({1},.T.);", ID, ifcpolyloop(Coordenadas)))
        Return String.Format("#{0}", ID_FaceOuterBound)

    End Function

    Function ifcpolyloop(Coordenadas As List(Of String)) As String
        '    #X = IFCPOLYLOOP((#1, #2, #3));

        ID += 1
        Dim ID_PolyLoop = ID

        Dim lstCartP As New List(Of String)
        For Each st As String In Coordenadas
            ' Splits the "x,y,z" text back into its three parts for ifccartesianpoint.
            lstCartP.Add(ifccartesianpoint({st.Split(",")(0), st.Split(",")(1), st.Split(",")(2)}))
        Next

        IFC.Add(String.Format("#{0}=IFCPOLYLOOP(({1}));", ID_PolyLoop, String.Join(",", lstCartP)))

        Return String.Format("#{0}", ID_PolyLoop)

    End Function
#End Region

#Region "Cor"
    ''' <summary>
    ''' Links a color to a geometry item by its number; IDModelo is a bare Integer, so "#" is added
    ''' here. The style name slot is left unset.
    ''' </summary>
    Private Sub ifcstyleditem(IDModelo As Integer, InfoCor As InfoModelo3d.CorObjeto)
        ID += 1
        Dim ID_StyledItem As Integer = ID
        IFC.Add(String.Format("#{0}=IFCSTYLEDITEM(#{1},({2}),$);", ID_StyledItem, IDModelo, ifcpresentationstyleassingnment(InfoCor)))
    End Sub

    ''' <summary>
    ''' One assignment that holds one surface style.
    ''' </summary>
    Function ifcpresentationstyleassingnment(InfoCor As InfoModelo3d.CorObjeto) As String
        ID += 1
        Dim ID_PresentationStyle As Integer = ID
        IFC.Add(String.Format("#{0}=IFCPRESENTATIONSTYLEASSIGNMENT(({1}));", ID_PresentationStyle, ifcsurfacestyle(InfoCor)))
        Return String.Format("#{0}", ID_PresentationStyle)
    End Function

    '#CC = IFCPRESENTATIONSTYLEASSIGNMENT((#3, #4));

    Function ifcsurfacestyle(InfoCor As InfoModelo3d.CorObjeto) As String
        ' The style is named with the color name only when IncluirMaterial is set, and otherwise
        ' with an empty quoted string; .BOTH. applies it to both sides of the surface.
        ID += 1
        Dim ID_IFCSurface As Integer = ID
        Dim NomeCor As String = ""
        If IncluirMaterial Then NomeCor = InfoCor.NomeCor
        IFC.Add(String.Format("#{0}=IFCSURFACESTYLE({1},.BOTH.,({2}));", ID_IFCSurface, ReadString(NomeCor), ifcsurfacestylerendering(InfoCor)))
        Return String.Format("#{0}", ID_IFCSurface)
    End Function

    Function ifcsurfacestylerendering(InfoCor As InfoModelo3d.CorObjeto) As String
        ID += 1
        Dim ID_SurfaceStyleRendering As Integer = ID
        ' Opacidade is written with one decimal, so 0.72 becomes 0.7. The remaining values are
        ' fixed: a 0.5 normalised ratio, a zero specular exponent and the NOTDEFINED reflectance
        ' method.
        IFC.Add(String.Format("#{0}=IFCSURFACESTYLERENDERING({1},{2},$,$,$,$,IFCNORMALISEDRATIOMEASURE(0.5),IFCSPECULAREXPONENT(0.),.NOTDEFINED.);", ID_SurfaceStyleRendering,
                              ifccolourrgb(InfoCor), Convert.ToDecimal(InfoCor.Opacidade).ToString("0.0").Replace(",", ".")))
        Return String.Format("#{0}", ID_SurfaceStyleRendering)
    End Function

    Function ifccolourrgb(InfoCor As InfoModelo3d.CorObjeto) As String
        ID += 1
        Dim ID_IFCColour As Integer = ID
        ' R, G and B are written as they come, with the color name quoted as the colour's name.
        IFC.Add(String.Format("#{0}=IFCCOLOURRGB({1},{2},{3},{4});", ID_IFCColour, ReadString(InfoCor.NomeCor), InfoCor.R, InfoCor.G, InfoCor.B))
        Return String.Format("#{0}", ID_IFCColour)
    End Function
#End Region

#End Region

#Region "Dynamics"
    ''' <summary>
    ''' Places all top-level references in the building through one relation. The line takes ID + 1
    ''' without advancing ID; no numbered line is written after it in the constructor, so its number
    ''' stays unique.
    ''' </summary>
    Private Sub ifcrelcontainedinspatialstructure(ListaProxys As List(Of String), IDConteudo As String)
        ' IFC2X3 requires the owner history here as on every other rooted entity.
        IFC.Add(String.Format("#{0}=IFCRELCONTAINEDINSPATIALSTRUCTURE('{1}',{4},'Physical model',$,({2}),{3});",
                              ID + 1, rndString, String.Join(",", ListaProxys), IDConteudo, IDOwnerHistory))
    End Sub

    ''' <summary>
    ''' idProxy arrives as a bare element number, so "#" is added here, while idProp is already a
    ''' "#n" reference.
    ''' </summary>
    Private Sub ifcRelDefinesByProperties(idProxy As String, idProp As String)
        ID += 1
        Dim ID_Ifc = ID
        IFC.Add(String.Format("#{0}=IFCRELDEFINESBYPROPERTIES('{1}',{2},$,$,(#{3}),{4});", ID_Ifc, rndString, IDOwnerHistory, idProxy, idProp))
    End Sub

    ''' <summary>
    ''' One set per occurrence, named by Main.NomeAbaPropriedades; its single values are added
    ''' before the set line.
    ''' </summary>
    Private Function ifcPropertySet(Propriedades As List(Of PropriedadeArquivos.ClassePropriedadeArquivos)) As String
        ID += 1

        Dim ID_PropertySet As Integer = ID
        IFC.Add(String.Format("#{0}=IFCPROPERTYSET('{1}',{2},{3},$,({4}));", ID_PropertySet, rndString, IDOwnerHistory, ReadString(Main.NomeAbaPropriedades), ifcPropertySingleValue(Propriedades)))

        Return String.Format("#{0}", ID_PropertySet)
    End Function

    ''' <summary>
    ''' Writes one IFCPROPERTYSINGLEVALUE per property and returns their references as a
    ''' comma-joined list, in input order.
    ''' </summary>
    Private Function ifcPropertySingleValue(Propriedades As List(Of PropriedadeArquivos.ClassePropriedadeArquivos)) As String

        Dim lstPropriedades As New List(Of String)
        For Each prop In Propriedades
            ID += 1
            Dim ID_PropertySingleValue As Integer = ID
            IFC.Add(String.Format("#{0}=IFCPROPERTYSINGLEVALUE({1});", ID_PropertySingleValue, LeituraPropriedadesModelo(prop)))
            lstPropriedades.Add(String.Format("#{0}", ID_PropertySingleValue))
        Next
        Return String.Join(",", lstPropriedades)

    End Function

    ''' <summary>
    ''' Builds the argument text of one single value: name, description, nominal value and unit. The
    ''' changed name is used when it differs from the default. Numeric measures are divided down to
    ''' the units assigned in ifcproject.
    ''' </summary>
    Private Function LeituraPropriedadesModelo(ClasseProp As PropriedadeArquivos.ClassePropriedadeArquivos) As String
        Dim Propriedade As String = Nothing
        Dim nome As String = Nothing

        Try
            nome = ConvertCharsToHex(ClasseProp.PropriedadeDefaut)
            Dim valor As String = ConvertCharsToHex(ClasseProp.Valor)

            If Not ClasseProp.PropriedadeDefaut = ClasseProp.PropriedadeAlterada Then
                nome = ConvertCharsToHex(ClasseProp.PropriedadeAlterada)
            End If

            Select Case ClasseProp.TipoPropriedade
                ' Mass is divided by 1000, so 2500 becomes 2.50000.
                Case Main.tiposUnidadesEnum.Massa
                    'masseSI = kg
                    Propriedade = String.Format("'{0}',$,IFCMASSMEASURE({1}),$", nome, Convert.ToDecimal(CDbl(valor) / 1000).ToString("0.00000").Replace(",", "."))
                Case Main.tiposUnidadesEnum.Volume
                    ' Volume is divided by 100^3, so 2000000 becomes 2.00000; area below is
                    ' divided by 100^2, so 25000 becomes 2.50000.
                    Propriedade = String.Format("'{0}',$,IFCVOLUMEMEASURE({1}),$", nome, Convert.ToDecimal(CDbl(valor) / 100 ^ 3).ToString("0.00000").Replace(",", "."))
                Case Main.tiposUnidadesEnum.Area
                    Propriedade = String.Format("'{0}',$,IFCAREAMEASURE({1}),$", nome, Convert.ToDecimal(CDbl(valor) / 100 ^ 2).ToString("0.00000").Replace(",", "."))
                Case Main.tiposUnidadesEnum.Comprimento
                    ' Length passes through converterValorProp with the property name, then
                    ' through Funcoes.convertStr.
                    Propriedade = String.Format("'{0}',$,IFCLENGTHMEASURE({1}),$", nome, Funcoes.convertStr(converterValorProp(nome, valor)))
                ' Text, dates and any other type are all written as quoted labels.
                Case Main.tiposUnidadesEnum.Texto
                    Propriedade = String.Format("'{0}',$,IFCLABEL('{1}'),$", nome, valor)
                Case Main.tiposUnidadesEnum.Data
                    Propriedade = String.Format("'{0}',$,IFCLABEL('{1}'),$", nome, valor)
                Case Else
                    Propriedade = String.Format("'{0}',$,IFCLABEL('{1}'),$", nome, valor)
            End Select
        Catch ex As Exception
            ' A value that fails encoding or conversion, such as a non-numeric value under Massa,
            ' is written without a value.
            Propriedade = String.Format("'{0}',$,$,$", nome)
        End Try

        Return Propriedade

    End Function

    ''' <summary>
    ''' Links the element, given as a bare number, to one material layer set built from
    ''' InfoMaterial.
    ''' </summary>
    Private Sub ifcRelAssociatesMaterial(idProxy As String, ClasseDoc As InfoModelo3d.ClasseOcorrencia)
        ID += 1
        Dim ID_Material As Integer = ID
        IFC.Add(String.Format("#{0}=IFCRELASSOCIATESMATERIAL('{1}',{2},$,$,(#{3}),{4});",
                          ID_Material, rndString, IDOwnerHistory, idProxy, ifcMaterialLayerSet(ClasseDoc)))
    End Sub

    ''' <summary>
    ''' A layer set with a single layer, named by NomeMaterial.
    ''' </summary>
    Private Function ifcMaterialLayerSet(ClasseDoc As InfoModelo3d.ClasseOcorrencia) As String
        ID += 1
        Dim ID_MatLayerSet As Integer = ID
        ' IFC4 adds a Description to the set and to the material, IFC2X3 has neither.
        IFC.Add(String.Format("#{0}=IFCMATERIALLAYERSET(({1}),{2}{3});", ID_MatLayerSet, ifcMaterialLayer(ClasseDoc), ReadString(ClasseDoc.InfoMaterial.NomeMaterial),
                              If(InfoIFC.FormatoIFC = IFCFormtTypeEnum.ifc4, ",$", "")))
        Return String.Format("#{0}", ID_MatLayerSet)
    End Function

    ''' <summary>
    ''' Both formats give the layer its material and the Espessura thickness; only IFC4 also writes
    ''' the material, appearance and category names.
    ''' </summary>
    Private Function ifcMaterialLayer(ClasseDoc As InfoModelo3d.ClasseOcorrencia)
        ID += 1
        Dim ID_MatLayer As Integer = ID
        Select Case InfoIFC.FormatoIFC
            Case IFCFormtTypeEnum.ifc2x3
                ' An IFC2X3 layer holds only its material, thickness and ventilation.
                IFC.Add(String.Format("#{0}=IFCMATERIALLAYER({1},{2},$);", ID_MatLayer, ifcMaterial(ClasseDoc), ClasseDoc.InfoMaterial.Espessura))
            Case IFCFormtTypeEnum.ifc4
                IFC.Add(String.Format("#{0}=IFCMATERIALLAYER({1},{2},$,{3},{4},{5},$);",
                    ID_MatLayer, ifcMaterial(ClasseDoc), ClasseDoc.InfoMaterial.Espessura, ReadString(ClasseDoc.InfoMaterial.NomeMaterial), ReadString(ClasseDoc.InfoMaterial.NomeAparencia), ReadString(ClasseDoc.InfoMaterial.NomeCategoria)))
        End Select
        Return String.Format("#{0}", ID_MatLayer)
    End Function

    ''' <summary>
    ''' Callers reach this only when InfoMaterial is set, through the check in
    ''' ifcbuildingelementproxy. For IFC4, two unset trailing slots are appended.
    ''' </summary>
    Private Function ifcMaterial(ClasseDoc As InfoModelo3d.ClasseOcorrencia) As String
        Dim Descricao As String = "$"
        If Not ClasseDoc.InfoMaterial Is Nothing Then Descricao = ClasseDoc.InfoMaterial.NomeMaterial

        ID += 1
        Dim ID_Material As Integer = ID
        IFC.Add(String.Format("#{0}=IFCMATERIAL({1}{2});", ID_Material, ReadString(Descricao), If(InfoIFC.FormatoIFC = IFCFormtTypeEnum.ifc4, ",$,$", "")))
        Return String.Format("#{0}", ID_Material)
    End Function


#End Region

#Region "Report"
    ''' <summary>
    ''' Inserted at the head of the list after sorting, as the STEP header. FILE_DESCRIPTION and
    ''' FILE_SCHEMA use the enum's DescriptionAttribute text, and the schema drops its spaces, so "A
    ''' B" becomes "AB". FILE_NAME carries the file name, the current time, the author and the app
    ''' version.
    ''' </summary>
    Private Sub Header()
        'Inicio Qualquer Programa
        IFC.Insert(0, "ISO-10303-21;")
        IFC.Insert(1, "HEADER;")
        IFC.Insert(2, String.Format("FILE_DESCRIPTION(('Schema file: {0}'),'2;1');", GetDescription(InfoIFC.FormatoIFC)))
        IFC.Insert(3, String.Format("FILE_NAME({0}, '{1}', ({2}), ('buildingSMART International'), {3}, 'galriVo Tecnologia', {4});", ReadString(InfoIFC.NomeArquivo), Now, ReadString(InfoIFC.Autor),
                                  ReadString("Export IFC - " & InfoIFC.VersaoApp), ReadString(InfoIFC.Autor)))
        IFC.Insert(4, String.Format("FILE_SCHEMA(('{0}'));", GetDescription(InfoIFC.FormatoIFC).Replace(" ", "")))
        IFC.Insert(5, "ENDSEC;")
        'Final Qualquer Programa
        IFC.Insert(6, "DATA;")
        IFC.Insert(7, "")
    End Sub

    ''' <summary>
    ''' Reads the DescriptionAttribute from the enum member through reflection; a member without one
    ''' returns its own name.
    ''' </summary>
    Shared Function GetDescription(ByVal value As [Enum]) As String
        Dim info As FieldInfo = value.[GetType]().GetField(value.ToString())
        Dim info2() As Object = info.GetCustomAttributes(GetType(DescriptionAttribute), False)


        If info2.Length = 0 Then
            Return value.ToString()
        Else
            Return DirectCast(info2(0), DescriptionAttribute).Description
        End If
    End Function

    ''' <summary>
    ''' Every line here starts with "#" and a number. The first character is dropped, the lines are
    ''' ordered by the integer before "=", and "#" is put back. For the project part this turns the
    ''' added order #102, #103, ... #100 into #100 to #113. A line without a number before "=" would
    ''' make Integer.Parse throw.
    ''' </summary>
    Private Sub ReordenaLista()
        For i = 0 To IFC.Count - 1
            IFC(i) = IFC(i).Replace("vbLf & #", "").Remove(0, 1)
        Next

        IFC = IFC.OrderBy(Function(x) Integer.Parse(x.Split("=")(0))).ToList
        For i = 0 To IFC.Count - 1
            IFC(i) = IFC(i).Insert(0, "#")
        Next

    End Sub

    ''' <summary>
    ''' Closes the DATA section and the STEP file after a blank line.
    ''' </summary>
    Private Sub Foot()
        IFC.Add("")
        IFC.Add("ENDSEC;")
        IFC.Add("END-ISO-10303-21;")
    End Sub

    Private Function ReadString(value As String) As String
        ' In VB, Nothing also compares equal to "", so both give an empty quoted string. Any other
        ' value has its quotes and non-ASCII characters written as hex escapes before quoting.
        If value = "" Then Return "''"
        Return String.Format("'{0}'", ConvertCharsToHex(value))
    End Function

    ''' <summary>
    ''' Returns True once cancellation has been requested on the BackgroundWorker; with no worker it
    ''' never reports cancellation.
    ''' </summary>
    Private Function ProcessoCancelado() As Boolean
        If Not ProcessoGeral Is Nothing Then
            If ProcessoGeral.CancellationPending Then
                ProcessoGeral.CancelAsync()
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the quoted name or display name. A substitute occurrence shows its parent's values
    ''' unless IncluirOcorrenciaFantasma is set, and any other Propriedade returns Nothing.
    ''' </summary>
    Private Function GetNameDisplay(Ocorrencia As InfoModelo3d.ClasseOcorrencia, Propriedade As String) As String
        Dim Valor As String = Nothing

        Select Case Propriedade
            Case "Name"
                If Ocorrencia.IsSubstitute And Not IncluirOcorrenciaFantasma Then
                    Valor = ReadString(Ocorrencia.ParentOccurrence.Name)
                Else
                    Valor = ReadString(Ocorrencia.Name)
                End If
            Case "DisplayName"
                If Ocorrencia.IsSubstitute And Not IncluirOcorrenciaFantasma Then
                    Valor = ReadString(Ocorrencia.ParentOccurrence.DisplayName)
                Else
                    Valor = ReadString(Ocorrencia.DisplayName)
                End If
        End Select

        Return Valor

    End Function

#End Region


End Class
