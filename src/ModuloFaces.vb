' Collects the face proxies of the active assembly's first occurrence, expressed in that
' occurrence's context. GetProxies walks the occurrences of a component's definition.
' Sub-assemblies are handled recursively, and each proxy they return is wrapped again through the
' parent component. Faces of non-virtual part occurrences are proxied twice, first into the child
' occurrence and then into the parent. The constructor starts the walk only when the first
' occurrence is itself an assembly.
Imports Inventor

Class ModuloFaces


    Dim ThisApplication As Inventor.Application

    ''' <summary>
    ''' Every GetProxies call overwrites this field. Nested calls finish first, so after a full walk
    ''' it holds the outermost call's collection.
    ''' </summary>
    Public Property oProxCol As Inventor.ObjectCollection

    Public Sub New(ByVal InvApp As Inventor.Application)
        ThisApplication = InvApp
        ' Assumes the active document is an assembly, because other document types fail this
        ' conversion.
        Dim oAsmDoc As Inventor.AssemblyDocument = ThisApplication.ActiveDocument
        Dim oComponent As Inventor.ComponentOccurrence


        ' Inventor collections are 1-based, so this takes the first top-level occurrence.
        oComponent = oAsmDoc.ComponentDefinition.Occurrences.Item(1)

        If oComponent.DefinitionDocumentType = Inventor.DocumentTypeEnum.kAssemblyDocumentObject Then

            '//Get all the proxies in the sub-assemblies
            For Each oProxy As Object In GetProxies(oComponent)

            Next

        End If

    End Sub


    Public Function GetProxies(ByVal oComponent As Inventor.ComponentOccurrence) As Inventor.ObjectCollection
        Dim colProxies As Inventor.ObjectCollection = ThisApplication.TransientObjects.CreateObjectCollection()

        Dim oDefinition As Inventor.AssemblyComponentDefinition
        Dim tempProxy As Inventor.FaceProxy
        Dim oErrObj As Exception
        Dim oPartDef As Inventor.PartComponentDefinition

        ' This assignment assumes the caller passes an assembly occurrence, as both call sites
        ' check before calling.
        oDefinition = oComponent.Definition

        For Each oOccurrence As Inventor.ComponentOccurrence In oDefinition.Occurrences
            ' Weldments are assembly documents too, and their definitions are not of the plain
            ' assembly type.
            If oOccurrence.DefinitionDocumentType = Inventor.DocumentTypeEnum.kAssemblyDocumentObject Then
                '// recursively call the routine upon sub assemblies.
                For Each oProxy As Inventor.FaceProxy In GetProxies(oOccurrence)
                    If Not oProxy Is Nothing Then
                        Try
                            '//create a proxy for the component
                            oComponent.CreateGeometryProxy(oProxy, tempProxy)
                            colProxies.Add(tempProxy)

                        Catch ex As Exception
                            ' If creating the proxy fails, that face is left out and the exception
                            ' is only kept here, replacing any earlier one.
                            oErrObj = ex
                        End Try



                    End If


                Next
            ElseIf Not oOccurrence.Definition.Type = Inventor.ObjectTypeEnum.kVirtualComponentDefinitionObject Then

                ' This branch is reached for non-assembly, non-virtual occurrences, which are
                ' treated as parts.
                oPartDef = oOccurrence.Definition


                For Each oSurfaceBody As Inventor.SurfaceBody In oPartDef.SurfaceBodies

                    For Each oSurfaceFace As Inventor.Face In oSurfaceBody.Faces
                        Dim oProxy1 As Inventor.FaceProxy
                        Dim oProxy2 As Inventor.FaceProxy

                        ' This is the first step of a two-step mapping. A face in the part file
                        ' becomes a proxy in oOccurrence's context, and the next line lifts it
                        ' into oComponent's context, giving the path oComponent > oOccurrence >
                        ' face.
                        oOccurrence.CreateGeometryProxy(oSurfaceFace, oProxy1)

                        oComponent.CreateGeometryProxy(oProxy1, oProxy2)

                        colProxies.Add(oProxy2)

                    Next

                Next



            End If

        Next
        oProxCol = colProxies
        ' Returns the same collection object that was just stored in oProxCol.
        GetProxies = oProxCol

    End Function


End Class
