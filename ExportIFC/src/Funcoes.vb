' Shared helpers for the export: they build identifiers from fresh GUIDs, turn Inventor appearance
' assets into colour records, read property-set values, and format numbers and text for output.
' Colour channels come out as 0–1 strings with three decimals and a dot separator. Numeric strings
' are made dot-decimal, and integers gain ".0". Text escapes quotes and non-ASCII characters with
' \X\ and \X2\ sequences. ReportStep appends timestamped entries to a ClasseReport in the order it
' is called.
Imports System.Text
Imports Export_IFC.Main
Imports Export_IFC.PropriedadeArquivos

Module Funcoes

    ''' <summary>
    ''' Each call encodes a new GUID through IfcGuidEncoder, so repeated calls give different
    ''' strings.
    ''' </summary>
    Public Function rndString() As String
        Return IfcGuidEncoder.ToIfcGuid(Guid.NewGuid())
    End Function

    ''' <summary>
    ''' Scans every asset value by display name. Tint Color overwrites the colour whenever the
    ''' common_Tint_toggle value is True, whatever its position in the loop. Color is taken only if
    ''' nothing has been taken yet.
    ''' </summary>
    Public Function ReadColorObject(oAppearance As Inventor.Asset) As InfoModelo3d.CorObjeto

        Dim corObj As New InfoModelo3d.CorObjeto
        corObj.R = convertRGB(80)
        corObj.G = convertRGB(80)
        corObj.B = convertRGB(80)
        Dim CorReceberTexto As Object = Nothing
        Dim opacidade As Double = 0.0

        Try
            Dim qtd As Integer = oAppearance.Count
            For k As Integer = 1 To qtd Step 1
                Select Case oAppearance(k).DisplayName
                    Case "Tint Color"
                        If oAppearance("common_Tint_toggle").Value = True Then
                            CorReceberTexto = oAppearance.Item(oAppearance(k).Name).value
                        End If
                    Case "Color"
                        If CorReceberTexto Is Nothing Then
                            CorReceberTexto = oAppearance.Item(oAppearance(k).Name).value
                        End If
                    Case "Transparency"
                        opacidade = oAppearance.Item(oAppearance(k).Name).value
                End Select
            Next

            corObj.NomeCor = oAppearance.DisplayName
            ' If neither Color nor Tint Color was found, CorReceberTexto is still Nothing and this
            ' member access throws. The Catch then gives grey 120 on each channel, which is
            ' 120/255 → "0.471".
            corObj.R = convertRGB(CorReceberTexto.Red)
            corObj.G = convertRGB(CorReceberTexto.Green)
            corObj.B = convertRGB(CorReceberTexto.Blue)
            corObj.Opacidade = CStr(opacidade)

        Catch ex As Exception
            corObj.Opacidade = opacidade
            corObj.R = convertRGB(120)
            corObj.G = convertRGB(120)
            corObj.B = convertRGB(120)
        End Try
        Return corObj

    End Function

    ''' <summary>
    ''' Scales a byte from 0–255 to 0–1 with three decimals, e.g. 128 → 0.50196 → "0.502". The
    ''' Replace turns a comma from a comma-decimal culture into a dot.
    ''' </summary>
    Public Function convertRGB(valorCor As Byte) As String
        Dim valorConvertido = Convert.ToDecimal(valorCor / 255).ToString("0.000").Replace(",", ".")
        Return valorConvertido
    End Function

    ''' <summary>
    ''' For example, "O'Neil, A" becomes "O Neil. A".
    ''' </summary>
    Public Function convertText(TextoOriginal As String) As String
        Return TextoOriginal.Replace("'", " ").Replace(",", ".")
    End Function

    ''' <summary>
    ''' Any failure, such as a missing set or property name, returns Nothing instead of throwing.
    ''' </summary>
    Public Function readPropertySets(pSets As Inventor.PropertySets, PropertySet As String, [Property] As String) As String
        Dim Ret As String = Nothing
        Try
            Ret = pSets.Item(PropertySet).Item([Property]).Value
        Catch ex As Exception
            Ret = Nothing
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Integer text gains ".0", e.g. "12" → "12.0". Other text has commas turned into dots, e.g.
    ''' "3,5" → "3.5". Nothing fails TryParse, then throws on Replace, so the Catch returns "0".
    ''' </summary>
    Public Function convertStr(valor As String) As String
        Dim ValorConv As String = Nothing
        Try
            Select Case True

                'os int precisam de .0 no final ja para os double nao
                Case Int32.TryParse(valor, -1)
                    ValorConv = String.Format("{0}.0", valor)

                Case Else
                    valor = valor.Replace(",", ".")
                    ValorConv = valor
            End Select
        Catch ex As Exception
            ValorConv = "0"
        End Try
        Return ValorConv
    End Function

    ''' <summary>
    ''' Both branches multiply by 10, so every property name gets the same result, e.g. "2.5" → 25.
    ''' CDbl reads with the current culture and throws on non-numeric text; nothing here catches it.
    ''' </summary>
    Public Function converterValorProp(NomeProp As String, valor As String) As String
        Dim valor_ As String = Nothing

        Select Case NomeProp
            Case "Flat Pattern Length", "Flat Pattern Width"
                'quero em mm
                valor_ = CDbl(valor) * 10
            Case Else
                'quero em mm
                valor_ = CDbl(valor) * 10

        End Select
        Return valor_
    End Function

    ''' <summary>
    ''' Invariant culture keeps the dot whatever the system locale. A whole number gets a trailing
    ''' dot, e.g. 5 → "5.", while 2.5 stays "2.5".
    ''' </summary>
    Public Function FormatComPonto(valor As Double) As String
        ' Formatado com ponto decimal e sem separador de milhar
        Dim resultado As String = valor.ToString("0.################", System.Globalization.CultureInfo.InvariantCulture)
        ' Sempre força ponto (não vírgula)
        If Not resultado.Contains(".") Then
            resultado &= "."
        End If
        Return resultado
    End Function

    Public Function ConvertHexToChars(ByVal input As String) As String
        Dim result As New StringBuilder()
        ' Characters below 128, other than the two quote marks, pass through unchanged.
        For Each c As Char In input
            Select Case c
                ' Apostrophes, double quotes and characters from 128 to 255 are written as "\X\"
                ' plus two hex digits: é gives "\X\E9" and ' gives "\X\27". Characters above 255
                ' take four between "\X2\" and "\X0\": € gives "\X2\20AC\X0\".
                Case "'"c, """"c, ChrW(128) To ChrW(65535)
                    Dim hexCode = AscW(c).ToString("X2")
                    result.Append(If(AscW(c) > 255, "\X2\" & AscW(c).ToString("X4") & "\X0\", "\X\" & hexCode))
                Case Else
                    result.Append(c)
            End Select
        Next
        Return result.ToString()
    End Function

    ''' <summary>
    ''' Time is taken from Now at the moment of the call, so ListaSteps keeps steps in the order
    ''' they were reported.
    ''' </summary>
    Public Sub ReportStep(Report As ClasseReport, StepDescriprion As String)
        Report.ListaSteps.Add(
            New ClasseReport.Steps() With {
                .Description = StepDescriprion,
                .Time = Now
            })

    End Sub
End Module
