''' <summary>
''' Writes the occurrence called Name as the IFC entity IFCElement (for example IfcBeam).
''' </summary>
Public Class ClasseElementosIFC
    Public Property Name As String
    Public Property IFCElement As String
End Class
