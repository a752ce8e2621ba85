' Stand-in for ESRI.ArcGIS.ADF.CATIDs: the component category in which ArcMap looks for its commands.
' Register puts a COM class's key into the category, Unregister takes it out.
Imports Microsoft.Win32

Namespace ESRI.ArcGIS.ADF.CATIDs

    Public NotInheritable Class MxCommands
        Private Const CategoryKey As String = "\Implemented Categories\ESRI Mx Commands"

        Public Shared Sub Register(regKey As String)
            Registry.SetValue(regKey & CategoryKey, "", "")
        End Sub

        Public Shared Sub Unregister(regKey As String)
            Dim sub1 As String = regKey.Substring(regKey.IndexOf("\") + 1) & CategoryKey
            Registry.ClassesRoot.DeleteSubKey(sub1, False)
        End Sub
    End Class

End Namespace
