' Saves export settings held in a ClasseInfoSave to an XML file and rebuilds a ClasseInfoSave from
' such a file. SalvarDados writes a fixed layout of elements. LeituraDados reads most of that
' layout back by child position rather than by name, so the two must keep the same order. The
' module-level XmlDocument is loaded by LeituraDados and then queried by getNodeValue, which
' supplies defaults for the trailing option elements when they are absent.
Imports System.Xml

Module ModuloSave

    ''' <summary>
    ''' Set by each call to LeituraDados and read by getNodeValue, so getNodeValue only works after
    ''' a file has been loaded.
    ''' </summary>
    Dim oXML As XmlDocument

    ''' <summary>
    ''' Writes UTF-8, indented XML under an IFCData root and overwrites any file at FullFileName.
    ''' </summary>
    Public Sub SalvarDados(ByVal FullFileName As String, ClaseInfoIFC As ClasseInfoSave)

        Dim XMLData As New XmlTextWriter(FullFileName, System.Text.Encoding.UTF8)
        XMLData.Formatting = Formatting.Indented

        XMLData.WriteStartDocument()
        XMLData.WriteStartElement("IFCData")

        XMLData.WriteStartElement("IFCInformation")
        ' LeituraDados reads these nine elements at child positions 0 to 8, so they must not be
        ' reordered. IFCTAG and IFCTAGDescription hold the building fields.
        XMLData.WriteElementString("IFCFormat", ClaseInfoIFC.IFCFormat)
        XMLData.WriteElementString("IFCName", ClaseInfoIFC.IFCProject)
        XMLData.WriteElementString("IFCNameDescription", ClaseInfoIFC.IFCProjectDescription)
        XMLData.WriteElementString("IFCSite", ClaseInfoIFC.IFCSite)
        XMLData.WriteElementString("IFCSiteDescription", ClaseInfoIFC.IFCSiteDescription)
        XMLData.WriteElementString("IFCTAG", ClaseInfoIFC.IFCBuilding)
        XMLData.WriteElementString("IFCTAGDescription", ClaseInfoIFC.IFCBuildingDescrption)
        XMLData.WriteElementString("IFCBuildingStorey", ClaseInfoIFC.IFCBuildingStorey)
        XMLData.WriteElementString("IFCBuildingStoreyDescription", ClaseInfoIFC.IFCBuildingStoreyDescrption)
        XMLData.WriteEndElement()

        XMLData.WriteStartElement("IFCProperties")
        XMLData.WriteElementString("IFCTABName", ClaseInfoIFC.IFCTabName)

        ' Both containers are always written, empty for a list that is Nothing, since LeituraDados
        ' reads them by position.
        XMLData.WriteStartElement("IFCPropertiesStandard")
        If ClaseInfoIFC.IFCPropertiesStandard IsNot Nothing Then

            For Each oItemStdProp As ClasseInfoSave.IFCPropStandard In ClaseInfoIFC.IFCPropertiesStandard
                ' Each property is written as an element named after the property, with its value
                ' as text, so Name must be a valid XML element name. LeituraDados turns hyphens in
                ' the name back into spaces.
                XMLData.WriteElementString(oItemStdProp.Name, oItemStdProp.Value)
            Next
        End If
        XMLData.WriteEndElement()

        XMLData.WriteStartElement("IFCPropertiesCustom")
        If ClaseInfoIFC.IFCPropertiesCustom IsNot Nothing Then
            For Each oItemCustomProp As ClasseInfoSave.IFCPropCustom In ClaseInfoIFC.IFCPropertiesCustom
                ' For custom properties the element text is the property's Type, not a value.
                XMLData.WriteElementString(oItemCustomProp.Name, oItemCustomProp.Type)
            Next
        End If
        XMLData.WriteEndElement()
        XMLData.WriteEndElement()

        XMLData.WriteStartElement("IFCOptions")

        ' The transformation and local-point groups are written only when set. LeituraDados checks
        ' whether each group exists and does not rely on its position within IFCOptions.
        If ClaseInfoIFC.IFCTransform IsNot Nothing Then
            XMLData.WriteStartElement("IFCTransformation")
            XMLData.WriteElementString("IFCTransX", ClaseInfoIFC.IFCTransform.X)
            XMLData.WriteElementString("IFCTransY", ClaseInfoIFC.IFCTransform.Y)
            XMLData.WriteElementString("IFCTransZ", ClaseInfoIFC.IFCTransform.Z)
            XMLData.WriteElementString("IFCRotAxis", ClaseInfoIFC.IFCTransform.RotAxis)
            XMLData.WriteElementString("IFCRotValue", ClaseInfoIFC.IFCTransform.RotValue)
            XMLData.WriteEndElement()
        End If

        If ClaseInfoIFC.IFCAssemblyOrigem IsNot Nothing Then
            XMLData.WriteStartElement("IFCSetLocalPoint")
            XMLData.WriteElementString("IFCFilter", ClaseInfoIFC.IFCAssemblyOrigem.Filter)
            XMLData.WriteElementString("IFCSetPointX", ClaseInfoIFC.IFCAssemblyOrigem.X)
            XMLData.WriteElementString("IFCSetPointY", ClaseInfoIFC.IFCAssemblyOrigem.Y)
            XMLData.WriteElementString("IFCSetPointZ", ClaseInfoIFC.IFCAssemblyOrigem.Z)
            XMLData.WriteEndElement()
        End If

        XMLData.WriteEndElement()
        ' These options sit directly under IFCData, after IFCOptions. They are written with
        ' ToString, so Boolean options appear as True or False, the same form as the defaults in
        ' LeituraDados.
        XMLData.WriteElementString("IFCToleranceConvertion", ClaseInfoIFC.Tolerance.ToString)
        XMLData.WriteElementString("IFCCheckExportPhanton", ClaseInfoIFC.IncludePhanton.ToString)
        XMLData.WriteElementString("IFCCheckExportReference", ClaseInfoIFC.IncludeReference.ToString)
        XMLData.WriteElementString("IFCCheckExportHidden", ClaseInfoIFC.IncludeHiden.ToString)
        XMLData.WriteElementString("IFCCheckExportSurface", ClaseInfoIFC.IncludeSurface.ToString)
        XMLData.WriteElementString("IFCCheckExportMaterialLayer", ClaseInfoIFC.IncludeMaterialLayer.ToString)
        XMLData.WriteElementString("IFCCheckIncludeBuildingStorey", ClaseInfoIFC.IncludeBuildingStorey.ToString)
        XMLData.WriteElementString("IFCConversionType", ClaseInfoIFC.ConversionType.ToString)
        XMLData.WriteElementString("IFCResolution", ClaseInfoIFC.Resolution.ToString)

        ' Closes the IFCData root, and Close then flushes and releases the file.
        XMLData.WriteFullEndElement()
        XMLData.Close()
    End Sub

    ''' <summary>
    ''' The information and properties sections are required. If either is missing, Item(0) is
    ''' Nothing and reading its children throws, and this function does not catch that.
    ''' </summary>
    Public Function LeituraDados(ByVal FullFileName As String) As ClasseInfoSave

        Dim ClasseSave As New ClasseInfoSave
        oXML = New XmlDocument
        Dim SavePath = FullFileName
        ' By default Load drops insignificant whitespace, so the indentation written by
        ' SalvarDados adds no text nodes and the ChildNodes indices below match the written
        ' elements.
        oXML.Load(SavePath)

        Dim Informations As Xml.XmlNodeList = oXML.SelectNodes("/IFCData/IFCInformation")

        ClasseSave.IFCFormat = Informations.Item(0).ChildNodes(0).InnerText
        ClasseSave.IFCProject = Informations.Item(0).ChildNodes(1).InnerText
        ClasseSave.IFCProjectDescription = Informations.Item(0).ChildNodes(2).InnerText
        ClasseSave.IFCSite = Informations.Item(0).ChildNodes(3).InnerText
        ClasseSave.IFCSiteDescription = Informations.Item(0).ChildNodes(4).InnerText
        ClasseSave.IFCBuilding = Informations.Item(0).ChildNodes(5).InnerText
        ClasseSave.IFCBuildingDescrption = Informations.Item(0).ChildNodes(6).InnerText
        ClasseSave.IFCBuildingStorey = Informations.Item(0).ChildNodes(7).InnerText
        ClasseSave.IFCBuildingStoreyDescrption = Informations.Item(0).ChildNodes(8).InnerText

        Dim Properties As Xml.XmlNodeList = oXML.SelectNodes("/IFCData/IFCProperties")
        ClasseSave.IFCTabName = Properties(0).ChildNodes(0).InnerText

        ' An empty container leaves the list as Nothing, so a saved empty list reads back as
        ' Nothing. For example, <Part-Number>A1</Part-Number> reads back as Name "Part Number"
        ' with Value "A1".
        If Properties(0).ChildNodes(1).ChildNodes.Count > 0 Then
            ClasseSave.IFCPropertiesStandard = New List(Of ClasseInfoSave.IFCPropStandard)
            For Each oNode As Xml.XmlNode In Properties(0).ChildNodes(1).ChildNodes
                Dim StdProp As New ClasseInfoSave.IFCPropStandard With {.Name = oNode.Name.Replace("-", " "), .Value = oNode.InnerText}
                ClasseSave.IFCPropertiesStandard.Add(StdProp)
            Next
        End If

        If Properties(0).ChildNodes(2).ChildNodes.Count > 0 Then
            ClasseSave.IFCPropertiesCustom = New List(Of ClasseInfoSave.IFCPropCustom)
            For Each oCustomNode As Xml.XmlNode In Properties(0).ChildNodes(2).ChildNodes
                Dim CustomProp As New ClasseInfoSave.IFCPropCustom With {.Name = oCustomNode.Name.Replace("-", " "), .Type = oCustomNode.InnerText}
                ClasseSave.IFCPropertiesCustom.Add(CustomProp)
            Next
        End If

        Dim Translation As Xml.XmlNodeList = oXML.SelectNodes("/IFCData/IFCOptions/IFCTransformation")
        ' Indexing an XmlNodeList past its end returns Nothing, so this test shows whether the
        ' optional group was written.
        If Translation(0) IsNot Nothing Then
            ClasseSave.IFCTransform = New ClasseInfoSave.IFCTrans With {.X = Translation(0).ChildNodes(0).InnerText, .Y = Translation(0).ChildNodes(1).InnerText, .Z = Translation(0).ChildNodes(2).InnerText, .RotAxis = Translation(0).ChildNodes(3).InnerText, .RotValue = Translation(0).ChildNodes(4).InnerText}
        End If

        Dim AssemblyRef As Xml.XmlNodeList = oXML.SelectNodes("/IFCData/IFCOptions/IFCSetLocalPoint")
        If AssemblyRef(0) IsNot Nothing Then
            ClasseSave.IFCAssemblyOrigem = New ClasseInfoSave.IFCOrigem With {.Filter = AssemblyRef(0).ChildNodes(0).InnerText, .X = AssemblyRef(0).ChildNodes(1).InnerText, .Y = AssemblyRef(0).ChildNodes(2).InnerText, .Z = AssemblyRef(0).ChildNodes(3).InnerText}
        End If

        ' Each option falls back to the given default when its element is missing or empty, so
        ' files without these elements still load.
        ClasseSave.Tolerance = getNodeValue("/IFCData/IFCToleranceConvertion", "0.05")
        ClasseSave.IncludePhanton = getNodeValue("/IFCData/IFCCheckExportPhanton", "False")
        ClasseSave.IncludeReference = getNodeValue("/IFCData/IFCCheckExportReference", "False")
        ClasseSave.IncludeHiden = getNodeValue("/IFCData/IFCCheckExportHidden", "False")
        ClasseSave.IncludeSurface = getNodeValue("/IFCData/IFCCheckExportSurface", "False")
        ClasseSave.IncludeMaterialLayer = getNodeValue("/IFCData/IFCCheckExportMaterialLayer", "True")
        ClasseSave.IncludeBuildingStorey = getNodeValue("/IFCData/IFCCheckIncludeBuildingStorey", "True")
        ClasseSave.ConversionType = getNodeValue("/IFCData/IFCConversionType", "Occurence Model")
        ClasseSave.Resolution = getNodeValue("/IFCData/IFCResolution", "Very High")

        Return ClasseSave
    End Function

    ''' <summary>
    ''' Returns the text of the first node's first child, or ErroRetorno if that cannot be read. A
    ''' missing node or an element with no child throws, and the Catch turns that into the default.
    ''' </summary>
    Private Function getNodeValue(ByVal Path As String, ByVal ErroRetorno As String) As String

        Try
            Dim Value = oXML.SelectNodes(Path).Item(0).ChildNodes(0).InnerText
            Return Value
        Catch ex As Exception
            Return ErroRetorno
        End Try

    End Function
End Module
