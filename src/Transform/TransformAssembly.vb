Namespace Transform
''' <summary>
''' Holds an assembly's translation and the origin it is measured from.
''' </summary>
Public Class TransformAssembly

    ''' <summary>
    ''' Translação de um assembly
    ''' </summary>
    Public Property Trans As Translation


    ''' <summary>
    ''' Origem de validação de uma translação
    ''' </summary>
    Public Property Origin As Origin

End Class
End Namespace
