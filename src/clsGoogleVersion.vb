' Downloads the map service's home page over HTTP and extracts tile version strings for the map,
' label, satellite and terrain layers with regular expressions. It uses either the system default
' proxy or one set by SetCustomProxy. GetGoogleVersion drives the path: TryCorrectGoogleVersions
' fetches the page, Parce_GoogleHTML fills the version fields and the success flag, and
' PopulateDict copies them into the shared dictionary keyed by map type. The success flag persists
' across calls, so after one good parse later calls reuse the stored versions without a request.
' Regional variants copy the base value, and only the China satellite entry gets an "s@" prefix.
Imports System.Net
Imports System.Text.RegularExpressions
Public Class clsGoogleVersion
    ''' <summary>
    ''' Becomes True once a parse finds at least one version, and from then on
    ''' TryCorrectGoogleVersions skips the download; request failures set it back to False.
    ''' </summary>
    Private _IsCorrectedGoogleVersions As Boolean
    ''' <summary>
    ''' The same instance is returned on every call and rebuilt in place, so a reference a caller
    ''' kept from an earlier call sees the new contents.
    ''' </summary>
    Dim dic As New Dictionary(Of clsEnumMapType.enMapType, String)
    Private lst As New List(Of clsVersion)
    ''' <summary>
    ''' Each version field stays Nothing until its pattern matches, and a later parse that misses a
    ''' pattern keeps the value found before.
    ''' </summary>
    Private VersionGoogleMap As String
    Private VersionGoogleMapChina As String
    Private VersionGoogleLabels As String
    Private VersionGoogleLabelsChina As String
    Private VersionGoogleSatellite As String
    Private VersionGoogleSatelliteKorea As String
    Private VersionGoogleSatelliteChina As String
    Private VersionGoogleTerrain As String
    Private VersionGoogleTerrainChina As String
    ''' <summary>
    ''' Only read when isUseCustomProxy is True; SetCustomProxy sets both together.
    ''' </summary>
    Private m_proxy As System.Net.IWebProxy = Nothing
    Private isUseCustomProxy As Boolean

    ''' <summary>
    ''' Clears first because PopulateDict adds its keys with Add, which throws on a key already
    ''' present. CorrectVersion starts as False and stays False unless a parse found a version.
    ''' </summary>
    Public Function GetGoogleVersion() As Dictionary(Of clsEnumMapType.enMapType, String)
        dic.Clear()

        dic.Add(clsEnumMapType.enMapType.CorrectVersion, False.ToString)

        ' Once a parse has succeeded, TryCorrectGoogleVersions makes no request and returns an
        ' empty string, so this call then returns the versions parsed before.
        Dim sHTML As String = TryCorrectGoogleVersions()

        'work with html only if we got it
        If sHTML <> String.Empty Then
            ' The page is parsed and the dictionary filled even if no pattern matched; the version
            ' entries are then Nothing and CorrectVersion stays False.
            Parce_GoogleHTML(sHTML)
            PopulateDict()
        ElseIf _IsCorrectedGoogleVersions Then
            ' No page came back but an earlier parse succeeded, so the stored values are returned
            ' again.
            PopulateDict()
        End If

        Return dic

    End Function

    ''' <summary>
    ''' Applies to every later request, and nothing here resets isUseCustomProxy, so the default
    ''' proxy is not used again on this instance.
    ''' </summary>
    Public Sub SetCustomProxy(ByVal Host As String, ByVal Port As Integer, _
      ByVal UserName As String, ByVal Pwd As String, ByVal Domain As String)

        Me.m_proxy = New WebProxy(Host, Port)

        Me.m_proxy.Credentials = New NetworkCredential(UserName, Pwd, Domain)
        isUseCustomProxy = True

    End Sub

    ''' <summary>
    ''' Returns the page text, or an empty string when an earlier parse succeeded or when creating,
    ''' sending or reading the request throws; failures only clear the success flag.
    ''' </summary>
    Private Function TryCorrectGoogleVersions() As String

        Dim googleMapUrl As String = "http://maps.google.com"
        Dim sHTML As String = String.Empty

        If Not _IsCorrectedGoogleVersions Then

            Dim myProxy As System.Net.IWebProxy = Nothing

            Try
                Dim UserAgent As String = "Mozilla/5.0 (Windows; U; Windows NT 6.0; en-US; rv:1.9.1.7) Gecko/20091221 Firefox/3.5.7"
                Dim Timeout As Integer = 30000

                Try
                    'create new connection
                    Dim webRequest As System.Net.HttpWebRequest = _
                       DirectCast(HttpWebRequest.Create(googleMapUrl),  _
                                  HttpWebRequest)

                    ' The default proxy gets the process's default credentials; when there is no
                    ' default proxy, the request keeps its own proxy setting.
                    If Not isUseCustomProxy Then
                        myProxy = System.Net.WebRequest.DefaultWebProxy

                        If Not (myProxy Is Nothing) Then

                            'Specify the necessary network credentials for a  
                            'proxy server that requires authentication.
                            myProxy.Credentials = _
                                 System.Net.CredentialCache.DefaultCredentials
                            webRequest.Proxy = myProxy

                        End If 'Not (myProxy Is Nothing) = true

                    Else
                        myProxy = Me.m_proxy
                        webRequest.Proxy = Me.m_proxy

                    End If


                    'specify user-credentials to make the server think that a 
                    'human from is requesting the page
                    webRequest.Credentials = _
                       System.Net.CredentialCache.DefaultCredentials
                    webRequest.UserAgent = UserAgent
                    webRequest.Timeout = Timeout
                    ' The response wait is 30000 ms, and reading the body may take six times that,
                    ' 180000 ms.
                    webRequest.ReadWriteTimeout = Timeout * 6

                    'retrieve the response
                    Dim response As HttpWebResponse = _
                                    DirectCast(webRequest.GetResponse, _
                                               HttpWebResponse)
                    Try
                        Using stream As System.IO.Stream = response.GetResponseStream()
                            Using reader As System.IO.StreamReader = _
                                      New System.IO.StreamReader(stream)
                                sHTML = reader.ReadToEnd()
                            End Using
                        End Using
                    Finally
                        ' Runs even if reading the body throws, so the connection is released
                        ' before the outer Catch clears the flag.
                        If Not response Is Nothing Then response.Dispose()
                    End Try

                Catch ex As Exception
                    _IsCorrectedGoogleVersions = False
                End Try
            Catch ex As Exception
                _IsCorrectedGoogleVersions = False
            End Try

        End If

        Return sHTML

    End Function

    ''' <summary>
    ''' Each pattern uses only its first match in the page; any exception leaves the fields and the
    ''' flag as they were.
    ''' </summary>
    Private Sub Parce_GoogleHTML(ByVal html As String)
        Try

            Dim Regex1 As Regex
            Dim Groups As GroupCollection
            Dim cnt As Integer
            Dim match As Match

            ' --- extract mapVersion
            Regex1 = New Regex("http://mt0\.google\.com/vt/lyrs=m@(\d+)", RegexOptions.IgnoreCase)
            match = Regex1.Match(html)
            If match.Success Then
                Groups = match.Groups
                cnt = Groups.Count
                If cnt > 0 Then
                    ' For a page containing "lyrs=m@123", group 1 is "123", giving "m@123" for
                    ' both the plain and China map entries.
                    VersionGoogleMap = String.Format("m@{0}", Groups(1).Value)
                    VersionGoogleMapChina = VersionGoogleMap
                End If
            End If

            ' --- extract labels
            Regex1 = New Regex("http://mt0\.google\.com/vt/lyrs=h@(\d+)", RegexOptions.IgnoreCase)
            match = Regex1.Match(html)
            If match.Success Then
                Groups = match.Groups
                cnt = Groups.Count
                If cnt > 0 Then
                    VersionGoogleLabels = String.Format("h@{0}", Groups(1).Value)
                    VersionGoogleLabelsChina = VersionGoogleLabels
                End If
            End If

            ' --- extract other
            Regex1 = New Regex("http://khm0\.google\.com/kh/v=(\d+)", RegexOptions.IgnoreCase)
            match = Regex1.Match(html)
            If match.Success Then
                Groups = match.Groups
                cnt = Groups.Count
                If cnt > 0 Then
                    ' The satellite version is stored as the bare number; for "v=45" the plain and
                    ' Korea entries get "45" and the China entry gets "s@45".
                    VersionGoogleSatellite = Groups(1).Value
                    VersionGoogleSatelliteKorea = VersionGoogleSatellite
                    VersionGoogleSatelliteChina = "s@" + VersionGoogleSatellite
                End If
            End If

            ' --- extract terrain v
            Regex1 = New Regex("http://mt0.google.com/vt/lyrs=t@(\d+),r@(\d+)", RegexOptions.IgnoreCase)
            match = Regex1.Match(html)
            If match.Success Then
                Groups = match.Groups
                cnt = Groups.Count
                If cnt > 1 Then
                    ' Two captures are joined back into one value: "lyrs=t@130,r@200" gives
                    ' "t@130,r@200".
                    VersionGoogleTerrain = String.Format("t@{0},r@{1}", Groups(1).Value, Groups(2).Value)
                    VersionGoogleTerrainChina = VersionGoogleTerrain
                End If
            End If

            ' Set when parsing finishes without an exception and at least one pattern matched.
            _IsCorrectedGoogleVersions = (VersionGoogleMap & VersionGoogleLabels & VersionGoogleSatellite & VersionGoogleTerrain) <> ""


        Catch Ex As Exception

        End Try

    End Sub
    Private Sub PopulateList()
        lst(0).Value = _IsCorrectedGoogleVersions.ToString
        lst.Add(New clsVersion("VersionGoogleMap", VersionGoogleMap))
        lst.Add(New clsVersion("VersionGoogleMapChina", VersionGoogleMapChina))
        lst.Add(New clsVersion("VersionGoogleLabels", VersionGoogleLabels))
        lst.Add(New clsVersion("VersionGoogleLabelsChina", VersionGoogleLabelsChina))
        lst.Add(New clsVersion("VersionGoogleSatellite", VersionGoogleSatellite))
        lst.Add(New clsVersion("VersionGoogleSatelliteKorea", VersionGoogleSatelliteKorea))
        lst.Add(New clsVersion("VersionGoogleSatelliteChina", VersionGoogleSatelliteChina))
        lst.Add(New clsVersion("VersionGoogleTerrain", VersionGoogleTerrain))
        lst.Add(New clsVersion("VersionGoogleTerrainChina", VersionGoogleTerrainChina))
    End Sub
    Private Sub PopulateDict()
        ' The indexer is used here because GetGoogleVersion has already added this key; the other
        ' keys use Add, so this must follow a Clear or it throws on the duplicate key.
        dic(clsEnumMapType.enMapType.CorrectVersion) = _IsCorrectedGoogleVersions.ToString
        dic.Add(clsEnumMapType.enMapType.GMap, VersionGoogleMap)
        dic.Add(clsEnumMapType.enMapType.GMapChina, VersionGoogleMapChina)
        dic.Add(clsEnumMapType.enMapType.GLabel, VersionGoogleLabels)
        dic.Add(clsEnumMapType.enMapType.GLabelChina, VersionGoogleLabelsChina)
        dic.Add(clsEnumMapType.enMapType.GSat, VersionGoogleSatellite)
        dic.Add(clsEnumMapType.enMapType.GSatKorea, VersionGoogleSatelliteKorea)
        dic.Add(clsEnumMapType.enMapType.GSatChina, VersionGoogleSatelliteChina)
        dic.Add(clsEnumMapType.enMapType.GTerr, VersionGoogleTerrain)
        dic.Add(clsEnumMapType.enMapType.GTerrChina, VersionGoogleTerrainChina)

    End Sub

End Class
