' Stand-in for the Autodesk Inventor API, which is a whole CAD system and can't run here. It holds
' only the members that ExportIFC_API calls, with the behaviour that they rely on, and
' Documents.Open, which reads an assembly description (XML, lengths in centimetres) in place of
' an Inventor file. Enum values left unnamed are 0.

Public Enum DocumentTypeEnum
    kPartDocumentObject = 1
    kAssemblyDocumentObject = 2
End Enum

Public Enum ObjectTypeEnum
    kAssemblyComponentDefinitionObject = 1
    kVirtualComponentDefinitionObject = 2
    kWeldmentComponentDefinitionObject = 3
End Enum

Public Enum BOMStructureEnum
    kPhantomBOMStructure = 1
End Enum

Public Enum AppearanceSourceTypeEnum
    kOverrideAppearance = 100609
End Enum

Public Enum SurfaceTypeEnum
    kPlaneSurface = 1
End Enum

''' <summary>
''' A 1-based collection, enumerable with For Each.
''' </summary>
Public Class OneBasedCollection(Of T)
    Implements IEnumerable
    Friend ReadOnly Itens As New List(Of T)

    Default Public ReadOnly Property Item(Index As Integer) As T
        Get
            Return Itens(Index - 1)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return Itens.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Itens.GetEnumerator()
    End Function
End Class

Public Class Application
    Public Property ActiveDocument As Document
    Public ReadOnly Property Documents As Documents
    Public ReadOnly Property TransientGeometry As New TransientGeometry
    Public ReadOnly Property TransientObjects As New TransientObjects

    Public Sub New()
        Documents = New Documents(Me)
    End Sub
End Class

Public Class TransientGeometry
    Public Function CreatePoint(X As Double, Y As Double, Z As Double) As Point
        Return New Point(X, Y, Z)
    End Function
End Class

Public Class TransientObjects
    Public Function CreateObjectCollection() As ObjectCollection
        Return New ObjectCollection
    End Function
End Class

Public Class ObjectCollection
    Inherits OneBasedCollection(Of Object)

    Public Sub Add(Item As Object)
        Itens.Add(Item)
    End Sub
End Class

Public Class Point
    Public Property X As Double
    Public Property Y As Double
    Public Property Z As Double

    Friend Sub New(X As Double, Y As Double, Z As Double)
        Me.X = X : Me.Y = Y : Me.Z = Z
    End Sub

    Public Sub TransformBy(Matrix As Matrix)
        Dim p = {X, Y, Z, 1}
        X = 0 : Y = 0 : Z = 0
        For k = 0 To 3
            X += Matrix.M(0, k) * p(k)
            Y += Matrix.M(1, k) * p(k)
            Z += Matrix.M(2, k) * p(k)
        Next
    End Sub
End Class

Public Class Vector
    Public Property X As Double
    Public Property Y As Double
    Public Property Z As Double

    Friend Sub New(X As Double, Y As Double, Z As Double)
        Me.X = X : Me.Y = Y : Me.Z = Z
    End Sub
End Class

''' <summary>
''' A 4x4 matrix that moves a point p to M p: columns 0 to 2 are the axes, column 3 the origin.
''' </summary>
Public Class Matrix
    Friend M(3, 3) As Double

    Friend Sub New()
        For i = 0 To 3
            M(i, i) = 1
        Next
    End Sub

    ''' <summary>
    ''' Reads origin, xaxis and yaxis (left out: 0 0 0, 1 0 0, 0 1 0); the z axis is x cross y.
    ''' </summary>
    Friend Sub New(e As XElement)
        Me.New()
        Dim o = Numbers(If(e.@origin, "0 0 0")), x = Numbers(If(e.@xaxis, "1 0 0")), y = Numbers(If(e.@yaxis, "0 1 0"))
        Dim z = {x(1) * y(2) - x(2) * y(1), x(2) * y(0) - x(0) * y(2), x(0) * y(1) - x(1) * y(0)}
        For i = 0 To 2
            M(i, 0) = x(i) : M(i, 1) = y(i) : M(i, 2) = z(i) : M(i, 3) = o(i)
        Next
    End Sub

    Friend Shared Function Numbers(Text As String) As Double()
        Return Text.Split(" "c, StringSplitOptions.RemoveEmptyEntries).Select(Function(n) Double.Parse(n, Globalization.CultureInfo.InvariantCulture)).ToArray
    End Function

    Friend Function Copy() As Matrix
        Return New Matrix With {.M = CType(M.Clone(), Double(,))}
    End Function

    ''' <summary>
    ''' Sets this matrix to Matrix x this: this transformation, then Matrix.
    ''' </summary>
    Public Sub TransformBy(Matrix As Matrix)
        Dim r(3, 3) As Double
        For i = 0 To 3
            For j = 0 To 3
                For k = 0 To 3
                    r(i, j) += Matrix.M(i, k) * M(k, j)
                Next
            Next
        Next
        M = r
    End Sub

    Public Sub GetCoordinateSystem(ByRef Origin As Point, ByRef XAxis As Vector, ByRef YAxis As Vector, ByRef ZAxis As Vector)
        Origin = New Point(M(0, 3), M(1, 3), M(2, 3))
        XAxis = Column(0)
        YAxis = Column(1)
        ZAxis = Column(2)
    End Sub

    Private Function Column(j As Integer) As Vector
        Return New Vector(M(0, j), M(1, j), M(2, j))
    End Function
