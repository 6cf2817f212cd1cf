Namespace Transform
''' <summary>
''' Origin of the site, in the IFC file's units.
''' </summary>
Public Class Origin
    Public Property X As Double
    Public Property Y As Double
    Public Property Z As Double
End Class
End Namespace
