''' <summary>
''' Numeric codes for map sources: the hundreds digit picks the family, the tens digit the layer
''' kind, and the ones digit a variant.
''' </summary>
Public Class clsEnumMapType
    Public Enum enMapType As Integer
        CorrectVersion = 0
        GMap = 100
        GMapChina = 101
        GSat = 110
        GSatChina = 111
        GSatKorea = 112
        GTerr = 120
        GTerrChina = 121
        GLabel = 130
        GLabelChina = 131
        YMap = 210
        YSat = 220
        YHybrid = 230

    End Enum
End Class
