' Wraps an XML map description whose root element is Map and whose RasterLayer children each
' describe one tiled layer. A clsScanexMap is built from a file, a stream or an existing
' XmlDocument, and caches the Map node and its RasterLayer list once at construction. The indexer
' hands each layer node to a clsScanexLayer, which reads child elements and attributes as raw
' strings. Parse and lookup errors are swallowed throughout, so a bad or missing document shows up
' as empty strings, a zero count or a Nothing layer rather than an exception.
Imports System.Xml
Imports System.IO
Imports System.Security.Cryptography

Public Class clsScanexMap
    ''' <summary>
    ''' XMlDoc is Nothing after a failed load, and Map and Layers are Nothing whenever the document
    ''' has no root element named Map.
    ''' </summary>
    Private XMlDoc As Xml.XmlDocument = Nothing
    Private Map As XmlNode = Nothing
    Private Layers As XmlNodeList = Nothing

    ''' <summary>
    ''' Never read from the XML; it starts empty and changes only through mapURlBase.
    ''' </summary>
    Dim m_URLBase As String = ""
    Public Sub New()
        Map = Nothing
        Layers = Nothing
        XMlDoc = New Xml.XmlDocument
    End Sub

    Public Sub New(ByVal Filename As String)
        Map = Nothing
        Layers = Nothing
        Try
            XMlDoc = New Xml.XmlDocument
            ' Clearing the resolver before Load stops any DTD or external entity that the file
            ' references from being fetched.
            XMlDoc.XmlResolver = Nothing
            XMlDoc.Load(Filename)
        Catch ex As Exception
            XMlDoc = Nothing
            Exit Sub
        End Try
        Try
            ' Selecting from the document node matches only a root element named Map. If there is
            ' none, Map is Nothing, the next line throws, the Catch swallows it, and Layers stays
            ' Nothing.
            Map = XMlDoc.SelectSingleNode("Map")
            ' Selects only direct RasterLayer children of Map, in document order; that order fixes
            ' the indices used by Layer(i).
            Layers = Map.SelectNodes("RasterLayer")
        Catch ex As Exception
        End Try

    End Sub

    Public Sub New(ByVal pStream As IO.Stream)
        Map = Nothing
        Layers = Nothing
        Try
            XMlDoc = New Xml.XmlDocument
            XMlDoc.XmlResolver = Nothing
            XMlDoc.Load(pStream)
        Catch ex As Exception
            XMlDoc = Nothing
            Exit Sub
        End Try
        Try
            Map = XMlDoc.SelectSingleNode("Map")
            Layers = Map.SelectNodes("RasterLayer")
        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Keeps the caller's document object itself rather than loading a new one, so DocXML returns
    ''' that same object. If pXML is Nothing, the node lookup below throws and is swallowed, leaving
    ''' Map and Layers Nothing.
    ''' </summary>
    Public Sub New(ByVal pXML As Xml.XmlDocument)
        Map = Nothing
        Layers = Nothing
        Try
            XMlDoc = pXML
        Catch ex As Exception
            XMlDoc = Nothing
            Exit Sub
        End Try
        Try
            Map = XMlDoc.SelectSingleNode("Map")
            Layers = Map.SelectNodes("RasterLayer")
        Catch ex As Exception
        End Try

    End Sub

    Public ReadOnly Property DocXML() As Xml.XmlDocument
        Get
            Return XMlDoc
        End Get
    End Property

    Public ReadOnly Property mapNode() As XmlNode
        Get
            Return Map
        End Get
    End Property

    Public ReadOnly Property mapName() As String
        Get
            Try
                If Not Map Is Nothing Then
                    ' A Map with no Name child makes SelectSingleNode return Nothing, so InnerText
                    ' throws and the Catch returns "".
                    Return Map.SelectSingleNode("Name").InnerText
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return ""
            End Try

        End Get
    End Property

    Public ReadOnly Property mapTitle() As String
        Get
            Try
                If Not Map Is Nothing Then
                    Return Map.SelectSingleNode("Title").InnerText
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    Public Property mapURlBase() As String
        Get
            Return m_URLBase
        End Get
        Set(ByVal value As String)
            m_URLBase = value
        End Set
    End Property

    ''' <summary>
    ''' Returns 0 both for a map with no layers and for a document that failed to load or has no Map
    ''' root.
    ''' </summary>
    Public ReadOnly Property LayersCount() As Integer
        Get
            If Not Layers Is Nothing Then
                Return Layers.Count
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds a new wrapper on every call. XmlNodeList.Item returns Nothing for an index at or past
    ''' the count, so with 2 layers Layer(5) is a wrapper whose getters all return "". Only when
    ''' Layers itself is Nothing does the call throw, and the indexer then returns Nothing.
    ''' </summary>
    Default Public ReadOnly Property Layer(ByVal i As Integer) As clsScanexLayer
        Get
            Dim l As New TilesOnLine.clsScanexLayer(Nothing)
            Try
                l.ClassNode = Layers.Item(i)

            Catch ex As Exception
                l = Nothing
            End Try
            Return l
        End Get
    End Property
End Class

''' <summary>
''' Read-only view over one RasterLayer node. Each getter returns "" when the node is Nothing or the
''' requested element or attribute is missing.
''' </summary>
Public Class clsScanexLayer
    Private Layer As XmlNode

    Sub New(ByVal node As XmlNode)
        Layer = node
    End Sub

    ''' <summary>
    ''' Lets the map indexer point a wrapper built with Nothing at a real layer node.
    ''' </summary>
    Public WriteOnly Property ClassNode() As Xml.XmlNode
        Set(ByVal value As Xml.XmlNode)
            Layer = value
        End Set
    End Property

    Public ReadOnly Property Name() As String
        Get
            Dim v As String = ""
            Try
                ' InnerText joins the text of all descendants of Name, not just its first text
                ' node.
                v = Layer.SelectSingleNode("Name").InnerText
            Catch ex As Exception
            End Try
            Return v
        End Get
    End Property

    Public ReadOnly Property Title() As String
        Get
            Dim v As String = ""
            Try
                v = Layer.SelectSingleNode("Title").InnerText
            Catch ex As Exception
            End Try
            Return v
        End Get
    End Property

    Public ReadOnly Property Desc() As String
        Get
            Dim v As String = ""
            Try
                v = Layer.SelectSingleNode("Description").InnerText
            Catch ex As Exception
            End Try
            Return v
        End Get
    End Property

    Public ReadOnly Property TileExtension() As String
        Get
            Dim v As String = ""
            Try
                v = Layer.SelectSingleNode("TileType").InnerText
            Catch ex As Exception
            End Try
            Return v
        End Get
    End Property

    Public ReadOnly Property MinZoom() As String
        Get
            Dim v As String = ""
            Try
                ' Reads an attribute of the RasterLayer element itself, not a child element. The
                ' value is returned unparsed, so callers must convert it to a number.
                v = Layer.Attributes("MinZoom").Value
            Catch ex As Exception
            End Try
            Return v
        End Get
    End Property

    Public ReadOnly Property MaxZoom() As String
        Get
            Dim v As String = ""
            Try
                v = Layer.Attributes("MaxZoom").Value
            Catch ex As Exception
            End Try
            Return v
        End Get
    End Property

    Public ReadOnly Property Xmin() As String
        Get
            Dim v As String = ""
            Try
                ' The path means an Xmin element inside an Extent child of the layer. If either
                ' element is missing, the getter returns "".
                v = Layer.SelectSingleNode("Extent/Xmin").InnerText
            Catch ex As Exception
            End Try
            Return v
        End Get
    End Property

    Public ReadOnly Property Xmax() As String
        Get
            Dim v As String = ""
            Try
                v = Layer.SelectSingleNode("Extent/Xmax").InnerText
            Catch ex As Exception
            End Try
            Return v
        End Get
    End Property

    Public ReadOnly Property Ymin() As String
        Get
            Dim v As String = ""
            Try
                v = Layer.SelectSingleNode("Extent/Ymin").InnerText
            Catch ex As Exception
            End Try
            Return v
        End Get
    End Property

    Public ReadOnly Property Ymax() As String
        Get
            Dim v As String = ""
            Try
                v = Layer.SelectSingleNode("Extent/Ymax").InnerText
            Catch ex As Exception
            End Try
            Return v
        End Get
    End Property

    Public ReadOnly Property StartX() As String
        Get
            Dim v As String = ""
            Try
                ' Same pattern as the extent getters, but reading from the Start child element.
                v = Layer.SelectSingleNode("Start/StartX").InnerText
            Catch ex As Exception
            End Try
            Return v
        End Get
    End Property

    Public ReadOnly Property StartY() As String
        Get
            Dim v As String = ""
            Try
                v = Layer.SelectSingleNode("Start/StartY").InnerText
            Catch ex As Exception
            End Try
            Return v
        End Get
    End Property

    Public ReadOnly Property StartZ() As String
        Get
            Dim v As String = ""
            Try
                v = Layer.SelectSingleNode("Start/StartZ").InnerText
            Catch ex As Exception
            End Try
            Return v
        End Get
    End Property

End Class
