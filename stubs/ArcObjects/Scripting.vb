' Stand-in for Scripting: declares the types and members that TilesOnLine uses.

Namespace Scripting

    ''' <summary>
    ''' Each member throws here; Scripting's FileSystemObject does the work.
    ''' </summary>
    Public Class FileSystemObject
        Public Function GetParentFolderName(Path As String) As String
            Throw New NotImplementedException()
        End Function
        Public Function GetFileName(Path As String) As String
            Throw New NotImplementedException()
        End Function
        Public Function FileExists(FileSpec As String) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function FolderExists(FolderSpec As String) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Sub DeleteFile(FileSpec As String, Optional Force As Boolean = False)
            Throw New NotImplementedException()
        End Sub
    End Class

End Namespace
