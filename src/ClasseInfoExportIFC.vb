''' <summary>
''' Names and settings written into the IFC file. UCSName stays "" when no user coordinate system
''' is used.
''' </summary>
Public Class ClasseInfoExportIFC
    Public Property UCSName As String = ""
    Public Property ifcproject As String
    Public Property ifcprojectDescription As String
    Public Property ifcsite As String
    Public Property ifcsitedescription As String
    Public Property ifcbuilding As String
    Public Property ifcbuildingdescription As String
    Public Property Autor As String
    Public Property FormatoIFC As IFCFormtTypeEnum
    Public Property NomeArquivo As String
    Public Property VersaoApp As String
End Class
