' Bundles one file path with an integer X and Y pair and a clsMyType.TLRB value, so they can be
' passed around as a single object. It is filled either all at once through the four-argument
' constructor or piece by piece through the parameterless constructor and the property setters.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI


Public Class UploadElement

    Dim m_FileFullName As String
    Dim m_X As Integer
    Dim m_Y As Integer
    Dim m_Rect As clsMyType.TLRB

    Public Sub New(ByVal FileFullName As String, ByVal X As Integer, ByVal Y As Integer, ByVal Rect As clsMyType.TLRB)
        m_FileFullName = FileFullName
        m_X = X
        m_Y = Y
        m_Rect = Rect
    End Sub

    ''' <summary>
    ''' Leaves FileName as Nothing, X and Y at zero and Rect at its type's default until the setters
    ''' are called.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Reads and writes the same field that the constructor's FileFullName argument fills, without
    ''' checking the path.
    ''' </summary>
    Public Property FileName() As String
        Get
            Return m_FileFullName
        End Get
        Set(value As String)
            m_FileFullName = value
        End Set
    End Property

    Public Property X() As Integer
        Get
            Return m_X
        End Get
        Set(value As Integer)
            m_X = value
        End Set
    End Property

    Public Property Y() As Integer
        Get
            Return m_Y
        End Get
        Set(value As Integer)
            m_Y = value
        End Set
    End Property

    Public Property Rect() As clsMyType.TLRB
        Get
            Return m_Rect
        End Get
        Set(value As clsMyType.TLRB)
            m_Rect = value
        End Set
    End Property
End Class
