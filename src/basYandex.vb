' Shifts tile numbers by half the 2^Level grid; Level 2 turns X 0 into 2 and Y 0 into 1.
Option Strict Off
Option Explicit On
Module basYandex
    Public Function GetYandexXFromScanex(ByVal NmX As Integer, ByRef Level As Short) As Integer
        GetYandexXFromScanex = NmX + (2 ^ Level) / 2
    End Function

    Public Function GetYandexYFromScanex(ByVal NmY As Integer, ByRef Level As Short) As Integer
        GetYandexYFromScanex = ((2 ^ Level) / 2 - NmY) - 1
    End Function

End Module
