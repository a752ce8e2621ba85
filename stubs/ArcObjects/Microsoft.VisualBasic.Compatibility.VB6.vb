' Stand-in for Microsoft.VisualBasic.Compatibility.VB6: declares the types and members that TilesOnLine uses.

Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support
        ''' <summary>Formats as Visual Basic's Format does (VB6's reading of MM after HH as minutes is not kept).</summary>
        Public Function Format(Expression As Object, Optional Style As String = "") As String
            Return Strings.Format(Expression, Style)
        End Function
        Public Sub SetItemData(c As System.Windows.Forms.Control, Index As Integer, ItemData As Integer)
            Throw New NotImplementedException()
        End Sub
        Public Function GetItemData(c As System.Windows.Forms.Control, Index As Integer) As Integer
            Throw New NotImplementedException()
        End Function
    End Module

End Namespace
