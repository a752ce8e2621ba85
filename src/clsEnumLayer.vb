Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto

''' <summary>
''' IEnumLayer backed by an ISet, so layers are enumerated in the set's order.
''' </summary>
<ProgId("clsEnumLayer_NET.clsEnumLayer")> _
Public Class clsEnumLayer
    Implements IEnumLayer
    'local variable to hold the layers in memory
    Private m_Set As ISet
    Private Sub Class_Initialize_Renamed()
    End Sub
    Public Sub New()
        MyBase.New()
        'need a set object to hold the layers in memory
        m_Set = New SetClass
    End Sub
    Private Sub Class_Terminate_Renamed()
        Debug.Print("terminating CEnumLayer")
    End Sub
    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub

    ''' <summary>
    ''' At the end of the set this returns Nothing, which ends the callers' loops.
    ''' </summary>
    Private Function IEnumLayer_Next() As ESRI.ArcGIS.Carto.ILayer Implements ESRI.ArcGIS.Carto.IEnumLayer.Next
        'jump to next member in the set.  If already at the end of the set, return Nothing.
        Dim pLayer As ILayer
        pLayer = m_Set.Next
        If pLayer Is Nothing Then
            IEnumLayer_Next = Nothing
        Else
            IEnumLayer_Next = pLayer
        End If
    End Function

    Private Sub IEnumLayer_Reset() Implements ESRI.ArcGIS.Carto.IEnumLayer.Reset
        'just pass the reset command onto the set object
        m_Set.Reset()
    End Sub

    ''' <summary>
    ''' Resetting after every add means an enumeration in progress starts again from the first
    ''' layer.
    ''' </summary>
    Public Function Add(ByRef pLayer As ILayer) As Object
        'pass this function onto the set object
        m_Set.Add(pLayer)
        'reset the set object to guarantee that it is ready to be enumerated
        m_Set.Reset()
    End Function
End Class
