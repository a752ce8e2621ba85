Module basGeneral

    ''' <summary>
    ''' Tells the user which module and procedure failed and why. The routines call it from their
    ''' error handlers instead of throwing.
    ''' </summary>
    Public Sub GeneralError(ByVal sModule As String, ByVal sProc As String, ByVal ex As Exception, ByVal sStack As String)
        Dim sMsg As String = "Module: " & sModule & vbCrLf & "Procedure: " & sProc
        If Not ex Is Nothing Then sMsg = sMsg & vbCrLf & "Error: " & ex.Message
        If sStack <> "" Then sMsg = sMsg & vbCrLf & vbCrLf & sStack
        MsgBox(sMsg, MsgBoxStyle.Critical, "TilesOnLine error")
    End Sub

End Module
