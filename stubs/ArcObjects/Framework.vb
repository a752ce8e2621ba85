' Stand-in for ESRI.ArcGIS.Framework: declares the types and members that TilesOnLine uses.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto

Namespace ESRI.ArcGIS.Framework

    Public Interface IApplication
        ReadOnly Property Document As IDocument
        ReadOnly Property StatusBar As IStatusBar
        Property CurrentTool As ICommandItem
    End Interface

    Public Interface IDocument
        ReadOnly Property CommandBars As ICommandBars
    End Interface

    Public Interface IStatusBar
        Property Message(pane As Integer) As String
        ReadOnly Property ProgressBar As IStepProgressor
        Sub ShowProgressBar(Message As String, Min As Integer, Max As Integer, [Step] As Integer, onePanel As Boolean)
        Sub StepProgressBar()
        Sub HideProgressBar()
    End Interface

    Public Interface IMouseCursor
        Sub SetCursor(cursorID As Object)
    End Interface

    Public Class MouseCursor
        Implements IMouseCursor
        ''' <summary>2 is the hourglass; anything else the arrow.</summary>
        Public Sub SetCursor(cursorID As Object) Implements IMouseCursor.SetCursor
            ' Any value other than 2, such as another esriSystemMouseCursor value or a cursor
            ' handle, gives the default arrow here, where ArcObjects would show that cursor.
            System.Windows.Forms.Cursor.Current = If(CInt(cursorID) = 2, System.Windows.Forms.Cursors.WaitCursor, System.Windows.Forms.Cursors.Default)
        End Sub
    End Class

    Public Interface ICommandBars
        Function Find(identifier As Object, Optional noRecurse As Boolean = False, Optional noCreate As Boolean = False) As ICommandItem
    End Interface

    Public Interface ICommandBar
        Function Find(identifier As Object, Optional noRecurse As Boolean = False) As ICommandItem
        Function Add(identifier As Object, Optional index As Object = Nothing) As ICommandItem
    End Interface

    Public Interface ICommandItem
        ReadOnly Property Command As ICommand
    End Interface

    ''' <summary>
    ''' The application as ArcMap's host gives it to a command: a document with one map sized to the
    ''' host's map area, a status bar, and the current tool, whose mouse events the host hands on.
    ''' </summary>
    Public Class MxApplication
        Implements IApplication
        Private ReadOnly m_doc As ESRI.ArcGIS.ArcMapUI.MxDocument
        Private ReadOnly m_status As New StatusBar

        Public Sub New(mapWidth As Integer, mapHeight As Integer)
            m_doc = New ESRI.ArcGIS.ArcMapUI.MxDocument(Me, New ESRI.ArcGIS.Carto.Map(mapWidth, mapHeight))
        End Sub

        Public ReadOnly Property Document As IDocument Implements IApplication.Document
            Get
                Return m_doc
            End Get
        End Property

        Public ReadOnly Property StatusBar As IStatusBar Implements IApplication.StatusBar
            Get
                Return m_status
            End Get
        End Property

        Public Property CurrentTool As ICommandItem Implements IApplication.CurrentTool
    End Class

    ''' <summary>The status bar: its message panes and its progress bar, kept for the host to show.</summary>
    Public Class StatusBar
        Implements IStatusBar, IStepProgressor
        Private ReadOnly m_messages As New Dictionary(Of Integer, String)
        Public ProgressVisible As Boolean
        Public ProgressMin, ProgressMax, ProgressStep As Integer

        Public Property Message(pane As Integer) As String Implements IStatusBar.Message
            Get
                Dim s As String = Nothing
                m_messages.TryGetValue(pane, s)
                Return s
            End Get
            Set(value As String)
                m_messages(pane) = value
            End Set
        End Property

        Public ReadOnly Property ProgressBar As IStepProgressor Implements IStatusBar.ProgressBar
            Get
                Return Me
            End Get
        End Property

        Public Property Position As Integer Implements IStepProgressor.Position

        Public Sub ShowProgressBar(Message As String, Min As Integer, Max As Integer, [Step] As Integer, onePanel As Boolean) Implements IStatusBar.ShowProgressBar
            m_messages(0) = Message
            ProgressMin = Min
            ProgressMax = Max
            ProgressStep = [Step]
            Position = Min
            ProgressVisible = True
        End Sub

        Public Sub StepProgressBar() Implements IStatusBar.StepProgressBar
            Position += ProgressStep
        End Sub

        Public Sub HideProgressBar() Implements IStatusBar.HideProgressBar
            ProgressVisible = False
        End Sub

        Public Sub Hide() Implements IStepProgressor.Hide
            ProgressVisible = False
        End Sub
    End Class

    ''' <summary>
    ''' The host's command bars: toolbars by their UID, each holding the command items of the classes
    ''' (in the loaded assemblies) whose Guid is the UID asked for, created once with OnCreate(application).
    ''' </summary>
    Public Class CommandBars
        Implements ICommandBars
        Private ReadOnly m_bars As New Dictionary(Of String, CommandBar)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly m_app As IApplication

        Public Sub New(app As IApplication, ParamArray barIds As String())
            m_app = app
            For Each sId As String In barIds
                m_bars(sId) = New CommandBar(app)
            Next
        End Sub

        Public Function Find(identifier As Object, Optional noRecurse As Boolean = False, Optional noCreate As Boolean = False) As ICommandItem Implements ICommandBars.Find
            Dim bar As CommandBar = Nothing
            ' Only the bars given to the constructor are found, by UID value ignoring case;
            ' noRecurse and noCreate are ignored and command items are never looked for, whereas
            ' ArcObjects' Find also finds commands on the bars.
            m_bars.TryGetValue(CStr(CType(identifier, IUID).Value), bar)
            Return bar
        End Function
    End Class

    Public Class CommandBar
        Implements ICommandBar, ICommandItem
        Private ReadOnly m_items As New Dictionary(Of Guid, CommandItem)
        Private ReadOnly m_app As IApplication

        Public Sub New(app As IApplication)
            m_app = app
        End Sub

        Public ReadOnly Property Command As ICommand Implements ICommandItem.Command
            Get
                Return Nothing
            End Get
        End Property

        Public Function Find(identifier As Object, Optional noRecurse As Boolean = False) As ICommandItem Implements ICommandBar.Find
            Dim item As CommandItem = Nothing
            m_items.TryGetValue(New Guid(CStr(CType(identifier, IUID).Value)), item)
            Return item
        End Function

        ''' <summary>
        ''' index is ignored here, so items take no place or order on the bar, unlike ArcObjects,
        ''' which inserts the item at that index.
        ''' </summary>
        Public Function Add(identifier As Object, Optional index As Object = Nothing) As ICommandItem Implements ICommandBar.Add
            Dim id As New Guid(CStr(CType(identifier, IUID).Value))
            If Not m_items.ContainsKey(id) Then
                For Each asm As System.Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
                    For Each t As Type In asm.GetTypes()
                        If t.IsClass AndAlso t.GUID = id AndAlso GetType(ICommand).IsAssignableFrom(t) Then
                            Dim cmd As ICommand = Activator.CreateInstance(t)
                            cmd.OnCreate(m_app)
                            m_items(id) = New CommandItem(cmd)
                        End If
                    Next
                Next
            End If
            Return Find(identifier)
        End Function
    End Class

    Public Class CommandItem
        Implements ICommandItem
        Private ReadOnly m_cmd As ICommand

        Public Sub New(cmd As ICommand)
            m_cmd = cmd
        End Sub

        Public ReadOnly Property Command As ICommand Implements ICommandItem.Command
            Get
                Return m_cmd
            End Get
        End Property
    End Class

End Namespace
