' Stand-in for the tile, version and catalog servers that TilesOnLine reaches (the tile hosts of
' TilesOnLine.ini, maps.google.com, maps.yandex.ru and api-maps.yandex.ru, the layer catalogs of
' LayersConnect.ini): an HTTP server on 127.0.0.1 that takes proxy-style requests (an absolute URL
' in the request line) and answers from the data files beside it: sources.txt (tile sources and
' catalogs), versions.txt and the catalog files. Each request is answered and its connection closed.

''' <summary>
''' Start(port) listens on 127.0.0.1 (port 0: a free one, then read Port) until Stop. Every request
''' line is written to the console and added to Log.
''' </summary>
Public Class TileServer
    Private m_Listener As TcpListener
    Private m_DataDir As String = Path.GetDirectoryName(GetType(TileServer).Assembly.Location)

    ''' <summary>
    ''' The request lines in the order they came. Lock it to read it while the server runs.
    ''' </summary>
    Public ReadOnly Log As New List(Of String)

    Public ReadOnly Property Port() As Integer
        Get
            Return CType(m_Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start(ByVal iPort As Integer)
        m_Listener = New TcpListener(IPAddress.Loopback, iPort)
        m_Listener.Start()
        Dim pThread As New Thread(AddressOf AcceptAll)
        pThread.IsBackground = True
        pThread.Start()
    End Sub

    Public Sub [Stop]()
        m_Listener.Stop()
    End Sub

    Private Sub AcceptAll()
        Dim pClient As TcpClient
        Do
            Try
                pClient = m_Listener.AcceptTcpClient()
            Catch ex As Exception
                ' Stop closed the listener.
                Exit Do
            End Try
            Dim pThread As New Thread(AddressOf Answer)
            pThread.IsBackground = True
            pThread.Start(pClient)
        Loop
    End Sub

    Private Sub Answer(ByVal oClient As Object)
        Using pClient As TcpClient = CType(oClient, TcpClient)
            Dim pStream As NetworkStream = pClient.GetStream()
            Dim pReader As New StreamReader(pStream, Encoding.ASCII)
            Dim sLine As String = pReader.ReadLine()
            If sLine Is Nothing Then Exit Sub
            ' The headers are read and not used.
            Dim sHeader As String
            Do
                sHeader = pReader.ReadLine()
            Loop Until String.IsNullOrEmpty(sHeader)
            SyncLock Log
                Log.Add(sLine)
            End SyncLock
            Console.WriteLine(sLine)

            Dim sType As String = "text/plain"
            Dim aBody() As Byte = Nothing
            Dim aParts() As String = sLine.Split(" "c)
            If aParts.Length = 3 AndAlso aParts(0) = "GET" Then aBody = Reply(aParts(1), sType)
            Dim sStatus As String = "200 OK"
            If aBody Is Nothing Then
                sStatus = "404 Not Found"
                sType = "text/plain"
                aBody = Encoding.ASCII.GetBytes("Not Found")
            End If
            Dim aHead() As Byte = Encoding.ASCII.GetBytes("HTTP/1.0 " & sStatus & vbCrLf & _
                "Content-Type: " & sType & vbCrLf & _
                "Content-Length: " & aBody.Length & vbCrLf & _
                "Connection: close" & vbCrLf & vbCrLf)
            Try
                pStream.Write(aHead, 0, aHead.Length)
                pStream.Write(aBody, 0, aBody.Length)
            Catch ex As IOException
                ' The client stopped waiting (a slow tile) and closed the connection.
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The body for an absolute URL, with its content type, or Nothing (404).
    ''' </summary>
    Private Function Reply(ByVal sUrl As String, ByRef sType As String) As Byte()
        Dim pUri As Uri = Nothing
        If Not Uri.TryCreate(sUrl, UriKind.Absolute, pUri) Then Return Nothing
        Dim sPath As String = pUri.PathAndQuery
        Dim dVer As Dictionary(Of String, String)

        Select Case pUri.Host.ToLowerInvariant()
            Case "maps.google.com"
                ' The tile addresses with the versions, in the forms clsGoogleVersion parses.
                If sPath <> "/" Then Return Nothing
                dVer = ReadVersions()
                sType = "text/html"
                Return Encoding.UTF8.GetBytes("<html><head><title>Google Maps</title></head><body><script type=""text/javascript"">" & vbLf & _
                    "var tiles = {map: ""http://mt0.google.com/vt/lyrs=" & dVer("GoogleMap") & "\x26hl=ru"", " & _
                    "labels: ""http://mt0.google.com/vt/lyrs=" & dVer("GoogleLabels") & "\x26hl=ru"", " & _
                    "satellite: ""http://khm0.google.com/kh/v=" & dVer("GoogleSat") & "\x26hl=ru"", " & _
                    "terrain: ""http://mt0.google.com/vt/lyrs=" & dVer("GoogleTerrain") & "\x26hl=ru""};" & vbLf & _
                    "</script></body></html>")
            Case "maps.yandex.ru"
                ' The page names the api script, written as a JavaScript string.
                If sPath <> "/" Then Return Nothing
                dVer = ReadVersions()
                sType = "text/html"
                Return Encoding.UTF8.GetBytes("<html><head><title>Yandex.Maps</title><script type=""text/javascript"">" & _
                    "require.load('http:\/\/api\-maps.yandex.ru\/" & dVer("YandexApi") & "\/?key=TileServer\x26lang=ru-RU', function () {});" & _
                    "</script></head><body></body></html>")
            Case "api-maps.yandex.ru"
                ' /<api>/?key=... is the script that gives the data version; /<api>/xml/data.xml?v=
                ' that version gives the versions of the map layers.
                dVer = ReadVersions()
                If sPath.StartsWith("/" & dVer("YandexApi") & "/?key=") Then
                    sType = "application/javascript"
                    Return Encoding.UTF8.GetBytes("ymaps.init({dataVersion: '" & dVer("YandexDataVersion") & "', lang: 'ru-RU'});")
                ElseIf sPath = "/" & dVer("YandexApi") & "/xml/data.xml?v=" & dVer("YandexDataVersion") Then
                    sType = "text/xml"
                    Return Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf & _
                        "<data>{Internal.MapData.DataVersions={map:""" & dVer("YandexMap") & """,sat:""" & dVer("YandexSat") & _
                        """,skl:""" & dVer("YandexHybrid") & """};}</data>")
                End If
                Return Nothing
        End Select

        ' A tile source or a catalog: the first line of sources.txt whose pattern matches.
        Dim sKey As String = (pUri.Host & sPath).ToLowerInvariant()
        Dim aLine() As String
        For Each sLine As String In File.ReadAllLines(Path.Combine(m_DataDir, "sources.txt"))
            aLine = sLine.Split(New Char() {" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
            If aLine.Length = 2 AndAlso Not sLine.StartsWith("'") AndAlso sKey Like aLine(0).ToLowerInvariant() Then
                Select Case aLine(1).ToLowerInvariant()
                    Case "png"
                        sType = "image/png"
                        Return DrawTile(sUrl, ImageFormat.Png)
                    Case "jpg"
                        sType = "image/jpeg"
                        Return DrawTile(sUrl, ImageFormat.Jpeg)
                    Case "slow"
                        ' A tile server slow to answer: the png tile comes after five seconds.
                        Thread.Sleep(5000)
                        sType = "image/png"
                        Return DrawTile(sUrl, ImageFormat.Png)
                    Case Else
                        sType = "text/xml"
                        Return File.ReadAllBytes(Path.Combine(m_DataDir, aLine(1)))
                End Select
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A 256x256 tile with the URL written on a background coloured from it.
    ''' </summary>
    Private Function DrawTile(ByVal sUrl As String, ByVal pFormat As ImageFormat) As Byte()
        Dim iHash As Integer = sUrl.GetHashCode()
        Dim sText As String = ""
        Dim i As Integer
        ' A URL has no spaces to wrap at, so it is cut into lines of 30 characters.
        For i = 1 To Len(sUrl) Step 30
            sText = sText & Mid(sUrl, i, 30) & vbLf
        Next
        Using pBitmap As New Bitmap(256, 256), g As Graphics = Graphics.FromImage(pBitmap)
            g.Clear(Color.FromArgb(128 + (iHash And 127), 128 + ((iHash >> 8) And 127), 128 + ((iHash >> 16) And 127)))
            g.DrawRectangle(Pens.Black, 0, 0, 255, 255)
            Using pFont As New Font(FontFamily.GenericSansSerif, 9)
                g.DrawString(sText, pFont, Brushes.Black, New RectangleF(4, 4, 248, 248))
            End Using
            Using pMemory As New MemoryStream()
                pBitmap.Save(pMemory, pFormat)
                Return pMemory.ToArray()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The name=value lines of versions.txt, read at each request.
    ''' </summary>
    Private Function ReadVersions() As Dictionary(Of String, String)
        Dim dVer As New Dictionary(Of String, String)
        Dim i As Integer
        For Each sLine As String In File.ReadAllLines(Path.Combine(m_DataDir, "versions.txt"))
            i = sLine.IndexOf("="c)
            If i > 0 AndAlso Not sLine.StartsWith("'") Then dVer(sLine.Substring(0, i).Trim()) = sLine.Substring(i + 1).Trim()
        Next
        Return dVer
    End Function
End Class
