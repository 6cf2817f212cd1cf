Imports ExportIFC_API
Imports Xunit

''' <summary>
''' ClasseTestes.ClassOcc and ModuloFaces on assemblies opened by the Inventor stand-in.
''' </summary>
Public Class ModeloTests
    ''' <summary>
    ''' CType throws if the active document is not an assembly.
    ''' </summary>
    Private Shared Function Ocorrencias(App As Inventor.Application) As Inventor.ComponentOccurrences
        Return CType(App.ActiveDocument, Inventor.AssemblyDocument).ComponentDefinition.Occurrences
    End Function

    <Fact>
    Sub DescreveUmaOcorrencia()
        ' The first occurrence is a part with two faces, a square and a triangle, and the second
        ' is a subassembly.
        Dim app = Abrir(Montagem("<occurrence name=""Plate:1"" origin=""1.234 5.678 0""><part file=""C:\Models\Plate.ipt"">" &
                                 "<body vertices=""0 0 0  1 0 0  1 1 0  0 1 0"" faces=""1 2 3 4; 1 2 3""/></part></occurrence>", SubMontagem("Sub:1", "", Peca("Plate:2"))))
        Dim occ = Ocorrencias(app)(1)
        Dim d As New ClasseTestes.ClassOcc(occ)
        Assert.Equal({"Plate:1", "Plate:1", "C:\Models\Plate.ipt", CStr(occ.Definition.Document.InternalName)}, {d.Name, d.DisplayName, d.FileName, d.InternalName})
        ' Position components are rounded to two places: 1.234 becomes 1.23 and 5.678 becomes
        ' 5.68.
        Assert.Equal(New Double() {1.23, 5.68, 0}, {d.Position.X, d.Position.Y, d.Position.Z})
        Assert.Equal(2, d.FacesModel.Count)
        ' FacesModel(1) is zero-based, so it matches the second face, Faces(2), which is
        ' one-based.
        Assert.Equal(CStr(occ.Definition.SurfaceBodies(1).Faces(2).InternalName), d.FacesModel(1).InternalName)
        Assert.Equal(Inventor.SurfaceTypeEnum.kPlaneSurface, d.FacesModel(1).SurfaceType)
        ' The triangle's indices 1 2 3 select the first three vertices of the body.
        Assert.Equal("0 0 0;1 0 0;1 1 0", String.Join(";", d.FacesModel(1).Vertices.Select(Function(p) $"{p.X} {p.Y} {p.Z}")))
        ' A subassembly occurrence gives an empty face list.
        Assert.Empty(New ClasseTestes.ClassOcc(Ocorrencias(app)(2)).FacesModel)
    End Sub

    <Fact>
    Sub ColetaProxiesDasFacesDaSubmontagem()
        ' Plate:2 sits at 10+5 along X; Plate:3 sits under Inner:1 at X 10 and Y 0+3; the
        ' subassembly text is renamed to weldment.
        Dim app = Abrir(Montagem(SubMontagem("Sub:1", "origin=""10 0 0""", Peca("Plate:2", "origin=""5 0 0"""), SubMontagem("Inner:1", "origin=""0 3 0""", Peca("Plate:3"))).Replace("assembly", "weldment"), Peca("Plate:1")))
        Dim cantos = New ModuloFaces(app).oProxCol.Cast(Of Inventor.FaceProxy).Select(Function(f) String.Join(";", f.Vertices.Cast(Of Inventor.Vertex).Select(Function(v) $"{v.Point.X} {v.Point.Y}")))
        ' Corners carry the summed offsets of every enclosing occurrence, and the top-level
        ' Plate:1 contributes no proxy.
        Assert.Equal({"15 0;16 0;16 1;15 1", "10 3;11 3;11 4;10 4"}, cantos)
        ' With only a top-level part, oProxCol stays Nothing instead of becoming an empty
        ' collection.
        Assert.Null(New ModuloFaces(Abrir(Montagem(Peca("Plate:1")))).oProxCol)
    End Sub
End Class
