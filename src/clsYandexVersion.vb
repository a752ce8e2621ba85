' Fetches tile-layer version strings by scraping three pages in a chain, with GetYandexVersion
' driving each step. It loads the maps home page and pulls the script URL out of it. It then reads
' a key from that URL and a dataVersion from the script body, and uses both to build the data.xml
' address, whose version list GetVersions turns into pairs. Each helper returns an empty string or
' an empty dictionary on failure, and that stops the chain. The shared field dic is cleared and
' refilled on every call, and a proxy set through SetCustomProxy applies to every later request.
Imports System.Text.RegularExpressions
Imports System.Net
Imports System.IO

Public Class clsYandexVersion
    Private _IsCorrectYandexVersions As Boolean
    ''' <summary>
    ''' The same instance is returned by every call to GetYandexVersion and cleared at its start, so
    ''' an earlier returned result changes when the method runs again.
    ''' </summary>
    Private dic As New Dictionary(Of clsEnumMapType.enMapType, String)
    Private m_proxy As IWebProxy = Nothing
    Private isUseCustomProxy As Boolean

    Public Function GetYandexVersion() As Dictionary(Of clsEnumMapType.enMapType, String)
        dic.Clear()
        ' CorrectVersion stays "False" unless GetVersions returns at least one pair. PopulateDict
        ' then sets it to "True" even if none of the three map keys is present.
        dic.Add(clsEnumMapType.enMapType.CorrectVersion, False.ToString)
        Dim versionDic As New Dictionary(Of String, String)
        Dim html As String
        html = GetHtml("http://maps.Yandex.ru")
        If html <> String.Empty Then
            Dim scr As String
            scr = GetScriptFromHtml(html)
            If scr <> String.Empty Then
                html = String.Empty
                html = GetHtml(scr)
                Dim scrKey As String = GetScriptKey(scr)
                If html <> String.Empty And scrKey <> String.Empty Then
                    Dim dataVer As String = GetDataVersion(html)
                    If dataVer <> String.Empty Then
                        html = String.Empty
                        html = GetHtml(String.Format("http://api-maps.yandex.ru/{0}/xml/data.xml?v={1}", scrKey, dataVer))
                        If html <> String.Empty Then
                            versionDic = GetVersions(html)
                        End If
                    End If
                End If
            End If
            If versionDic.Count > 0 Then
                PopulateDict(versionDic)
            End If
        End If
        Return dic
    End Function

    ''' <summary>
    ''' Once this is called, isUseCustomProxy is never cleared, so this instance stops using the
    ''' system default proxy for all later requests.
    ''' </summary>
    Public Sub SetCustomProxy(ByVal Host As String, ByVal Port As Integer, ByVal UserName As String, ByVal Pwd As String, ByVal Domain As String)
        m_proxy = New WebProxy(Host, Port)
        m_proxy.Credentials = New NetworkCredential(UserName, Pwd, Domain)
        isUseCustomProxy = True
    End Sub

    Private Function GetHtml(ByVal url As String) As String
        Dim result As String = String.Empty
        ' Both Try blocks swallow every exception, including timeouts and the errors GetResponse
        ' throws for failed requests. Any failure therefore returns an empty string, which
        ' GetYandexVersion treats as a reason to stop.
        Try : Dim proxy As IWebProxy = Nothing
            Dim UA As String = "Mozilla/5.0 (Windows; U; Windows NT 6.0; en-US; rv:1.9.1.7) Gecko/20091221 Firefox/3.5.7"
            Dim httpTimeout As Integer = 30000
            Try
                Dim wR As HttpWebRequest = WebRequest.Create(url)
                If Not isUseCustomProxy Then
                    proxy = WebRequest.DefaultWebProxy
                    If Not proxy Is Nothing Then
                        proxy.Credentials = CredentialCache.DefaultCredentials
                        wR.Proxy = proxy
                    End If
                Else : proxy = m_proxy
                    wR.Proxy = m_proxy
                End If
                wR.Credentials = CredentialCache.DefaultCredentials
                wR.UserAgent = UA
                wR.Timeout = httpTimeout
                ' Timeout limits the wait for GetResponse to 30000 ms, and ReadWriteTimeout limits
                ' stream reads to 30000 * 6 = 180000 ms.
                wR.ReadWriteTimeout = httpTimeout * 6
                Using wResp As HttpWebResponse = wR.GetResponse()
                    Using respS As Stream = wResp.GetResponseStream()
                        Using sR As New StreamReader(respS)
                            result = sR.ReadToEnd
                        End Using
                    End Using
                End Using
            Catch ex As Exception

            End Try
        Catch ex1 As Exception

        End Try
        Return result
    End Function

    Private Function GetScriptFromHtml(ByVal html As String) As String
        Dim result As String = String.Empty
        Try
            Dim Newmatch As String
            ' The page source holds the URL in JavaScript-escaped form, such as
            ' 'http:\/\/api\-maps.yandex.ru\/...'. The lazy group stops at the first "'," after
            ' it.
            Newmatch = "require.load\('(http:\\/\\/api\\-maps.yandex.ru\\/.*?)',"
            Dim search As New Regex(Newmatch, RegexOptions.IgnoreCase)
            Dim match As Match = search.Match(html)
            If match.Success Then
                Dim gr As GroupCollection = match.Groups
                If gr.Count > 0 Then
                    result = gr.Item(1).Value
                    ' "\x26" must be replaced before backslashes are stripped, because stripping
                    ' first would leave a literal "x26" in the URL.
                    result = Replace(result, "\x26", "&")
                    result = Replace(result, "\", "")
                End If
            End If
        Catch ex As Exception

        End Try
        Return result
    End Function

    Private Function GetScriptKey(ByVal strScr As String)
        Dim result As String = String.Empty
        Try
            Dim Newmatch As String
            ' This pattern matches the unescaped form, so it only works on the output of
            ' GetScriptFromHtml after its backslashes have been removed.
            Newmatch = "http://api-maps.yandex.ru/(.*?)/\?key"
            Dim search As New Regex(Newmatch, RegexOptions.IgnoreCase)
            Dim match As Match = search.Match(strScr)
            If match.Success Then
                Dim gr As GroupCollection = match.Groups
                If gr.Count > 0 Then
                    result = gr.Item(1).Value
                End If
            End If
        Catch ex As Exception

        End Try
        Return result
    End Function

    Private Function GetDataVersion(ByVal html As String) As String
        Dim result As String = String.Empty
        Try
            Dim Newmatch As String
            Newmatch = "dataVersion: '(.*?)'"
            Dim search As New Regex(Newmatch, RegexOptions.IgnoreCase)
            Dim match As Match = search.Match(html)
            If match.Success Then
                Dim gr As GroupCollection = match.Groups
                If gr.Count > 0 Then
                    result = gr.Item(1).Value
                End If
            End If
        Catch ex As Exception

        End Try
        Return result
    End Function

    Private Function GetVersions(ByVal html As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        Try
            Dim Newmatch As String
            Dim s As String
            ' The captured body is split on commas, then on colons. For example,
            ' map:"2.1",sat:"3.0" gives the pairs map→2.1 and sat→3.0, with quotes stripped from
            ' values only. Entries without a colon are skipped, and a value that contains a colon
            ' keeps only the part before it.
            Newmatch = "{Internal.MapData.DataVersions={(.*?)};"
            Dim search As New Regex(Newmatch, RegexOptions.IgnoreCase)
            Dim match As Match = search.Match(html)
            If match.Success Then
                Dim gr As GroupCollection = match.Groups
                If gr.Count > 0 Then
                    s = gr.Item(1).Value
                    Dim verArr() As String = Split(s, ",")
                    For Each el As String In verArr
                        Dim Key_Val As String() = Split(el, ":")
                        If Key_Val.Length > 1 Then
                            result.Add(Key_Val(0), Replace(Key_Val(1), """", ""))
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' A duplicate key makes Add throw, and this handler then discards every pair already
            ' read, which leaves CorrectVersion "False".
            result = New Dictionary(Of String, String)
        End Try
        Return result
    End Function

    Private Sub PopulateDict(ByVal fromYandexDic As Dictionary(Of String, String))
        ' Reads the keys "map", "sat" and "skl". Missing keys and empty values add no entry, so
        ' callers must check that each map type is present.
        _IsCorrectYandexVersions = True
        ' The indexer overwrites the entry added in GetYandexVersion, where Add would throw on the
        ' existing key. The later Add calls rely on the earlier Clear.
        dic(clsEnumMapType.enMapType.CorrectVersion) = _IsCorrectYandexVersions.ToString
        If fromYandexDic.ContainsKey("map") AndAlso fromYandexDic("map").Length > 0 Then
            dic.Add(clsEnumMapType.enMapType.YMap, fromYandexDic("map"))
        End If
        If fromYandexDic.ContainsKey("sat") AndAlso fromYandexDic("sat").Length > 0 Then
            dic.Add(clsEnumMapType.enMapType.YSat, fromYandexDic("sat"))
        End If
        If fromYandexDic.ContainsKey("skl") AndAlso fromYandexDic("skl").Length > 0 Then
            dic.Add(clsEnumMapType.enMapType.YHybrid, fromYandexDic("skl"))
        End If
    End Sub
End Class
