' Encodes a tile's X and Y indices as a quadkey: one digit from 0 to 3 per level, interleaving
' their bits.
Imports Microsoft.VisualBasic
Imports System
Imports System.math

Module basVE
    Private Const c_sModuleFileName As String = "basVE.bas"


    Public Function getVETileQuadKey(ByRef tileX As Integer, ByRef tileY As Integer, ByRef Level As Integer) As String
        Dim iLevel As Integer
        Dim iByteSumm As Long
        Dim iDigit As Integer
        Dim sQuadKey As String

        On Error GoTo ErrorHandler

        sQuadKey = ""
        ' From bit Level−1 down, a tileX bit adds 1 and a tileY bit adds 2: tileX 3, tileY 5,
        ' Level 3 gives "213"; Level 0 gives an empty string.
        For iLevel = Level To 1 Step -1
            iDigit = 0
            iByteSumm = 2 ^ (iLevel - 1)

            If ((tileX And iByteSumm) / iByteSumm) <> 0 Then
                iDigit = iDigit + 1
            End If

            If ((tileY And iByteSumm) / iByteSumm) <> 0 Then
                iDigit = iDigit + 2
            End If


            sQuadKey = sQuadKey + Microsoft.VisualBasic.Trim(CStr(iDigit))
        Next

        getVETileQuadKey = sQuadKey

        Exit Function

ErrorHandler:
        GeneralError(c_sModuleFileName, "getVETileQuadKey", Err.GetException, Err.GetException.StackTrace)
    End Function

End Module