End Class

''' <summary>
''' Opens an assembly description: the opened assembly becomes the ActiveDocument. A document
''' named again by the same file is the same document, read where it is first written.
''' </summary>
Public Class Documents
    Private ReadOnly App As Application
    Private Known As Dictionary(Of String, Document)

    Friend Sub New(App As Application)
        Me.App = App
    End Sub

    Public Function Open(FullFileName As String) As Document
        Known = New Dictionary(Of String, Document)
        Dim e = XElement.Load(FullFileName)
        Dim asm As AssemblyDocument = ReadDocument(e)
        asm.ComponentDefinition = New AssemblyComponentDefinition With {.Document = asm, .Occurrences = ReadOccurrences(e, Nothing)}
        For Each u In e.<ucs>
            asm.ComponentDefinition.UserCoordinateSystems.Add(u.@name, New UserCoordinateSystem With {.Transformation = New Matrix(u)})
        Next
        App.ActiveDocument = asm
        Return asm
    End Function

    Private Function ReadDocument(e As XElement) As Document
        Dim doc As Document = Nothing
        If Known.TryGetValue(e.@file, doc) Then Return doc
        If e.Name = "part" Then
            ' Without an appearance of its own a part shows its material's, named after the material,
            ' with no colour; without a material it has none that can be read.
            Dim part As New PartDocument With {.ActiveAppearance = If(ReadAsset(e.<appearance>.FirstOrDefault), New Asset With {.DisplayName = e.@material}),
                .ActiveMaterial = If(e.@material Is Nothing, Nothing, New Material With {.DisplayName = e.@material, .Category = e.@category, .CategoryName = e.@category}),
                .ComponentDefinition = If(e.@thickness Is Nothing, New PartComponentDefinition,
                                          New SheetMetalComponentDefinition With {.Thickness = New Parameter With {.Value = Matrix.Numbers(e.@thickness)(0)}})}
            If e.@thickness IsNot Nothing Then part.DocumentSubType.DocumentSubTypeID = "{9C464203-9BAE-11D3-8BAD-0060B0CE6BB4}"
            part.ComponentDefinition.Document = part
            For Each b In e.<body>
                part.ComponentDefinition.SurfaceBodies.Itens.Add(New SurfaceBody(b))
            Next
            For Each w In e.<worksurface>
                Dim surface As New WorkSurface
                For Each b In w.<body>
                    surface.SurfaceBodies.Itens.Add(New SurfaceBody(b))
                Next
                part.ComponentDefinition.WorkSurfaces.Itens.Add(surface)
            Next
            doc = part
        Else
            doc = New AssemblyDocument
        End If
        doc.FullFileName = e.@file
        doc.DisplayName = If(e.@name, e.@file)
        For Each p In e.<property>
            If Not doc.PropertySets.ContainsKey(p.@set) Then doc.PropertySets.Add(p.@set, New PropertySet)
            doc.PropertySets(p.@set)(p.@name) = New [Property] With {.Value = p.@value}
        Next
        Known.Add(e.@file, doc)
        Return doc
    End Function

    Private Function ReadOccurrences(e As XElement, Parent As ComponentOccurrence) As ComponentOccurrences
        Dim occs As New ComponentOccurrences
        For Each o In e.<occurrence>
            Dim occ As New ComponentOccurrence With {.Name = o.@name, .ParentOccurrence = Parent, .Local = New Matrix(o),
                .Visible = o.@visible <> "false", .Reference = o.@reference = "true", .Suppressed = o.@suppressed = "true",
                .ReferencedDocumentDescriptor = New DocumentDescriptor With {.ReferenceMissing = o.@missing = "true"},
                .BOMStructure = If(o.@phantom = "true", BOMStructureEnum.kPhantomBOMStructure, 0),
                .IsSubstituteOccurrence = o.@substitute = "true", .OwnAppearance = ReadAsset(o.<appearance>.FirstOrDefault)}
            Dim d = o.Elements.First(Function(x) x.Name <> "appearance")
            Dim doc = ReadDocument(d)
            If TypeOf doc Is PartDocument Then
                occ.Definition = CType(doc, PartDocument).ComponentDefinition
            Else
                occ.Definition = New AssemblyComponentDefinition With {.Document = doc, .Occurrences = ReadOccurrences(d, occ),
                    .Type = If(d.Name = "weldment", ObjectTypeEnum.kWeldmentComponentDefinitionObject, ObjectTypeEnum.kAssemblyComponentDefinitionObject)}
            End If
            occs.Itens.Add(occ)
        Next
        Return occs
    End Function

    Private Shared Function ReadAsset(e As XElement) As Asset
        If e Is Nothing Then Return Nothing
        Dim asset As New Asset With {.DisplayName = e.@name}
        If e.@color IsNot Nothing Then asset.Add("generic_diffuse", "Color", New Color(e.@color))
        If e.@tint IsNot Nothing Then
            asset.Add("common_Tint_color", "Tint Color", New Color(e.@tint))
            asset.Add("common_Tint_toggle", "Tint", e.@tinted = "true")
        End If
        If e.@transparency IsNot Nothing Then asset.Add("generic_transparency", "Transparency", Matrix.Numbers(e.@transparency)(0))
        Return asset
    End Function
