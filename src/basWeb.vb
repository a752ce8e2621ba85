' Loads a layer list as XML over HTTP and merges its layers into an array of clsMapMetaData
' entries. URl2XML fetches and parses the document through the chosen proxy mode. UpdateLayers2
' walks the layers of a clsScanexMap, matches each by name against the entries' ID, and either
' refreshes the matched entry or appends a new one whose Map element comes from CreateNewMap2. New
' entries get ModeKey, MapName, LayerName, X, Y and Z parameters in that order. ampCorrect
' separately rewrites bare ampersands in a string as "&amp;".
Imports Microsoft.VisualBasic
Imports System
Imports System.math
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Net
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Text
Imports TilesOnLine.modXMLMap.XmlLayerDef
Imports TilesOnLine.modXMLMap.XmlParamDef
Module basWeb
    Private Const c_sModuleFileName As String = "basWeb"

    Public Enum eUseProxy
        NoProxy = 0
        DefaultProxy
        SystemProxy
        UseProxy
    End Enum

    ''' <summary>
    ''' Each layer starts as Add in UpdateLayers2 and becomes Update on a name match.
    ''' </summary>
    Private Enum AddUpdate
        DoNothing = -1
        Add = 0
        Update = 1
    End Enum

    ''' <summary>
    ''' Read by URl2XML only in UseProxy mode: Host and Port address the proxy, and User, Pass and
    ''' Domain form its NetworkCredential.
    ''' </summary>
    Public Structure ProxySettings
        Public Host As String
        Public Port As Integer
        Public User As String
        Public Pass As String
        Public Domain As String
    End Structure

    Public Function URl2XML(ByVal URL As String, ByVal UseProxy As eUseProxy, ByVal PS As ProxySettings) As System.Xml.XmlDocument
        Dim stream As System.IO.StreamReader
        Dim resp As System.Net.HttpWebResponse
        Dim req As System.Net.HttpWebRequest
        Dim myProxy As System.Net.IWebProxy
        Dim xmlLayers As XmlDocument = New XmlDocument()
        Dim e As Exception
        ' With no resolver, loading does not fetch external DTDs or entities.
        xmlLayers.XmlResolver = Nothing
        ' Created outside the Try, so a malformed URL or a non-HTTP scheme raises to the caller
        ' instead of showing a message.
        req = WebRequest.Create(URL)
        myProxy = Nothing

        Select Case UseProxy
            ' Both built-in proxy modes authenticate with the current user's default credentials.
            Case eUseProxy.DefaultProxy
                myProxy = System.Net.WebRequest.DefaultWebProxy
                myProxy.Credentials = CredentialCache.DefaultCredentials
            Case eUseProxy.SystemProxy
                myProxy = WebRequest.GetSystemWebProxy
                myProxy.Credentials = CredentialCache.DefaultCredentials
            Case eUseProxy.UseProxy
                myProxy = New System.Net.WebProxy(PS.Host, PS.Port)
                myProxy.Credentials = New NetworkCredential(PS.User, PS.Pass, PS.Domain)
        End Select
        ' With NoProxy the request gets no proxy and connects directly.
        If UseProxy <> eUseProxy.NoProxy Then
            req.Proxy = myProxy
        Else
            req.Proxy = Nothing
        End If
        ' The target server is offered the current user's default credentials whatever the proxy
        ' mode.
        req.Credentials = CredentialCache.DefaultCredentials
        Try
            ' GetResponse throws for failed connections and for error statuses such as 404, so
            ' those cases show a message and return Nothing.
            resp = req.GetResponse()
        Catch e
            MsgBox("Не удается обновить список слоев" & vbCrLf & "Ошибка:" & vbCrLf & e.Message, , "module: URL2XML")
            URl2XML = Nothing
            Exit Function
        End Try
        ' Reached only for statuses that did not throw; anything but OK just shows a message.
        ' Then, as when parsing fails, the empty XmlDocument is still returned, so callers get
        ' Nothing only when the request itself failed.
        If resp.StatusCode = HttpStatusCode.OK Then
            Try
                ' The body is decoded as UTF-8 whatever charset the server declares; loading from
                ' a text reader means the XML declaration's encoding does not change that.
                stream = New System.IO.StreamReader(resp.GetResponseStream, System.Text.Encoding.UTF8)
                xmlLayers.Load(stream)

                stream.Close()
            Catch ee As Exception
                MsgBox(ee.Message)
            End Try
        Else
            MsgBox("не удается обновить список слоев" & vbCrLf & "Запрос по адресу " & URL & vbCrLf & "возвратил статус: " & resp.StatusDescription)
        End If
        resp.Close()
        URl2XML = xmlLayers
    End Function
    Public Function ampCorrect(ByVal s As String) As String
        Dim sp() As String
        Dim o As String
        Dim j As Integer
        Dim Amp As String
        Dim AmpNot As String
        Amp = "&"
        AmpNot = "amp;"
        ' Each piece after an "&" that does not already start with "amp;" gets it prepended:
        ' "a&b&amp;c" splits into a, b, amp;c and rejoins as "a&amp;b&amp;c". Other entities are
        ' rewritten too, so "&lt;" becomes "&amp;lt;", and a string without "&" comes back
        ' unchanged.
        sp = Split(s, Amp, -1, CompareMethod.Text)

        ' j tracks the index of o so the first piece, which precedes any ampersand, is left alone.
        j = -1
        For Each o In sp
            j = j + 1

            If Left(o, 4) <> AmpNot And j > 0 Then
                sp(j) = AmpNot & o
            End If

        Next
        ampCorrect = Join(sp, Amp)

    End Function
    ''' <summary>
    ''' aMeta2 is ByRef because it may be created or grown. Returns True once all layers are
    ''' processed and False on any runtime error; it also returns False, after a message, when the
    ''' map has no document, no Map node or no layers. Changes made before an error stay in place.
    ''' </summary>
    Public Function UpdateLayers2(ByRef pScanexMap As clsScanexMap, ByRef aMeta2() As clsMapMetaData) As Boolean

        Dim i As Integer
        Dim [iN] As Integer
        Dim iNew As Integer
        Dim AddNew As AddUpdate
        Dim sID As String
        Dim LayerMetaData As clsMapMetaData
        Dim sp_map As System.Xml.XmlNode
        On Error GoTo ErrorHandler
        If pScanexMap.DocXML Is Nothing Then
            MsgBox("Не удалось загрузить список слоев")
            Exit Function
        End If
        If pScanexMap.mapNode Is Nothing Then
            MsgBox("В XML документе нет описания карты (Map)")
            Exit Function
        End If
        If pScanexMap.LayersCount = 0 Then
            MsgBox("В Карте нет описания слоев (Map/RasterLayer)")
            Exit Function
        End If

        ' Matching compares the layer's Name with each entry's ID and the first match wins.
        ' Entries appended earlier in this same loop are searched too, so a repeated layer name
        ' updates the entry just added instead of adding a second one.
        For i = 0 To pScanexMap.LayersCount - 1
            sID = pScanexMap(i).Name
            AddNew = AddUpdate.Add
            If Not (aMeta2 Is Nothing) Then
                ' Exit For leaves [iN] at the matched index, which the Update branch reads;
                ' without it [iN] would end one past the last entry.
                For [iN] = 0 To UBound(aMeta2)
                    If sID = aMeta2([iN]).ID Then
                        AddNew = AddUpdate.Update
                        Exit For
                    End If
                Next
            End If
            If AddNew = AddUpdate.Add Then
                ' Default params are suppressed because the six parameters are added through
                ' AddParam below; the layer Name becomes the Map id and DirOut text, and Title the
                ' map name.
                sp_map = CreateNewMap2(pScanexMap(i).Name, pScanexMap(i).Title, , False)
                LayerMetaData = New clsMapMetaData
                LayerMetaData.Map = sp_map
                With pScanexMap(i)
                    LayerMetaData.FileExt = .TileExtension
                    LayerMetaData.Xmin = .Xmin
                    LayerMetaData.Xmax = .Xmax
                    LayerMetaData.Ymin = .Ymin
                    LayerMetaData.Ymax = .Ymax
                    LayerMetaData.zMin = CInt(.MinZoom)
                    LayerMetaData.zMax = CInt(.MaxZoom)

                    LayerMetaData.X = .StartX
                    LayerMetaData.Y = .StartY
                    ' Val takes the leading number of StartZ and yields 0 when there is none; "5a"
                    ' gives 5.
                    LayerMetaData.Z = Val(.StartZ)
                    If Len(pScanexMap.mapURlBase) > 0 Then
                        LayerMetaData.URL(0) = pScanexMap.mapURlBase
                    Else
                        LayerMetaData.URL(0) = "http://"
                    End If
                End With

                ' Only the first prefix lacks a leading "&", so concatenated they form a query
                ' string; X, Y and Z start with empty values.
                LayerMetaData.AddParam("ModeKey", "ModeKey=", "tile")
                LayerMetaData.AddParam("MapName", "&MapName=", pScanexMap.mapName)
                LayerMetaData.AddParam("LayerName", "&LayerName=", pScanexMap(i).Name)

                LayerMetaData.AddParam("X", "&x=", "")
                LayerMetaData.AddParam("Y", "&y=", "")
                LayerMetaData.AddParam("Z", "&z=", "")

                ' Grows the array by one per new layer, or makes a one-element array when the
                ' caller passed Nothing, then stores the entry at the new last index.
                iNew = 0
                If Not (aMeta2 Is Nothing) Then
                    iNew = UBound(aMeta2) + 1
                    ReDim Preserve aMeta2(iNew)
                Else
                    ReDim aMeta2(iNew)
                End If
                aMeta2(iNew) = LayerMetaData

            ElseIf AddNew = AddUpdate.Update Then
                ' Unlike the Add branch, Name is overwritten with Title here, and the entry's
                ' existing Map element is kept.
                With pScanexMap(i)
                    aMeta2([iN]).Name = .Title
                    aMeta2([iN]).FileExt = .TileExtension
                    aMeta2([iN]).Xmin = .Xmin
                    aMeta2([iN]).Xmax = .Xmax
                    aMeta2([iN]).Ymin = .Ymin
                    aMeta2([iN]).Ymax = .Ymax
                    aMeta2([iN]).zMin = CInt(.MinZoom)
                    aMeta2([iN]).zMax = CInt(.MaxZoom)

                    aMeta2([iN]).X = .StartX
                    aMeta2([iN]).Y = .StartY
                    aMeta2([iN]).Z = Val(.StartZ)
                    ' An empty base URL leaves existing URLs untouched; otherwise the base is
                    ' added when the entry has none, or replaces URL(0).
                    If Len(pScanexMap.mapURlBase) > 0 Then
                        If aMeta2([iN]).URLBaseCount = 0 Then
                            aMeta2([iN]).AddURLBase(pScanexMap.mapURlBase)
                        Else
                            aMeta2([iN]).URL(0) = pScanexMap.mapURlBase
                        End If
                    End If

                    ' Where ParamUpdate's result has Count zero, the parameter is appended with
                    ' the same ID, prefix and value.
                    If aMeta2([iN]).ParamUpdate("ModeKey", "ModeKey=", "tile").Count = 0 Then
                        aMeta2([iN]).AddParam("ModeKey", "ModeKey=", "tile")
                    End If
                    If aMeta2([iN]).ParamUpdate("MapName", "&MapName=", pScanexMap.mapName).Count = 0 Then
                        aMeta2([iN]).AddParam("MapName", "&MapName=", pScanexMap.mapName)
                    End If
                    If aMeta2([iN]).ParamUpdate("LayerName", "&LayerName=", .Name).Count = 0 Then
                        aMeta2([iN]).AddParam("LayerName", "&LayerName=", .Name)
                    End If
                    If aMeta2([iN]).ParamUpdate("X", "&x=", "").Count = 0 Then
                        aMeta2([iN]).AddParam("X", "&x=", "")
                    End If
                    If aMeta2([iN]).ParamUpdate("Y", "&y=", "").Count = 0 Then
                        aMeta2([iN]).AddParam("Y", "&y=", "")
                    End If
                    If aMeta2([iN]).ParamUpdate("Z", "&z=", "").Count = 0 Then
                        aMeta2([iN]).AddParam("Z", "&z=", "")
                    End If

                End With
            End If

        Next

        UpdateLayers2 = True
        Exit Function

