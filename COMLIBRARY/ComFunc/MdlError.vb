Imports System.Windows

Namespace ComFunc

    Public Module MdlError

        ''' <summary>
        ''' Shows the exception's message in a message box, after p_strMsg when there is one.
        ''' </summary>
        Public Sub ShowErrorMessage(ByVal p_ex As Exception, ByVal p_strTitle As String, ByVal p_strMsg As String)
            Dim strText As String = p_ex.Message
            If Not String.IsNullOrEmpty(p_strMsg) Then
                strText = p_strMsg & vbCrLf & strText
            End If
            MessageBox.Show(strText, p_strTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Sub

    End Module

End Namespace
