Namespace Transform
Public Class Translation

     ''' <summary>
     ''' Offsets are stored as text and are not parsed or validated here.
     ''' </summary>
     Public Property X As String
     Public Property Y As String
     Public Property Z As String

    ''' <summary>
    ''' quando em rotação pode ser o nomen do eixo ex: Y
    ''' </summary>
    Public Property EixoRotacao As String

    ''' <summary>
    ''' Ângulo em graus
    ''' </summary>
    Public Property AngRotacao As String

End Class
End Namespace
