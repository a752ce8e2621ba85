' Wraps one map's XML element and exposes its children and attributes as typed properties: name,
' tile source, file extension, extent, level limits, start point, output folder, URL bases and
' params. Every XML-backed member goes through MapNode, so Map must be assigned first. Failures
' are caught by On Error handlers that return "", 0, -1 or Nothing instead of raising. The tile
' source also drives the projection values SRType, SRNum, SRAuxName and SRFile. New URLBase and
' param elements are built in a scratch document from CreateDOM and imported into the map's
' document, and list entries are addressed by zero-based position in document order.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports System.Xml

Public Class clsMapMetaData
    Private MapNode As XmlNode 'Xml-ветка с данными о карте

    Private m_pSR As ISpatialReference 'Пространственная привязка тайлов
    Private sCreateLayerDir As String 'Каталог временного слоя
    Private TilesList As String 'Список сохраненных тайлов
    ''' <summary>
    ''' Holds only the text shown in the error message boxes of AddParam, DelParam and DelUrlBase.
    ''' </summary>
    Private sMsg As String 'Переменная для сообщения об ошибке

    ''' <summary>
    ''' Must be assigned before any other XML-backed member is used: while MapNode is Nothing, every
    ''' getter falls to its handler and returns its fallback, and every setter does nothing. The
    ''' node is stored by reference, so setters write straight into the caller's document.
    ''' </summary>
    Public Property Map() As XmlNode
        Set(ByVal Value As XmlNode)
            MapNode = Value
        End Set
        Get
            Map = MapNode
        End Get
    End Property
    Public Property ID() As String
        Set(ByVal Value As String)
            On Error GoTo ErrHandler
            ' Blank or whitespace-only values are ignored, so the id can be changed here but not
            ' cleared. A missing id attribute makes GetNamedItem return Nothing, and that error is
            ' swallowed.
            If Len(Trim(Value)) > 0 Then MapNode.Attributes.GetNamedItem("id").Value = Value
            Exit Property
ErrHandler:
        End Set
        Get
            On Error GoTo ErrHandler
            ID = MapNode.Attributes.GetNamedItem("id").Value
            Exit Property
ErrHandler:
            ID = ""
        End Get
    End Property
    Public Property Name() As String
        Set(ByVal Value As String)
            On Error GoTo ErrHandler
            ' As with ID, a blank value leaves the Name text unchanged.
            If Len(Trim(Value)) > 0 Then MapNode.SelectSingleNode("Name").InnerText = Value
            Exit Property
ErrHandler:
        End Set
        Get
            On Error GoTo ErrHandler
            Name = MapNode.SelectSingleNode("Name").InnerText
            Exit Property
ErrHandler:
            Name = ""
        End Get
    End Property

    Public Property TilesType() As String
        Set(ByVal Value As String)
            On Error GoTo ErrHandler
            ' Only the five listed sources are accepted, compared case-insensitively but stored as
            ' given: setting "google" writes "google", which the getter later returns as "GOOGLE".
            ' Any other value is ignored without an error.
            Select Case UCase(Value)
                Case "SCANEX", "GOOGLE", "YANDEX", "VIRTUALEARTH", "YAHOO"
                    MapNode.SelectSingleNode("TilesType").InnerText = Value
            End Select
            Exit Property
ErrHandler:
        End Set
        Get
            On Error GoTo ErrHandler
            ' Returned upper-cased, matching the names that the projection properties below
            ' compare against.
            TilesType = UCase(MapNode.SelectSingleNode("TilesType").InnerText)
            Exit Property
ErrHandler:
            TilesType = ""
        End Get
    End Property
    Public Property FileExt() As String
        Set(ByVal Value As String)
            On Error GoTo ErrHandler
            ' Only PNG or JPG, in any case, are stored, with the casing as given; the getter
            ' returns the text unchanged, not upper-cased.
            Select Case UCase(Value)
                Case "PNG", "JPG"
                    MapNode.SelectSingleNode("FileExt").InnerText = Value
            End Select
            Exit Property
