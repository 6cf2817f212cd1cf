' Provides shared helpers that turn Inventor data into export text. They read an appearance
' colour, format numbers with a dot as the decimal separator, look up document properties, and
' escape quotes and non-ASCII characters as \X\ and \X2\ hex sequences. ReadColorObject,
' readPropertySets and convertStr catch exceptions and return a default value instead. ReportStep
' appends a timestamped step to a ClasseReport.
Imports System.Runtime.InteropServices

Module Funcoes
    ''' <summary>
    ''' Each call returns a new GUID in its standard hyphenated text form.
    ''' </summary>
    Public Function rndString() As String
        Return Guid.NewGuid().ToString()
    End Function
    ''' <summary>
    ''' Starts from grey 80, then scans the asset's parameters by display name. An enabled tint
    ''' colour wins whatever its position, while the plain Color is used only if no colour has been
    ''' taken yet.
    ''' </summary>
    Public Function ReadColorObject(oAppearance As Inventor.Asset) As InfoModelo3d.CorObjeto

        Dim newCor As New InfoModelo3d.CorObjeto
        newCor.R = convertRGB(80)
        newCor.G = convertRGB(80)
        newCor.B = convertRGB(80)
        Dim OpaqueColor = Nothing
        Dim Transparencia As Double = 0

        Try

            For i = 1 To oAppearance.Count
                Select Case oAppearance(i).DisplayName
                    Case "Tint Color"
                        If oAppearance("common_Tint_toggle").Value = True Then
                            OpaqueColor = oAppearance(oAppearance(i).Name).value
                        End If

                    Case "Color"
                        If OpaqueColor Is Nothing Then OpaqueColor = oAppearance(oAppearance(i).Name).value
                    Case "Transparency"
                        ' The Transparency value is stored unchanged in the colour's Opacidade.
                        Transparencia = oAppearance(oAppearance(i).Name).value
                    Case Else
                End Select
            Next

            newCor.NomeCor = oAppearance.DisplayName
            ' If neither colour parameter was found, OpaqueColor is Nothing and this throws. That
            ' leads to grey 120 with the transparency read so far.
            newCor.R = convertRGB(OpaqueColor.Red)
            newCor.G = convertRGB(OpaqueColor.Green)
            newCor.B = convertRGB(OpaqueColor.Blue)
            newCor.Opacidade = Transparencia

        Catch ex As Exception
            newCor.Opacidade = Transparencia
            newCor.R = convertRGB(120)
            newCor.G = convertRGB(120)
            newCor.B = convertRGB(120)
        End Try

        Return newCor
    End Function
    ''' <summary>
    ''' Scales a 0–255 channel to 0–1 with three decimals and a dot separator: 80 gives "0.314" and
    ''' 255 gives "1.000".
    ''' </summary>
    Public Function convertRGB(valorCor As Byte) As String
        Dim strCor As String = Convert.ToDecimal(valorCor / 255).ToString("0.000").Replace(",", ".")
        Return (strCor)
    End Function
    ''' <summary>
    ''' Replaces apostrophes with spaces and commas with dots, so "1,5'" becomes "1.5 ".
    ''' </summary>
    Public Function convertText(TextoOriginal As String) As String
        Return (TextoOriginal.Replace("'", " ").Replace(",", "."))
    End Function

    ''' <summary>
    ''' Returns Nothing when the set or the property cannot be found or read, so callers must handle
    ''' Nothing.
    ''' </summary>
    Public Function readPropertySets(pSets As Inventor.PropertySets, PropertySet As String, [Property] As String) As String
        Dim nomePropriedade As String = Nothing
        Try
            nomePropriedade = pSets.Item(PropertySet).Item([Property]).Value
        Catch ex As Exception
            nomePropriedade = Nothing
        End Try
        Return nomePropriedade
    End Function
    Public Function convertStr(valor As String) As String
        Try
            ' An integer string gets ".0" appended, so "12" gives "12.0". Any other string only
            ' has its commas turned into dots, so "1,5" gives "1.5". A Nothing input fails
            ' TryParse, then throws on Replace, and the result is "0".
            Select Case True
                Case Integer.TryParse(valor, Nothing)
                    convertStr = String.Format("{0}.0", valor)

                Case Else
                    convertStr = valor.Replace(",", ".")
            End Select
        Catch ex As Exception
            convertStr = "0"
        End Try

        Return convertStr
    End Function


    ''' <summary>
    ''' Both branches multiply the parsed value by 10, so "2.5" gives "25" under a culture that uses
    ''' a dot. A non-numeric value makes CDbl throw, and nothing here catches it.
    ''' </summary>
    Public Function converterValorProp(NomeProp As String, valor As String) As String
        Dim ReturnValue As String = Nothing
        Select Case NomeProp
            Case "Flat Pattern Width",
                 "Flat Pattern Length"

                ReturnValue = CDbl(valor) * 10

            Case Else
                ReturnValue = CDbl(valor) * 10
        End Select
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Formats with four decimals and a dot separator, so 1.23456 gives "1.2346".
    ''' </summary>
    Public Function FormatDouble2String(doubleValue As Double)
        Dim stringvalue As String = Convert.ToDecimal(doubleValue).ToString("0.0000").Replace(",", ".")
        Return stringvalue
    End Function

    ''' <summary>
    ''' Characters up to code 127 pass through unchanged, except the apostrophe and the double
    ''' quote; the double quote becomes "\X\22".
    ''' </summary>
    Public Function ConvertCharsToHex(input As String) As String

        Dim outputBuilder As System.Text.StringBuilder = New System.Text.StringBuilder()

        ' outros caracteres especiais que precisam ser convertidos
        Dim specialChars As [String] = "'" + ChrW(34)

        For Each c As Char In input
            ' Quotes and non-ASCII characters become \X\ followed by hex: an apostrophe gives
            ' "\X\27" and "é" gives "\X\E9". Codes above 255 take four digits between \X2\ and
            ' \X0\: "–" gives "\X2\2013\X0\".
            If specialChars.Contains(c) OrElse AscW(c) > 127 Then ' só convert se for especial (* substitua o que quiser em '...')
                Dim i As Integer = AscW(c)
                Dim hexCode As String = i.ToString("X2") ' hex é a conversão final
                If i > 255 Then
                    outputBuilder.Append("\X2\" + i.ToString("X4") + "\X0\")
                Else
                    outputBuilder.Append("\X\" + hexCode)
                End If
            Else
                outputBuilder.Append(c)
            End If
        Next

        Return outputBuilder.ToString()
    End Function

    ''' <summary>
    ''' Stamps each step with Now, so the list holds local wall-clock times in call order.
    ''' </summary>
    Public Sub ReportStep(Report As ClasseReport, StepDescriprion As String)
        Report.ListaSteps.Add(New ClasseReport.Steps With {.Description = StepDescriprion, .Time = Now})
    End Sub
End Module
