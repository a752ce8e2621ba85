Imports System.IO
Imports System.Net
Imports System.Threading

Namespace Bn.Classes

    ''' <summary>
    ''' Downloads the files of its Files list one after another on a background thread. Start
    ''' returns at once; callers poll IsBusy with Application.DoEvents. Events are raised on the
    ''' thread that called Start (through its SynchronizationContext when it has one), and IsBusy
    ''' turns False only after every event of the run has been raised.
    ''' </summary>
    Public Class FileDownloader
        Implements IDisposable

        ''' <summary>
        ''' One file to download: Url is fetched and saved to LocalPath, which is either full or
        ''' relative to LocalDirectory. Name is the file name of LocalPath.
        ''' </summary>
        Public Class FileInfo
            Private m_Url As String
            Private m_LocalPath As String

            Public Sub New(ByVal url As String, ByVal localPath As String)
                m_Url = url
                m_LocalPath = localPath
            End Sub

            Public ReadOnly Property Url() As String
                Get
                    Return m_Url
                End Get
            End Property

            Public ReadOnly Property LocalPath() As String
                Get
                    Return m_LocalPath
                End Get
            End Property

            Public ReadOnly Property Name() As String
                Get
                    Return Path.GetFileName(m_LocalPath)
                End Get
            End Property
        End Class

        Public Event FileDownloadStarted(ByVal sender As Object, ByVal e As EventArgs)
        Public Event StateChanged(ByVal sender As Object, ByVal e As EventArgs)
        Public Event ProgressChanged(ByVal sender As Object, ByVal e As EventArgs)
        Public Event Completed(ByVal sender As Object, ByVal e As EventArgs)
        Public Event CancelRequested(ByVal sender As Object, ByVal e As EventArgs)
        Public Event Canceled(ByVal sender As Object, ByVal e As EventArgs)
        Public Event Stopped(ByVal sender As Object, ByVal e As EventArgs)
        Public Event FileDownloadFailed(ByVal sender As Object, ByVal e As Exception)

        Private m_Files As New List(Of FileInfo)
        Private m_LocalDirectory As String = ""
        Private m_SupportsProgress As Boolean
        Private m_IsUseProxy As Boolean
        Private m_Proxy As IWebProxy

        Private m_Context As SynchronizationContext
        Private m_Busy As Boolean
        Private m_Cancel As Boolean
        Private m_Disposed As Boolean
        Private m_Request As HttpWebRequest
        ' These three are set on the caller's thread as each event is raised there, so a handler
        ' reads the values of its own event even when the download has already moved on.
        Private m_CurrentFileNum As Integer
        Private m_CurrentFile As FileInfo
        Private m_DownloadSpeed As Long

        Public Sub New(ByVal supportsProgress As Boolean)
            m_SupportsProgress = supportsProgress
        End Sub