ErrHandler:
        End Set
        Get
            On Error GoTo ErrHandler
            FileExt = MapNode.SelectSingleNode("FileExt").InnerText
            Exit Property
ErrHandler:
            FileExt = ""
        End Get
    End Property
    Public ReadOnly Property SRType() As String
        Get
            On Error GoTo ErrHandler
            ' Any readable TilesType value ends with "proj", because the assignment after the
            ' Select Case runs in every case. Only a failed read, with no MapNode or no TilesType
            ' child, yields "".
            Select Case UCase(MapNode.SelectSingleNode("TilesType").InnerText)
                Case "SCANEX", "YANDEX", "GOOGLE", "VIRTUALEARTH"
                    SRType = "proj"
            End Select
            SRType = "proj"
            Exit Property
ErrHandler:
            SRType = ""
        End Get
    End Property
    Public ReadOnly Property SRNum() As Integer
        Get
            On Error GoTo ErrHandler
            ' SCANEX and YANDEX give 54004. Every other value, and any read failure, gives 0.
            Select Case UCase(MapNode.SelectSingleNode("TilesType").InnerText)
                Case "SCANEX", "YANDEX" : Return 54004
                Case "GOOGLE", "VIRTUALEARTH" : Return 0
            End Select
            SRNum = 0
            Exit Property
ErrHandler:
            SRNum = 0
        End Get
    End Property
    Public ReadOnly Property SRAuxName() As String
        Get
            On Error GoTo ErrHandler
            ' Chooses the auxiliary .aux.xml file name by tile source. Unknown sources and read
            ' failures give an empty string.
            Select Case UCase(MapNode.SelectSingleNode("TilesType").InnerText)
                Case "SCANEX", "YANDEX"
                    SRAuxName = "World_Mercator.aux.xml"
                    Exit Property
                Case "GOOGLE", "VIRTUALEARTH"
                    SRAuxName = "WGS_1984_Web_Mercator_Auxiliary_Sphere.aux.xml"
                    Exit Property
            End Select
            SRAuxName = ""
            Exit Property
ErrHandler:
            SRAuxName = ""
        End Get
    End Property
    Public ReadOnly Property SRFile() As String
        Get
            On Error GoTo ErrHandler
            ' Only SCANEX and YANDEX have a projection file name. All other sources, including
            ' GOOGLE and VIRTUALEARTH, reach the empty result.
            Select Case UCase(MapNode.SelectSingleNode("TilesType").InnerText)
                Case "SCANEX", "YANDEX"
                    Return "Mercator (world).prj"
                Case "GOOGLE", "VIRTUALEARTH"
                    SRFile = ""
            End Select
            SRFile = ""
            Exit Property
ErrHandler:
            SRFile = ""
        End Get
    End Property
    ''' <summary>
    ''' The spatial reference lives only in m_pSR and is never written into the XML, so it does not
    ''' depend on which node Map points to.
    ''' </summary>
    Public Property pSR() As ISpatialReference
        Set(ByVal Value As ISpatialReference)
            On Error GoTo ErrHandler
            m_pSR = Value
            Exit Property
ErrHandler:
            m_pSR = Nothing
        End Set
        Get
            On Error GoTo ErrHandler
            pSR = m_pSR
            Exit Property
