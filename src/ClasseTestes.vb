' Captures a snapshot of an Inventor assembly occurrence: its names, the file of the document
' behind it, the position of its origin rounded to two decimals, and, for part occurrences, a
' model of every face. ClassOcc builds one Position and one FaceModel per face while it is being
' constructed. All data is therefore read from Inventor at construction and held in plain
' properties afterwards.
Imports System.Collections.Generic
Imports System.Linq
Imports Inventor

Public Class ClasseTestes

    Public Sub New(asmDoc As AssemblyDocument)
    End Sub

    Public Class ClassOcc
        Public Property Name As String
        Public Property DisplayName As String
        Public Property InternalName As String
        Public Property FileName As String
        Public Property Position As Position
        Public Property FacesModel As List(Of FaceModel)

        ''' <summary>
        ''' Occurrences whose definition is not a PartComponentDefinition, such as sub-assemblies,
        ''' keep an empty FacesModel, because TryCast yields Nothing for them.
        ''' </summary>
        Public Sub New(occurrence As ComponentOccurrence)
            Me.Name = occurrence.Name
            Me.DisplayName = occurrence._DisplayName
            Me.FileName = occurrence.Definition.Document.FullFileName
            Me.Position = New Position(occurrence)

            Me.FacesModel = New List(Of FaceModel)
            Me.InternalName = occurrence.Definition.Document.InternalName

            Dim partCompdef As PartComponentDefinition = TryCast(occurrence.Definition, PartComponentDefinition)

            If partCompdef IsNot Nothing Then
                ' Faces from every surface body go into one flat list, body by body, in the order
                ' Inventor enumerates them.
                partCompdef.SurfaceBodies.Cast(Of SurfaceBody).ToList.ForEach(Sub(body As SurfaceBody)
                                                                                  body.Faces.Cast(Of Face).ToList.ForEach(Sub(face As Face)
                                                                                                                              Dim newFaceModel As New FaceModel(face)
                                                                                                                              FacesModel.Add(newFaceModel)
                                                                                                                          End Sub)
                                                                              End Sub)
            End If
        End Sub
    End Class

    Public Class Position
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
        ''' <summary>
        ''' GetCoordinateSystem fills the origin and the three axis vectors through its ByRef
        ''' arguments. Only the origin is kept, rounded to two places, so 12.3456 becomes 12.35.
        ''' </summary>
        Public Sub New(occurrence As ComponentOccurrence)
            Dim pointOrigem As Point = Nothing
            Dim normalXid As Vector = Nothing
            Dim normalYid As Vector = Nothing
            Dim normalZid As Vector = Nothing
            occurrence.Transformation.GetCoordinateSystem(pointOrigem, normalXid, normalYid, normalZid)
            X = Math.Round(pointOrigem.X, 2)
            Y = Math.Round(pointOrigem.Y, 2)
            Z = Math.Round(pointOrigem.Z, 2)
        End Sub
    End Class
    Public Class FaceModel
        Public Property InternalName As String
        Public Property SurfaceType As SurfaceTypeEnum
        Public Property Vertices As List(Of Point)
        Public Sub New(face As Face)
            Me.InternalName = face.InternalName
            Me.SurfaceType = face.SurfaceType
            ' Vertices holds one Inventor Point per vertex of the face, in the order the face
            ' enumerates its vertices.
            Me.Vertices = face.Vertices.Cast(Of Vertex).Select(Function(vertex) vertex.Point).ToList
        End Sub
    End Class

End Class
