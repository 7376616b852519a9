Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Media

Namespace ComFunc

    Public Module MdlControl

        Private Const SC_CLOSE As Integer = &HF060
        Private Const MF_BYCOMMAND As Integer = &H0
        Private Const MF_GRAYED As Integer = &H1

        <DllImport("user32.dll")>
        Private Function GetSystemMenu(ByVal hWnd As IntPtr, ByVal bRevert As Boolean) As IntPtr
        End Function

        <DllImport("user32.dll")>
        Private Function EnableMenuItem(ByVal hMenu As IntPtr, ByVal uIDEnableItem As Integer, ByVal uEnable As Integer) As Integer
        End Function

        ''' <summary>
        ''' Walks up from the child to the first ancestor of type T; Nothing if there is none.
        ''' </summary>
        Public Function GetParentByChildObject(Of T As DependencyObject)(ByVal p_objChild As DependencyObject) As T
            Dim objNow As DependencyObject = p_objChild
            Do While objNow IsNot Nothing
                Dim objParent As DependencyObject = Nothing
                If TypeOf objNow Is Visual Then
                    objParent = VisualTreeHelper.GetParent(objNow)
                End If
                If objParent Is Nothing Then
                    objParent = LogicalTreeHelper.GetParent(objNow)
                End If
                objNow = objParent
                If TypeOf objNow Is T Then
                    Return CType(objNow, T)
                End If
            Loop
            Return Nothing
        End Function

        ''' <summary>
        ''' Enables or disables the whole window for input. Nothing does nothing.
        ''' </summary>
        Public Sub SetEnableWindow(ByVal p_winTarget As Window, ByVal p_blnEnabled As Boolean)
            If p_winTarget Is Nothing Then Return
            p_winTarget.IsEnabled = p_blnEnabled
        End Sub

        ''' <summary>
        ''' Enables or greys the close (X) button through the window handle; without a handle yet it
        ''' does nothing.
        ''' </summary>
        Public Sub SetWindowCloseEnabled(ByVal p_winTarget As Window, ByVal p_blnEnabled As Boolean)
            Dim hWnd As IntPtr = New WindowInteropHelper(p_winTarget).Handle
            If hWnd = IntPtr.Zero Then Return
            EnableMenuItem(GetSystemMenu(hWnd, False), SC_CLOSE, MF_BYCOMMAND Or If(p_blnEnabled, 0, MF_GRAYED))
        End Sub

    End Module

End Namespace