ErrHandler:
            pSR = Nothing
        End Get
    End Property

    ''' <summary>
    ''' Default indexed setter that replaces the text of the URLBase at the given zero-based
    ''' position. Example: with three URLBase children, URL(2) = s changes the third one, while an
    ''' index of 3 or a negative index changes nothing.
    ''' </summary>
    Default Public WriteOnly Property URL(ByVal iParamNum As Integer) As String
        Set(ByVal Value As String)
            On Error GoTo ErrHandler
            Dim iterNode As XmlNode
            Dim lstNodes As XmlNodeList
            Dim i As Integer
            lstNodes = MapNode.SelectNodes("URLs/URLBase")
            i = -1
            For Each iterNode In lstNodes
                i = i + 1
                If i = iParamNum Then
                    iterNode.InnerText = Value
                End If
            Next
            Exit Property
ErrHandler:
        End Set
    End Property
    Public ReadOnly Property URLBase() As String()
        Get
            On Error GoTo ErrHandler
            ' Starts as a one-element array, so with no URLBase children the result is a single
            ' unassigned element rather than an empty array.
            Dim strBase(0) As String
            Dim iterNode As XmlNode
            Dim lstNodes As XmlNodeList
            Dim i As Integer
            lstNodes = MapNode.SelectNodes("URLs/URLBase")
            i = -1
            For Each iterNode In lstNodes
                If iterNode.Name = "URLBase" Then
                    i = i + 1
                    ' The array grows by one slot per node: two URLBase children give indices 0
                    ' and 1.
                    ReDim Preserve strBase(i)
                    strBase(i) = iterNode.InnerText
                End If
            Next
            Return strBase
' On any error the partial result is dropped and a fresh one-element array is returned.
ErrHandler:
            ReDim strBase(0)
            Return strBase
        End Get
    End Property
    Public ReadOnly Property URLBaseCount() As Short
        Get
            On Error GoTo ErrHandler
            ' Uses the same XPath as URL and DelUrlBase, so indexes 0 to Count-1 are the valid
            ' ones for them.
            URLBaseCount = MapNode.SelectNodes("URLs/URLBase").Count
            Exit Property
ErrHandler:
            URLBaseCount = 0
        End Get
    End Property
    ''' <summary>
    ''' Returns a 3×N array: row 0 holds the id, row 1 the prefix and row 2 the value, and column i
    ''' is the i-th param in document order.
    ''' </summary>
    Public ReadOnly Property Params() As String(,)
        Get
            On Error GoTo ErrHandler
            Dim strParams(,) As String
            Dim iterNode As XmlNode
            Dim lstNodes As XmlNodeList
            Dim i As Integer
            lstNodes = MapNode.SelectNodes("Params/param")
            i = -1
            For Each iterNode In lstNodes
                i = i + 1
                ' The param index runs along the second dimension because ReDim Preserve can only
                ' resize the last dimension; with the layout swapped, growing for the second param
                ' would raise an error.
                ReDim Preserve strParams(2, i)

                ' A param lacking id, prefix or value makes GetNamedItem return Nothing. The
                ' resulting error drops every column read so far and returns the 1×1 fallback.
                strParams(0, i) = iterNode.Attributes.GetNamedItem("id").Value.ToString
                strParams(1, i) = iterNode.Attributes.GetNamedItem("prefix").Value.ToString
                strParams(2, i) = iterNode.Attributes.GetNamedItem("value").Value.ToString
            Next
            ' With no params, i stays -1 and the array is sized (0,0), the same shape as the error
            ' result.
            If i < 0 Then ReDim strParams(0, 0)
            Return strParams
ErrHandler:
            ReDim strParams(0, 0)
            Return strParams
        End Get
    End Property
    Public ReadOnly Property ParamsCount() As Short
        Get
            On Error GoTo ErrHandler
            ParamsCount = MapNode.SelectNodes("Params/param").Count
            Exit Property
ErrHandler:
            ParamsCount = 0
        End Get
    End Property
    ''' <summary>
    ''' Writes one attribute of the param at zero-based position iParamNum. An out-of-range index,
    ''' or an attribute name the param lacks, changes nothing and raises no error.
    ''' </summary>
    Public WriteOnly Property Param(ByVal iParamNum As Short, ByVal sParamAttrName As String) As String
        Set(ByVal Value As String)
            On Error GoTo ErrHandler
            Dim iterNode As XmlNode
            Dim lstNodes As XmlNodeList
            Dim i As Integer
            lstNodes = MapNode.SelectNodes("Params/param")
            i = -1
            For Each iterNode In lstNodes
                i = i + 1
                If i = iParamNum Then

                    iterNode.Attributes.GetNamedItem(sParamAttrName).Value = Value
                    Exit For
                End If
            Next
            Exit Property
ErrHandler:
        End Set
    End Property

    ' проверяет наличие параметра с идентификатором ParamID. 
    ' если параметр найден, то возвращется его номер. если не найден, то возвращается -1
    Public ReadOnly Property ParamExist(ByVal ParamID As String) As Integer
        Get
            On Error GoTo ErrHandler
            Dim iterNode As XmlNode
            Dim lstNodes As XmlNodeList
            Dim i As Integer
            lstNodes = MapNode.SelectNodes("Params/param")
            i = -1
            For Each iterNode In lstNodes
                i = i + 1
                ' The match is exact and case-sensitive, and the first match wins, so with
                ' duplicate ids only the lowest index is returned. A param with no id attribute
                ' raises an error, which ends the search with -1 even if a later param matches.
                If iterNode.Attributes.GetNamedItem("id").Value = ParamID Then
                    Return i
                End If
            Next
            Return -1
ErrHandler:
            Return -1
        End Get
    End Property

    Public Function ParamUpdate(ByVal sID As String, ByVal sPrefix As String, ByVal sValue As String, Optional ByVal bOnlyValue As Boolean = False) As XmlNodeList
        On Error GoTo ErrHandler
        Dim iterNode As XmlNode
        Dim lstNodes As XmlNodeList
        ' The XPath filter already selects params whose id equals sID exactly. Because sID is
        ' placed between double quotes, an id containing a double quote breaks the expression, and
        ' the handler returns Nothing.
        lstNodes = MapNode.SelectNodes("Params/param[attribute::id=""" & sID & """]")
        For Each iterNode In lstNodes
            ' Every node with that id is updated, so params with duplicate ids all receive the
            ' same prefix and value.
            If iterNode.Attributes.GetNamedItem("id").Value.ToUpper = sID.ToUpper Then
                ' With bOnlyValue set, the existing prefix is kept and only the value changes.
                If Not bOnlyValue Then iterNode.Attributes.GetNamedItem("prefix").Value = sPrefix
                iterNode.Attributes.GetNamedItem("value").Value = sValue
            End If
        Next
        ' An empty list means no param had that id and nothing was changed.
        ParamUpdate = lstNodes
        Exit Function
ErrHandler:
        ParamUpdate = Nothing
    End Function

    Public Function ParamValue(ByVal sParamId As String) As String
        On Error GoTo ErrHandler
        Dim iterNode As XmlNode
        Dim lstNodes As XmlNodeList
        ' Uses the same exact-match XPath as ParamUpdate; if several params share the id, the loop
        ' leaves the value of the last one.
        lstNodes = MapNode.SelectNodes("Params/param[attribute::id=""" & sParamId & """]")
        For Each iterNode In lstNodes
            If iterNode.Attributes.GetNamedItem("id").Value.ToUpper = sParamId.ToUpper Then
                ParamValue = iterNode.Attributes.GetNamedItem("value").Value
            End If
        Next
        ' With no match, ParamValue is never assigned and returns Nothing, as the handler does.
        Exit Function
ErrHandler:
        ParamValue = Nothing
    End Function

    Public Property Xmin() As String
        Set(ByVal Value As String)
            On Error GoTo ErrHandler
            ' Extent bounds are stored and returned as text with no numeric check. A missing
            ' Extent/Xmin element makes the setter do nothing and the getter return "".
            MapNode.SelectSingleNode("Extent/Xmin").InnerText = Value
            Exit Property
ErrHandler:
        End Set
        Get
            On Error GoTo ErrHandler
            Xmin = MapNode.SelectSingleNode("Extent/Xmin").InnerText
            Exit Property
ErrHandler:
            Xmin = ""
        End Get
    End Property
    Public Property Ymin() As String
        Set(ByVal Value As String)
            On Error GoTo ErrHandler
            MapNode.SelectSingleNode("Extent/Ymin").InnerText = Value
            Exit Property
ErrHandler:
        End Set
        Get
            On Error GoTo ErrHandler
            Ymin = MapNode.SelectSingleNode("Extent/Ymin").InnerText
            Exit Property
ErrHandler:
            Ymin = ""
        End Get
    End Property
    Public Property Xmax() As String
        Set(ByVal Value As String)
            On Error GoTo ErrHandler
            MapNode.SelectSingleNode("Extent/Xmax").InnerText = Value
            Exit Property
ErrHandler:
        End Set
        Get
            On Error GoTo ErrHandler
            Xmax = MapNode.SelectSingleNode("Extent/Xmax").InnerText
            Exit Property
ErrHandler:
            Xmax = ""
        End Get
    End Property
    Public Property Ymax() As String
        Set(ByVal Value As String)
            On Error GoTo ErrHandler
            MapNode.SelectSingleNode("Extent/Ymax").InnerText = Value
            Exit Property
ErrHandler:
        End Set
        Get
            On Error GoTo ErrHandler
            Ymax = MapNode.SelectSingleNode("Extent/Ymax").InnerText
            Exit Property
ErrHandler:
            Ymax = ""
        End Get
    End Property

    Public Property zMin() As Integer
        Set(ByVal Value As Integer)
            On Error GoTo ErrHandler
            MapNode.SelectSingleNode("Extent/Zmin").InnerText = CStr(Value)
            Exit Property
ErrHandler:
        End Set
        Get
            On Error GoTo ErrHandler
            ' CInt converts the stored text; missing or non-numeric text goes to the handler and
            ' yields 0, the same as a stored zero.
            zMin = CInt(MapNode.SelectSingleNode("Extent/Zmin").InnerText)
            Exit Property
ErrHandler:
            zMin = 0
        End Get
    End Property

    Public Property zMax() As Integer
        Set(ByVal Value As Integer)
            On Error GoTo ErrHandler
            ' Written with CStr, so the element holds plain integer text that the getter's CInt
            ' reads back.
            MapNode.SelectSingleNode("Extent/Zmax").InnerText = CStr(Value)
            Exit Property
ErrHandler:
        End Set
        Get
            On Error GoTo ErrHandler
            zMax = CInt(MapNode.SelectSingleNode("Extent/Zmax").InnerText)
            Exit Property
ErrHandler:
            zMax = 0
        End Get
    End Property
    Public Property X() As String
        Set(ByVal Value As String)
            On Error GoTo ErrHandler
            ' Start coordinates are kept as text like the extent bounds; Z below is the only Start
            ' value converted to Integer, with the same 0 fallback.
            MapNode.SelectSingleNode("Start/x").InnerText = Value
            Exit Property
ErrHandler:
        End Set
        Get
            On Error GoTo ErrHandler
            X = MapNode.SelectSingleNode("Start/x").InnerText
            Exit Property
ErrHandler:
            X = ""
        End Get
    End Property
    Public Property Y() As String
        Set(ByVal Value As String)
            On Error GoTo ErrHandler
            MapNode.SelectSingleNode("Start/y").InnerText = Value
            Exit Property
ErrHandler:
        End Set
        Get
            On Error GoTo ErrHandler
            Y = MapNode.SelectSingleNode("Start/y").InnerText
            Exit Property
ErrHandler:
            Y = ""
        End Get
    End Property
    Public Property Z() As Integer
        Set(ByVal Value As Integer)
            On Error GoTo ErrHandler
            MapNode.SelectSingleNode("Start/z").InnerText = CStr(Value)
            Exit Property
ErrHandler:
        End Set
        Get
            On Error GoTo ErrHandler
            Z = CInt(MapNode.SelectSingleNode("Start/z").InnerText)
            Exit Property
ErrHandler:
            Z = 0
        End Get
    End Property
    Public Property DirOut() As String
        Set(ByVal Value As String)
            On Error GoTo ErrHandler
            ' Stored in the XML, while CreateLayerDir is kept only in a field.
            MapNode.SelectSingleNode("DirOut").InnerText = Value
            Exit Property
ErrHandler:
        End Set
        Get
            On Error GoTo ErrHandler
            DirOut = MapNode.SelectSingleNode("DirOut").InnerText
            Exit Property
ErrHandler:
            DirOut = ""
        End Get
    End Property
    Public Property CreateLayerDir() As String
        Set(ByVal Value As String)
            On Error GoTo ErrHandler
            ' Held only in sCreateLayerDir, so it is never written to the XML and stays unchanged
            ' when Map is reassigned.
            sCreateLayerDir = Value
            Exit Property
ErrHandler:
            sCreateLayerDir = ""
        End Set
        Get
            On Error GoTo ErrHandler
            CreateLayerDir = sCreateLayerDir
            Exit Property
ErrHandler:
            CreateLayerDir = ""
        End Get
    End Property

    ' *******************процедуры добавления нового URLBase****************************
    Public Function AddURLBase(ByRef sAddress As String) As XmlNode
        On Error GoTo ErrHandler
        Dim xmlDoc As XmlDocument
        Dim xmlElement As XmlElement
        Dim xmlNode As XmlNode
        ' The element is built in a scratch document and then imported, because AppendChild
        ' rejects a node owned by a different document.
        xmlDoc = CreateDOM()
        ' If the map has no URLs child, xmlNode is Nothing, and the handler returns Nothing
        ' without showing any message.
        xmlNode = MapNode.SelectSingleNode("URLs")
        xmlElement = xmlDoc.CreateElement("URLBase")
        xmlElement.InnerText = sAddress
        ' The imported copy, not the scratch element, becomes part of the map, so xmlElement is
        ' reassigned to it and that node is returned.
        xmlElement = xmlNode.AppendChild(xmlNode.OwnerDocument.ImportNode(xmlElement, True))
        ' добавляем новую строку и символ табуляции (нужен для красивого вывода)
        xmlNode.AppendChild(xmlNode.OwnerDocument.ImportNode(xmlDoc.CreateTextNode(vbCrLf & vbTab), True))
        AddURLBase = xmlElement
        xmlElement = Nothing
        Exit Function
ErrHandler:
        AddURLBase = Nothing
        xmlElement = Nothing
    End Function
    Public Function AddParam(ByRef sID As String, ByRef sPrefix As String, ByRef sValue As String) As XmlNode
        On Error GoTo ErrHandler
        Dim xmlDoc As XmlDocument
        Dim xmlElement As XmlElement
        Dim xmlAttrib As XmlAttribute
        Dim xmlNode As XmlNode
        xmlDoc = CreateDOM()
        ' Requires an existing Params child; without it, the handler shows an error box and
        ' returns Nothing.
        xmlNode = MapNode.SelectSingleNode("Params")
        xmlElement = xmlDoc.CreateElement("param")
        ' All three attributes are created even for empty strings, because the Params property
        ' reads id, prefix and value from every param and fails on any that is missing.
        xmlAttrib = xmlDoc.CreateAttribute("id")
        xmlAttrib.Value = sID
        xmlElement.SetAttributeNode(xmlAttrib)
        xmlAttrib = Nothing
        xmlAttrib = xmlDoc.CreateAttribute("prefix")
        xmlAttrib.Value = sPrefix
        xmlElement.SetAttributeNode(xmlAttrib)
        xmlAttrib = Nothing
        xmlAttrib = xmlDoc.CreateAttribute("value")
        xmlAttrib.Value = sValue
        xmlElement.SetAttributeNode(xmlAttrib)
        xmlAttrib = Nothing
        ' As in AddURLBase, the returned node is the imported copy that now lives in the map's
        ' document.
        xmlElement = xmlNode.AppendChild(xmlNode.OwnerDocument.ImportNode(xmlElement, True))
        ' добавляем новую строку и символ табуляции (нужен для красивого вывода)
        xmlNode.AppendChild(xmlNode.OwnerDocument.ImportNode(xmlDoc.CreateTextNode(vbCrLf & vbTab), True))
        AddParam = xmlElement
        xmlElement = Nothing
        Exit Function
ErrHandler:
        AddParam = Nothing
        sMsg = "Ошибка при добавлении параметра"
        MsgBox(sMsg & vbCrLf & Err.Description & vbCrLf & "AddParam clsMapMetaData", MsgBoxStyle.Critical, "AddParam")
    End Function

    ' *******************процедуры удаления нового параметра****************************
    Public Function DelParam(ByVal iParamNum As Integer) As Boolean
        On Error GoTo ErrHandler
        Dim xmlNode As XmlNode
        Dim iterNode As XmlNode
        Dim lstNodes As XmlNodeList
        Dim i As Integer
        ' The Params parent is looked up separately because RemoveChild must be called on the
        ' element's parent.
        xmlNode = MapNode.SelectSingleNode("Params")
        lstNodes = MapNode.SelectNodes("Params/param")
        i = -1
        For Each iterNode In lstNodes
            i = i + 1
            ' Uses the same zero-based numbering as Params, Param and ParamExist. An index past
            ' the end leaves DelParam at its default of False.
            If i = iParamNum Then
                If xmlNode IsNot Nothing Then
                    xmlNode.RemoveChild(iterNode)
                    DelParam = True
                End If
                ' Leaves the loop right after the removal instead of iterating further over a list
                ' whose document has just changed.
                Exit For
            End If
        Next
        Exit Function
ErrHandler:
        DelParam = False
        sMsg = "Ошибка при удалении параметра"
        MsgBox(sMsg & vbCrLf & Err.Description & vbCrLf & "DelParam clsMapMetaData", MsgBoxStyle.Critical, "DelParam")
    End Function
    '*************UrlBase
    Public Function DelUrlBase(ByVal iParamNum As Integer) As Boolean
        On Error GoTo ErrHandler
        Dim xmlNode As XmlNode
        Dim iterNode As XmlNode
        Dim lstNodes As XmlNodeList
        Dim i As Integer
        ' Works like DelParam but for URLBase elements, with the numbering of URLBase, URL and
        ' URLBaseCount; it returns True only when a node was removed.
        xmlNode = MapNode.SelectSingleNode("URLs")
        lstNodes = MapNode.SelectNodes("URLs/URLBase")
        i = -1
        For Each iterNode In lstNodes
            i = i + 1
            If i = iParamNum Then
                If xmlNode IsNot Nothing Then
                    xmlNode.RemoveChild(iterNode)
                    DelUrlBase = True
                End If
                Exit For
            End If
        Next
        Exit Function
ErrHandler:
        DelUrlBase = False
        sMsg = "Ошибка при удалении параметра"
        MsgBox(sMsg & vbCrLf & Err.Description & vbCrLf & "DelUrlBase clsMapMetaData", MsgBoxStyle.Critical, "DelUrlBase")
    End Function

#Region "Пользовательские методы"
    ''' <summary>
    ''' Scratch document used only as a factory for nodes that AddURLBase and AddParam import into
    ''' the map's document. PreserveWhitespace controls how this document treats whitespace on load
    ''' and save.
    ''' </summary>
    Private Function CreateDOM() As XmlDocument
        Dim retVal As XmlDocument = New XmlDocument
        retVal.PreserveWhitespace = True
        Return retVal
    End Function
#End Region

End Class
