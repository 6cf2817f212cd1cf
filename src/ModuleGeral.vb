' Holds module-wide conversion settings, such as which occurrence kinds, surfaces and materials to
' include, a factor and the Inventor application, plus the selectable IFC formats.
Imports System.ComponentModel

Module ModuleGeral
    Public Property ConversionType As String

    Public Property IncluirOcorrenciaInvisivel As Boolean
    Public Property IncluirOcorrenciaReferencia As Boolean
    Public Property IncluirOcorrenciaFantasma As Boolean
    Public Property IncluirSurface As Boolean
    Public Property IncluirMaterial As Boolean
    Public Property Fator As Double
    Public Property ThisApplication As Inventor.Application

End Module

Public Enum IFCFormtTypeEnum
    <Description("IFC 4")> ifc4 = 0
    <Description("IFC 2X3")> ifc2x3 = 1
End Enum
