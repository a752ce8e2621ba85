' Stand-in for ESRI.ArcGIS.esriSystem: declares the types and members that TilesOnLine uses.

Namespace ESRI.ArcGIS.esriSystem

    Public Structure tagRECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

    Public Enum esriDrawPhase
        esriDPGeography
    End Enum

    Public Interface IUID
        Property Value As Object
    End Interface

    Public Class UID
        Implements IUID
        Public Property Value As Object Implements IUID.Value
    End Class

    Public Interface IClone
        Function Clone() As IClone
        Function IsEqual(other As IClone) As Boolean
    End Interface

    Public Interface IName
        Function Open() As Object
    End Interface

    Public Interface ISet
        Sub Add(unk As Object)
        Function [Next]() As Object
        Sub Reset()
    End Interface

    ' Each object once, in the order added; Next gives Nothing after the last.
    Public Class SetClass
        Implements ISet
        Private ReadOnly m_Items As New List(Of Object)
        Private m_Next As Integer
        Public Sub Add(unk As Object) Implements ISet.Add
            If Not m_Items.Contains(unk) Then m_Items.Add(unk)
        End Sub
        Public Function [Next]() As Object Implements ISet.Next
            If m_Next >= m_Items.Count Then Return Nothing
            m_Next += 1
            Return m_Items(m_Next - 1)
        End Function
        Public Sub Reset() Implements ISet.Reset
            m_Next = 0
        End Sub
    End Class

    Public Interface IArray
        ReadOnly Property Count As Integer
        ReadOnly Property Element(Index As Integer) As Object
        Sub Add(unk As Object)
    End Interface

    Public Class Array
        Implements IArray
        Private ReadOnly m_Items As New List(Of Object)
        Public ReadOnly Property Count As Integer Implements IArray.Count
            Get
                Return m_Items.Count
            End Get
        End Property
        Public ReadOnly Property Element(Index As Integer) As Object Implements IArray.Element
            Get
                Return m_Items(Index)
            End Get
        End Property
        Public Sub Add(unk As Object) Implements IArray.Add
            m_Items.Add(unk)
        End Sub
    End Class

    Public Interface IPropertySet
        Sub SetProperty(Name As String, Value As Object)
    End Interface

    Public Class PropertySet
        Implements IPropertySet
        ''' <summary>
        ''' Throws in this stub; the ArcObjects PropertySet stores the value under the name.
        ''' </summary>
        Public Sub SetProperty(Name As String, Value As Object) Implements IPropertySet.SetProperty
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Interface ILongArray
        Sub Add(Element As Integer)
    End Interface

    Public Class LongArray
        Implements ILongArray
        ''' <summary>
        ''' Throws in this stub; the ArcObjects LongArray appends the number to its end.
        ''' </summary>
        Public Sub Add(Element As Integer) Implements ILongArray.Add
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Interface IStepProgressor
        Property Position As Integer
        Sub Hide()
    End Interface

    Public Interface IStatisticsResults
        ReadOnly Property Minimum As Double
        ReadOnly Property Maximum As Double
    End Interface

    Public Interface ITrackCancel
    End Interface

End Namespace