End Class

Public Class Document
    Public Property FullFileName As String
    Public Property DisplayName As String
    Public ReadOnly Property InternalName As String = Guid.NewGuid().ToString("B").ToUpper()
    Public ReadOnly Property PropertySets As New PropertySets

    Public ReadOnly Property InventorDocument As Document
        Get
            Return Me
        End Get
    End Property
End Class

Public Class PartDocument
    Inherits Document
    Public Property ComponentDefinition As PartComponentDefinition
    Public Property ActiveMaterial As Material
    Public Property ActiveAppearance As Asset
    Public ReadOnly Property DocumentSubType As New DocumentSubType
    Public Property ModelStateName As String
End Class

Public Class AssemblyDocument
    Inherits Document
    Public Property ComponentDefinition As AssemblyComponentDefinition

    ''' <summary>
    ''' Every document below the assembly, once.
    ''' </summary>
    Public ReadOnly Property AllReferencedDocuments As DocumentsEnumerator
        Get
            Dim docs As New DocumentsEnumerator
            docs.Itens.AddRange(ComponentDefinition.Occurrences.Everywhere.Select(Function(o) CType(o.Definition.Document, Document)).Distinct)
            Return docs
        End Get
    End Property
End Class

Public Class DocumentsEnumerator
    Inherits OneBasedCollection(Of Document)
End Class

Public Class DocumentSubType
    Public Property DocumentSubTypeID As String
End Class

Public Class DocumentDescriptor
    Public Property ReferenceMissing As Boolean
End Class

Public Class Material
    Public Property DisplayName As String
    Public Property Category As Object
    Public Property CategoryName As String
End Class

''' <summary>
''' Property sets by name, each with its properties by name; an unknown name throws.
''' </summary>
Public Class PropertySets
    Inherits Dictionary(Of String, PropertySet)
End Class

Public Class PropertySet
    Inherits Dictionary(Of String, [Property])
End Class

Public Class [Property]
    Public Property Value As Object
End Class

Public Class ComponentDefinition
    Public Property Type As ObjectTypeEnum
    Public Property Document As Object
    Public ReadOnly Property SurfaceBodies As New SurfaceBodies
End Class

