Imports ExportIFC_API
Imports Xunit

''' <summary>
''' The conversions of Funcoes that the export's lines rest on.
''' </summary>
Public Class FuncoesTests
    <Fact>
    Sub ConverteValoresParaOTextoIFC()
        ' 80/255 is 0.3137, which is written to three decimals as "0.314", and full intensity 255
        ' gives "1.000".
        Assert.Equal({"0.314", "1.000"}, {Funcoes.convertRGB(80), Funcoes.convertRGB(255)})
        ' A comma decimal separator is read as a point, a whole number gains ".0", and Nothing
        ' yields "0" rather than throwing.
        Assert.Equal({"12.0", "3.5", "0"}, {Funcoes.convertStr("12"), Funcoes.convertStr("3,5"), Funcoes.convertStr(Nothing)})
        ' For this property name the value is scaled tenfold, so "2.5" becomes "25".
        Assert.Equal("25", Funcoes.converterValorProp("Flat Pattern Width", "2.5"))
        ' A non-numeric value raises InvalidCastException instead of falling back to a default.
        Assert.Throws(Of InvalidCastException)(Function() Funcoes.converterValorProp("Length", "abc"))
        Assert.Equal("1.5000", CStr(Funcoes.FormatDouble2String(1.5)))
        ' The apostrophe, the double quote and the accented letter each become \X\ followed by two
        ' hex digits, while plain letters and spaces pass through.
        Assert.Equal("d\X\27a\X\E7o \X\22", Funcoes.ConvertCharsToHex("d'aço """))
    End Sub

    <Fact>
    Sub PropriedadeDesconhecidaDaNothing()
        ' Inserts a property into set "S" just ahead of the ucs element of the assembly text.
        Dim app = Abrir(Montagem().Replace("<ucs", "<property set=""S"" name=""Description"" value=""Frame""/><ucs"))
        Dim conjuntos = CType(app.ActiveDocument, Inventor.AssemblyDocument).PropertySets
        Assert.Equal("Frame", Funcoes.readPropertySets(conjuntos, "S", "Description"))
        ' A missing property and a missing set both give Nothing, not an exception.
        Assert.Null(Funcoes.readPropertySets(conjuntos, "S", "Cost"))
        Assert.Null(Funcoes.readPropertySets(conjuntos, "Other", "Description"))
    End Sub

    <Fact>
    Sub LeCorMatizETransparencia()
        Dim app = Abrir(Montagem(
            "<occurrence name=""A:1""><appearance name=""Tinted"" color=""255 0 0"" tint=""0 255 0"" tinted=""true"" transparency=""0.5""/><part file=""C:\Models\A.ipt""/></occurrence>",
            "<occurrence name=""B:1""><appearance name=""NoColor"" transparency=""0.5""/><part file=""C:\Models\B.ipt""/></occurrence>"))
        Dim occs = CType(app.ActiveDocument, Inventor.AssemblyDocument).ComponentDefinition.Occurrences
        ' Occurrences are indexed from 1.
        Dim matiz = Funcoes.ReadColorObject(occs(1).Appearance)
        ' With tinted set, the tint 0 255 0 replaces the base colour 255 0 0, and the transparency
        ' 0.5 comes back as Opacidade.
        Assert.Equal({"Tinted", "0.000", "1.000", "0.000", "0.5"}, {matiz.NomeCor, matiz.R, matiz.G, matiz.B, matiz.Opacidade.ToString})
        Dim cinza = Funcoes.ReadColorObject(occs(2).Appearance)
        ' An appearance with no colour falls back to a grey whose three channels are equal.
        Assert.Equal({"0.471", "0.471", "0.471", "0.5"}, {cinza.R, cinza.G, cinza.B, cinza.Opacidade.ToString})
    End Sub
End Class
