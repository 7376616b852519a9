' Stand-in for the vendor's ribbon control: the combo item of Infragistics.Windows.Editors, written
' from ComRibbon's calls.
Namespace Editors

    ''' <summary>
    ''' One combo item: the value it stands for and the text shown.
    ''' </summary>
    Public Class ComboBoxDataItem
        Public Property Value As Object
        Public Property DisplayText As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal p_objValue As Object, ByVal p_strDisplayText As String)
            Me.Value = p_objValue
            Me.DisplayText = p_strDisplayText
        End Sub
    End Class

End Namespace
