' Stand-in for ESRI.ArcGIS.ArcMapUI: declares the types and members that TilesOnLine uses.
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto

Namespace ESRI.ArcGIS.ArcMapUI

    Public Interface IMxDocument
        Property FocusMap As IMap
        Property ActiveView As IActiveView
        Sub UpdateContents()
    End Interface

    Public Interface IRemoveLayerOperation
        WriteOnly Property Map As IMap
        WriteOnly Property Layer As ILayer
    End Interface

    Public Class RemoveLayerOperation
        Implements IRemoveLayerOperation, IOperation
        Public Property Map As IMap Implements IRemoveLayerOperation.Map
        Public Property Layer As ILayer Implements IRemoveLayerOperation.Layer

        Public Sub [Do]() Implements IOperation.Do
            CType(Map, ESRI.ArcGIS.Carto.Map).DeleteLayer(Layer)
        End Sub
    End Class

    ''' <summary>ArcMap's document: its one map, which is also the active view, and the command bars.</summary>
    Public Class MxDocument
        Implements IMxDocument, IDocument
        Private ReadOnly m_bars As CommandBars

        ''' <summary>The host's Editor toolbar is the one bar; commands are added to it.</summary>
        Public Const EditorToolbar As String = "{81b61ee2-67d0-4391-b5ea-a065753f6112}"

        Public Sub New(app As IApplication, map As ESRI.ArcGIS.Carto.Map)
            FocusMap = map
            ActiveView = map
            m_bars = New CommandBars(app, EditorToolbar)
        End Sub

        Public Property FocusMap As IMap Implements IMxDocument.FocusMap
        Public Property ActiveView As IActiveView Implements IMxDocument.ActiveView

        Public ReadOnly Property CommandBars As ICommandBars Implements IDocument.CommandBars
            Get
                Return m_bars
            End Get
        End Property

        ''' <summary>The host draws no table of contents.</summary>
        Public Sub UpdateContents() Implements IMxDocument.UpdateContents
        End Sub
    End Class

End Namespace