ErrorHandler:
        ' No message is shown here; the caller sees only False.
        UpdateLayers2 = False
    End Function
    Private Function CreateNewMap2(Optional ByVal mapID As String = "NewMap", Optional ByVal mapName As String = "New map name", Optional ByVal sURLBase As String = "http://", _
                                   Optional ByVal bAddDefaultParams As Boolean = True) As XmlElement
        ' Creates new XML doc
        ' in the case of success returns the Map node
        On Error GoTo ErrorHandler
        Dim xAttr As XmlAttribute

        Dim xfrag As XmlDocumentFragment
        Dim xa0 As XmlElement
        Dim xel As XmlElement
        Dim xel_map As XmlElement

        Dim xlayerdef As XmlDocument
        xlayerdef = New XmlDocument
        ' Each child is preceded by a CRLF and tab text node, indenting one level under Map and
        ' two inside URLs, Params, Extent and Start; PreserveWhitespace keeps these nodes.
        xlayerdef.PreserveWhitespace = True


        ' The root carries mapID as its id attribute and becomes the document element.
        xel_map = xlayerdef.CreateElement(XmlLayerDef.cM)
        xAttr = xlayerdef.CreateAttribute(XmlLayerDef.cMap_id)
        xAttr.Value = mapID
        xel_map.SetAttributeNode(xAttr)
        xAttr = Nothing
        xlayerdef.AppendChild(xel_map)
        'Name
        xel_map.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab))
        xel = xlayerdef.CreateElement(XmlLayerDef.cMapName)
        xel.InnerText = mapName
        xel_map.AppendChild(xel)
        xel = Nothing
        'TilesType
        xel_map.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab))
        xel = xlayerdef.CreateElement(XmlLayerDef.cTilesType)
        ' Fixed defaults; UpdateLayers2 sets FileExt and URL(0) on new entries afterwards.
        xel.InnerText = "Scanex"
        xel_map.AppendChild(xel)
        xel = Nothing
        'Fileext
        xel_map.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab))
        xel = xlayerdef.CreateElement(XmlLayerDef.cTilesext)
        xel.InnerText = "jpg"
        xel_map.AppendChild(xel)
        xel = Nothing
        'URLs + URLBase
        xel_map.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab))
        xel = xlayerdef.CreateElement(XmlLayerDef.cURLs)
        ' Children are gathered in a fragment and appended in one step; appending moves them into
        ' the element and leaves the fragment empty.
        xfrag = xlayerdef.CreateDocumentFragment
        xfrag.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab & vbTab))

        xa0 = xlayerdef.CreateElement(XmlLayerDef.cURLBase)
        xa0.InnerText = sURLBase
        xfrag.AppendChild(xa0)
        xa0 = Nothing


        xfrag.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab))
        xel.AppendChild(xfrag)
        xfrag = Nothing

        xel_map.AppendChild(xel)
        xel_map.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab))
        xel = Nothing
        'Params
        xel = xlayerdef.CreateElement(XmlLayerDef.cParams)
        xfrag = xlayerdef.CreateDocumentFragment
        xfrag.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab & vbTab))

        ' When False, Params gets only its leading whitespace and no Param children, as
        ' UpdateLayers2 requests.
        If bAddDefaultParams Then
            'param X
            xa0 = xlayerdef.CreateElement(XmlParamDef.cParam)
            xAttr = xlayerdef.CreateAttribute(XmlParamDef.cParam_id)
            xAttr.Value = "X"
            xa0.SetAttributeNode(xAttr)
            xAttr = Nothing
            xAttr = xlayerdef.CreateAttribute(XmlParamDef.cParam_Prefix)
            xAttr.Value = "&x="
            xa0.SetAttributeNode(xAttr)
            xAttr = Nothing
            xAttr = xlayerdef.CreateAttribute(XmlParamDef.cParam_Value)
            xAttr.Value = ""
            xa0.SetAttributeNode(xAttr)
            xAttr = Nothing
            xfrag.AppendChild(xa0)
            xa0 = Nothing

            xfrag.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab & vbTab))
            'param Y
            xa0 = xlayerdef.CreateElement(XmlParamDef.cParam)
            xAttr = xlayerdef.CreateAttribute(XmlParamDef.cParam_id)
            xAttr.Value = "Y"
            xa0.SetAttributeNode(xAttr)
            xAttr = Nothing
            xAttr = xlayerdef.CreateAttribute(XmlParamDef.cParam_Prefix)
            xAttr.Value = "&y="
            xa0.SetAttributeNode(xAttr)
            xAttr = Nothing
            xAttr = xlayerdef.CreateAttribute(XmlParamDef.cParam_Value)
            xAttr.Value = ""
            xa0.SetAttributeNode(xAttr)
            xAttr = Nothing
            xfrag.AppendChild(xa0)
            xa0 = Nothing
            xfrag.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab & vbTab))
            'param Z
            xa0 = xlayerdef.CreateElement(XmlParamDef.cParam)
            xAttr = xlayerdef.CreateAttribute(XmlParamDef.cParam_id)
            xAttr.Value = "Z"
            xa0.SetAttributeNode(xAttr)
            xAttr = Nothing
            xAttr = xlayerdef.CreateAttribute(XmlParamDef.cParam_Prefix)
            xAttr.Value = "&z="
            xa0.SetAttributeNode(xAttr)
            xAttr = Nothing
            xAttr = xlayerdef.CreateAttribute(XmlParamDef.cParam_Value)
            xAttr.Value = ""
            xa0.SetAttributeNode(xAttr)
            xAttr = Nothing
            xfrag.AppendChild(xa0)
            xa0 = Nothing
            xfrag.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab))
        End If
        xel.AppendChild(xfrag)
        xfrag = Nothing
        xel_map.AppendChild(xel)
        xel_map.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab))
        xel = Nothing
        'Extent
        xel = xlayerdef.CreateElement(XmlLayerDef.cExtent)
        xfrag = xlayerdef.CreateDocumentFragment
        xfrag.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab & vbTab))
        ' Extent bounds are left empty; only the zoom range gets defaults, 1 to 17, the range
        ' PrintScales lists.
        xa0 = xlayerdef.CreateElement(XmlLayerDef.cXmin)
        xfrag.AppendChild(xa0)
        xa0 = Nothing
        xfrag.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab & vbTab))
        xa0 = xlayerdef.CreateElement(XmlLayerDef.cYmin)
        xfrag.AppendChild(xa0)
        xa0 = Nothing
        xfrag.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab & vbTab))
        xa0 = xlayerdef.CreateElement(XmlLayerDef.cXmax)
        xfrag.AppendChild(xa0)
        xa0 = Nothing
        xfrag.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab & vbTab))
        xa0 = xlayerdef.CreateElement(XmlLayerDef.cYmax)
        xfrag.AppendChild(xa0)
        xa0 = Nothing
        xfrag.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab & vbTab))
        xa0 = xlayerdef.CreateElement(XmlLayerDef.cZmin)
        xa0.InnerText = "1"
        xfrag.AppendChild(xa0)
        xa0 = Nothing
        xfrag.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab & vbTab))
        xa0 = xlayerdef.CreateElement(XmlLayerDef.cZmax)
        xa0.InnerText = "17"
        xfrag.AppendChild(xa0)
        xa0 = Nothing

        xfrag.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab))
        xel.AppendChild(xfrag)
        xfrag = Nothing
        xel_map.AppendChild(xel)
        xel_map.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab))
        xel = Nothing
        'Start 
        xel = xlayerdef.CreateElement(XmlLayerDef.cStart)
        xfrag = xlayerdef.CreateDocumentFragment
        xfrag.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab & vbTab))
        xa0 = xlayerdef.CreateElement(XmlLayerDef.cX)
        xfrag.AppendChild(xa0)
        xa0 = Nothing
        xfrag.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab & vbTab))
        xa0 = xlayerdef.CreateElement(XmlLayerDef.cY)
        xfrag.AppendChild(xa0)
        xa0 = Nothing
        xfrag.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab & vbTab))
        xa0 = xlayerdef.CreateElement(XmlLayerDef.cZ)
        xa0.InnerText = "1"
        xfrag.AppendChild(xa0)
        xa0 = Nothing

        xfrag.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab))
        xel.AppendChild(xfrag)
        xfrag = Nothing
        xel_map.AppendChild(xel)

        xel_map.AppendChild(xlayerdef.CreateTextNode(vbCrLf & vbTab))
        xel = Nothing
        'DirOut
        xel = xlayerdef.CreateElement(cDirOut)
        xel.InnerText = mapID
        xel_map.AppendChild(xel)
        xel = Nothing

        xel_map.AppendChild(xlayerdef.CreateTextNode(vbCrLf))

        ' Clearing the locals does not discard the document: the returned element keeps it as its
        ' OwnerDocument.
        CreateNewMap2 = xel_map
        xel_map = Nothing
        xlayerdef = Nothing
        Exit Function

ErrorHandler:
        ' On failure the error text is shown and Nothing returned, which UpdateLayers2 would store
        ' as the entry's Map.
        CreateNewMap2 = Nothing
        xel = Nothing
        xel_map = Nothing
        xlayerdef = Nothing
        MsgBox(Err.Description)
    End Function
End Module