Public Class PartComponentDefinition
    Inherits ComponentDefinition
    Public ReadOnly Property WorkSurfaces As New OneBasedCollection(Of WorkSurface)
    Public Property ReferenceComponents As Object
    Public Property RepresentationsManager As Object
    Public Property ModelStates As Object
End Class

Public Class SheetMetalComponentDefinition
    Inherits PartComponentDefinition
    Public Property Thickness As Parameter
End Class

Public Class Parameter
    Public Property Value As Double
End Class

Public Class DerivedPartComponent
    Public Property SolidBodies As Object
    Public Property ReferencedFile As Object
End Class

Public Class AssemblyComponentDefinition
    Inherits ComponentDefinition
    Public Property Occurrences As ComponentOccurrences
    Public ReadOnly Property MassProperties As New MassProperties
    Public ReadOnly Property UserCoordinateSystems As New Dictionary(Of String, UserCoordinateSystem)

    Public Sub New()
        Type = ObjectTypeEnum.kAssemblyComponentDefinitionObject
    End Sub
End Class

Public Class MassProperties
    Public Property Mass As Double
End Class

Public Class UserCoordinateSystem
    Public Property Transformation As Matrix
End Class

Public Class ComponentOccurrencesEnumerator
    Inherits OneBasedCollection(Of ComponentOccurrence)
End Class

Public Class ComponentOccurrences
    Inherits ComponentOccurrencesEnumerator

    Friend Function Everywhere() As List(Of ComponentOccurrence)
        Dim all As New List(Of ComponentOccurrence)
        For Each occ In Itens
            all.Add(occ)
            all.AddRange(occ.SubOccurrences.Everywhere)
        Next
        Return all
    End Function

    ''' <summary>
    ''' The occurrences at any depth whose document is Document.
    ''' </summary>
    Public Function AllReferencedOccurrences(Document As Object) As ComponentOccurrencesEnumerator
        Dim found As New ComponentOccurrencesEnumerator
        found.Itens.AddRange(Everywhere.Where(Function(o) o.Definition.Document Is Document))
        Return found
    End Function
End Class

Public Class ComponentOccurrence
    Public Property Name As String
    Public Property Definition As Object
    Public Property ParentOccurrence As ComponentOccurrence
    Public Property ReferencedDocumentDescriptor As DocumentDescriptor
    Public Property Suppressed As Boolean
    Public Property Reference As Boolean
    Public Property Visible As Boolean
    Public Property IsSubstituteOccurrence As Boolean
    Public Property BOMStructure As BOMStructureEnum
    Public Property MassProperties As Object
    Public Property DefinitionReference As Object
    Friend Property Local As Matrix
    Friend Property OwnAppearance As Asset

    Public ReadOnly Property _DisplayName As String
        Get
            Return Name
        End Get
    End Property

    Public ReadOnly Property DefinitionDocumentType As DocumentTypeEnum
        Get
            Return If(TypeOf Definition Is AssemblyComponentDefinition, DocumentTypeEnum.kAssemblyDocumentObject, DocumentTypeEnum.kPartDocumentObject)
        End Get
    End Property

    Public ReadOnly Property SubOccurrences As ComponentOccurrences
        Get
            Dim asm = TryCast(Definition, AssemblyComponentDefinition)
            Return If(asm Is Nothing, New ComponentOccurrences, asm.Occurrences)
        End Get
    End Property

    ''' <summary>
    ''' A new matrix each time, in the top assembly's space: the parent's times this one's own.
    ''' </summary>
    Public ReadOnly Property Transformation As Matrix
        Get
            Dim m = Local.Copy
            If ParentOccurrence IsNot Nothing Then m.TransformBy(ParentOccurrence.Transformation)
            Return m
        End Get
    End Property

    ''' <summary>
    ''' The occurrence's own appearance when it has one, else its part document's.
    ''' </summary>
    Public ReadOnly Property Appearance As Asset
        Get
            Return If(OwnAppearance, TryCast(Definition.Document, PartDocument)?.ActiveAppearance)
        End Get
    End Property

    Public ReadOnly Property AppearanceSourceType As AppearanceSourceTypeEnum
        Get
            Return If(OwnAppearance Is Nothing, 0, AppearanceSourceTypeEnum.kOverrideAppearance)
        End Get
    End Property

    ''' <summary>
    ''' Result is the face (or face proxy) Geometry placed in this occurrence's context.
    ''' </summary>
    Public Sub CreateGeometryProxy(Geometry As Face, ByRef Result As FaceProxy)
        Result = New FaceProxy With {.InternalName = Geometry.InternalName, .SurfaceType = Geometry.SurfaceType}
        For Each v As Vertex In Geometry.Vertices
            Dim p As New Point(v.Point.X, v.Point.Y, v.Point.Z)
            p.TransformBy(Local)
            Result.Vertices.Itens.Add(New Vertex With {.Point = p})
        Next
    End Sub