#Region "Properties"
        Public ReadOnly Property Files() As List(Of FileInfo)
            Get
                Return m_Files
            End Get
        End Property

        ''' <summary>
        ''' Folder that relative local paths are saved under; "" leaves them as they are.
        ''' </summary>
        Public Property LocalDirectory() As String
            Get
                Return m_LocalDirectory
            End Get
            Set(ByVal value As String)
                m_LocalDirectory = value
            End Set
        End Property

        ''' <summary>
        ''' Kept as the callers set it. ProgressChanged (with DownloadSpeed) is raised while each
        ''' file downloads either way; no total size is asked for beforehand.
        ''' </summary>
        Public Property SupportsProgress() As Boolean
            Get
                Return m_SupportsProgress
            End Get
            Set(ByVal value As Boolean)
                m_SupportsProgress = value
            End Set
        End Property

        ''' <summary>
        ''' True: requests go through the proxy given to SetProxy. False, or no proxy set: through
        ''' the system default proxy (WebRequest.DefaultWebProxy).
        ''' </summary>
        Public Property IsUseProxy() As Boolean
            Get
                Return m_IsUseProxy
            End Get
            Set(ByVal value As Boolean)
                m_IsUseProxy = value
            End Set
        End Property

        Public ReadOnly Property IsBusy() As Boolean
            Get
                Return m_Busy
            End Get
        End Property

        Public ReadOnly Property CanStart() As Boolean
            Get
                Return Not m_Busy
            End Get
        End Property

        Public ReadOnly Property CanStop() As Boolean
            Get
                Return m_Busy And Not m_Cancel
            End Get
        End Property

        ''' <summary>
        ''' Index in Files of the file being downloaded (the last one once the run has ended).
        ''' </summary>
        Public ReadOnly Property CurrentFileNum() As Integer
            Get
                Return m_CurrentFileNum
            End Get
        End Property

        Public ReadOnly Property CurrentFile() As FileInfo
            Get
                Return m_CurrentFile
            End Get
        End Property

        ''' <summary>
        ''' Bytes a second of the file being downloaded, from its start until now.
        ''' </summary>
        Public ReadOnly Property DownloadSpeed() As Long
            Get
                Return m_DownloadSpeed
            End Get
        End Property
#End Region

        Public Sub SetProxy(ByVal host As String, ByVal port As Integer, ByVal user As String, _
                            ByVal password As String, ByVal domain As String)
            Dim pProxy As New WebProxy(host, port)
            pProxy.Credentials = New NetworkCredential(user, password, domain)
            m_Proxy = pProxy
        End Sub

        Public Sub SetProxy(ByVal proxy As IWebProxy)
            m_Proxy = proxy
        End Sub

        ''' <summary>
        ''' Starts downloading a copy of Files and returns at once. Does nothing while busy.
        ''' </summary>
        Public Sub Start()
            If m_Busy Or m_Disposed Then Exit Sub
            m_Context = SynchronizationContext.Current
            m_Cancel = False
            m_Busy = True
            m_CurrentFileNum = 0
            m_CurrentFile = Nothing
            m_DownloadSpeed = 0
            RaiseEvent StateChanged(Me, EventArgs.Empty)

            Dim pThread As New Thread(AddressOf DownloadAll)
            pThread.IsBackground = True
            pThread.Start(New List(Of FileInfo)(m_Files))
        End Sub

        ''' <summary>
        ''' Asks the running download to stop; the file being fetched is abandoned and removed.
        ''' IsBusy stays True until Canceled and Stopped have been raised.
        ''' </summary>
        Public Sub [Stop]()
            If Not CanStop Then Exit Sub
            m_Cancel = True
            RaiseEvent CancelRequested(Me, EventArgs.Empty)
            Dim pRequest As HttpWebRequest = m_Request
            If Not pRequest Is Nothing Then pRequest.Abort()
        End Sub

        ''' <summary>
        ''' Formats a byte count with binary units, e.g. 1536 and 2 give "1.5 KB".
        ''' </summary>
        Public Shared Function FormatSizeBinary(ByVal size As Long, ByVal decimals As Integer) As String
            Dim sUnits() As String = {"B", "KB", "MB", "GB", "TB", "PB", "EB"}
            Dim d As Double = size
            Dim i As Integer = 0
            Do While Math.Abs(d) >= 1024 And i < sUnits.Length - 1
                d = d / 1024
                i = i + 1
            Loop
            Return Math.Round(d, decimals).ToString() & " " & sUnits(i)
        End Function

        ''' <summary>
        ''' Stops a running download and raises no more events.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            m_Cancel = True
            m_Disposed = True
            Dim pRequest As HttpWebRequest = m_Request
            If Not pRequest Is Nothing Then pRequest.Abort()
        End Sub

#Region "Background thread"
        Private Sub DownloadAll(ByVal oFiles As Object)
            Dim lstFiles As List(Of FileInfo) = CType(oFiles, List(Of FileInfo))
            Dim i As Integer

            For i = 0 To lstFiles.Count - 1
                If m_Cancel Then Exit For
                Try
                    Raise(AddressOf OnFileDownloadStarted, New Object() {i, lstFiles(i)})
                    DownloadFile(lstFiles(i))
                Catch ex As Exception
                    ' A file that fails is reported and the run goes on with the next one. The
                    ' error of a request aborted by Stop is not reported.
                    If Not m_Cancel Then Raise(AddressOf OnFileDownloadFailed, ex)
                End Try
            Next
            m_Request = Nothing
            Raise(AddressOf OnFinished, m_Cancel)
        End Sub

        Private Sub DownloadFile(ByVal pFile As FileInfo)
            Dim sLocalPath As String = Path.Combine(m_LocalDirectory, pFile.LocalPath)
            Dim pRequest As HttpWebRequest = CType(WebRequest.Create(pFile.Url), HttpWebRequest)
            If m_IsUseProxy And Not m_Proxy Is Nothing Then
                pRequest.Proxy = m_Proxy
            Else
                pRequest.Proxy = WebRequest.DefaultWebProxy
            End If
            m_Request = pRequest
            If m_Cancel Then Exit Sub

            Dim bComplete As Boolean = False
            Using pResponse As WebResponse = pRequest.GetResponse()
                Using pIn As Stream = pResponse.GetResponseStream()
                    Dim pOut As New FileStream(sLocalPath, FileMode.Create, FileAccess.Write)
                    Try
                        Dim buffer(8191) As Byte
                        Dim iRead As Integer
                        Dim lTotal As Long = 0
                        Dim pWatch As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
                        Dim lLastReport As Long = -1000
                        Dim lSpeed As Long = 0
                        Do
                            If m_Cancel Then Exit Do
                            iRead = pIn.Read(buffer, 0, buffer.Length)
                            If iRead <= 0 Then
                                bComplete = True
                                Exit Do
                            End If
                            pOut.Write(buffer, 0, iRead)
                            lTotal = lTotal + iRead
                            If pWatch.Elapsed.TotalSeconds > 0 Then
                                lSpeed = CLng(lTotal / pWatch.Elapsed.TotalSeconds)
                            End If
                            ' At most ten progress events a second.
                            If pWatch.ElapsedMilliseconds - lLastReport >= 100 Then
                                lLastReport = pWatch.ElapsedMilliseconds
                                Raise(AddressOf OnProgressChanged, lSpeed)
                            End If
                        Loop
                        If bComplete Then Raise(AddressOf OnProgressChanged, lSpeed)
                    Finally
                        pOut.Close()
                        ' A file left unfinished (stopped or broken off) is removed.
                        If Not bComplete Then File.Delete(sLocalPath)
                    End Try
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Runs the handler on the thread that called Start, or here when it had no
        ''' SynchronizationContext.
        ''' </summary>
        Private Sub Raise(ByVal handler As SendOrPostCallback, ByVal state As Object)
            If m_Context Is Nothing Then
                handler(state)
            Else
                m_Context.Post(handler, state)
            End If
        End Sub

        Private Sub OnFileDownloadStarted(ByVal state As Object)
            m_CurrentFileNum = CInt(state(0))
            m_CurrentFile = CType(state(1), FileInfo)
            m_DownloadSpeed = 0
            If Not m_Disposed Then RaiseEvent FileDownloadStarted(Me, EventArgs.Empty)
        End Sub

        Private Sub OnProgressChanged(ByVal state As Object)
            m_DownloadSpeed = CLng(state)
            If Not m_Disposed Then RaiseEvent ProgressChanged(Me, EventArgs.Empty)
        End Sub

        Private Sub OnFileDownloadFailed(ByVal state As Object)
            If Not m_Disposed Then RaiseEvent FileDownloadFailed(Me, CType(state, Exception))
        End Sub

        ''' <summary>
        ''' Raises the run's last events, then clears IsBusy, so a caller polling IsBusy sees
        ''' False only after they have been handled.
        ''' </summary>
        Private Sub OnFinished(ByVal state As Object)
            Try
                If m_Disposed Then Exit Sub
                RaiseEvent StateChanged(Me, EventArgs.Empty)
                If CBool(state) Then
                    RaiseEvent Canceled(Me, EventArgs.Empty)
                Else
                    RaiseEvent Completed(Me, EventArgs.Empty)
                End If
                RaiseEvent Stopped(Me, EventArgs.Empty)
            Finally
                m_Busy = False
            End Try
        End Sub
#End Region

    End Class

End Namespace