End Class

Public Class WorkSurface
    Public ReadOnly Property SurfaceBodies As New SurfaceBodies
End Class

Public Class SurfaceBodies
    Inherits OneBasedCollection(Of SurfaceBody)
End Class

''' <summary>
''' A body of planar faces, each a polygon of 1-based vertex numbers; its facets split each face
''' into a fan of triangles.
''' </summary>
Public Class SurfaceBody
    Public Property Visible As Boolean
    Public ReadOnly Property Faces As New OneBasedCollection(Of Face)
    Private ReadOnly Coordinates As Double()
    Private ReadOnly Triangles As New List(Of Integer)

    Friend Sub New(e As XElement)
        Visible = e.@visible <> "false"
        Coordinates = Matrix.Numbers(e.@vertices)
        For Each polygon In e.@faces.Split(";"c)
            Dim corners = Matrix.Numbers(polygon).Select(Function(n) CInt(n)).ToArray
            Dim face As New Face With {.SurfaceType = SurfaceTypeEnum.kPlaneSurface}
            For Each c In corners
                face.Vertices.Itens.Add(New Vertex With {.Point = New Point(Coordinates(3 * c - 3), Coordinates(3 * c - 2), Coordinates(3 * c - 1))})
            Next
            For k = 1 To corners.Length - 2
                Triangles.AddRange({corners(0), corners(k), corners(k + 1)})
            Next
            Faces.Itens.Add(face)
        Next
    End Sub

    ''' <summary>
    ''' Counts and arrays come back ByRef; indices are 1-based, three per triangle. The faces are
    ''' exact, so Tolerance changes nothing; normals and texture coordinates come back empty.
    ''' </summary>
    Public Sub CalculateFacetsAndTextureMap(Tolerance As Double, ByRef VertexCount As Integer, ByRef FacetCount As Integer,
                                            ByRef VertexCoordinates As Double(), ByRef NormalVectors As Double(),
                                            ByRef VertexIndices As Integer(), ByRef TextureCoordinates As Double())
        VertexCount = Coordinates.Length \ 3
        FacetCount = Triangles.Count \ 3
        VertexCoordinates = CType(Coordinates.Clone(), Double())
        NormalVectors = New Double() {}
        VertexIndices = Triangles.ToArray
        TextureCoordinates = New Double() {}
    End Sub
End Class

Public Class Face
    Public Property InternalName As String = Guid.NewGuid().ToString()
    Public Property SurfaceType As SurfaceTypeEnum
    Public ReadOnly Property Vertices As New OneBasedCollection(Of Vertex)
End Class

Public Class FaceProxy
    Inherits Face
End Class

Public Class Vertex
    Public Property Point As Point
End Class

''' <summary>
''' An appearance: its values by 1-based index or by Name.
''' </summary>
Public Class Asset
    Inherits OneBasedCollection(Of AssetValue)
    Public Property DisplayName As String

    Default Public Overloads ReadOnly Property Item(Name As String) As AssetValue
        Get
            Return Itens.First(Function(v) v.Name = Name)
        End Get
    End Property

    Friend Sub Add(Name As String, DisplayName As String, Value As Object)
        Itens.Add(New AssetValue With {.Name = Name, .DisplayName = DisplayName, .Value = Value})
    End Sub
End Class

Public Class AssetValue
    Public Property Name As String
    Public Property DisplayName As String
    Public Property Value As Object
End Class

Public Class Color
    Public Property Red As Byte
    Public Property Green As Byte
    Public Property Blue As Byte

    Friend Sub New(Text As String)
        Dim c = Matrix.Numbers(Text)
        Red = CByte(c(0)) : Green = CByte(c(1)) : Blue = CByte(c(2))
    End Sub
End Class
