Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Xml
Imports COMCONTROL

''' <summary>
''' One window with a ComRibbon built from Ribbon.xml; what the ribbon reports shows in the status
''' line.
''' </summary>
Module MdlMain

    Private m_winMain As Window
    Private WithEvents m_rbnMain As ComRibbon
    Private m_txtStatus As TextBlock

    ''' <summary>
    ''' WPF needs its UI thread to be single-threaded apartment, so Main carries STAThread.
    ''' </summary>
    <STAThread>
    Sub Main()
        Dim appMain As New Application

        m_winMain = New Window With {.Title = "COMCONTROL example", .Width = 900, .Height = 320}
        ' ComRibbon keys its saved state by the first WindowInfomations entry. That entry is this
        ' assembly's name and the window's class name, which for a plain Window is "Window".
        COMLIBRARY.ComVal.WindowInfomations.Add(New COMLIBRARY.ComVal.STC_WINDOW_INFO With {
            .strAssenbly = GetType(MdlMain).Assembly.GetName.Name, .strClass = m_winMain.GetType.Name})

        m_rbnMain = New ComRibbon With {.IsQatUseable = True}
        Dim xdcRibbon As New XmlDocument
        ' A missing or malformed Ribbon.xml makes Load throw, and Main catches nothing, so the
        ' program ends before any window appears.
        xdcRibbon.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Ribbon.xml"))
        m_rbnMain.RibbonItem = New XmlDataProvider With {.Document = xdcRibbon}

        m_txtStatus = New TextBlock With {.Margin = New Thickness(4)}
        Dim pnlMain As New DockPanel
        ' The DockPanel's last child fills what is left, so the status line takes the space under
        ' the docked ribbon.
        DockPanel.SetDock(m_rbnMain, Dock.Top)
        pnlMain.Children.Add(m_rbnMain)
        pnlMain.Children.Add(m_txtStatus)
        m_winMain.Content = pnlMain

        ' Run blocks until m_winMain closes; the handlers below all run inside it.
        appMain.Run(m_winMain)
    End Sub

    Private Sub ShowStatus(ByVal p_strText As String)
        m_txtStatus.Text = p_strText
    End Sub

    ''' <summary>
    ''' The status is shown before the Select, so every click is reported, including the one that
    ''' closes the window.
    ''' </summary>
    Private Sub m_rbnMain_ButtonClicked(ByVal strId As String) Handles m_rbnMain.ButtonClicked
        ShowStatus("ButtonClicked: " & strId)
        Select Case strId
            Case ComRibbon.STR_RIBBON_BTN_CLOSE
                m_winMain.Close()
            Case "bWait"
                RunWaitDialog()
        End Select
    End Sub

    Private Sub m_rbnMain_ComboSelected(ByVal strId As String, ByVal strKey As String) Handles m_rbnMain.ComboSelected
        ShowStatus("ComboSelected: " & strId & " = " & strKey)
    End Sub

    Private Sub m_rbnMain_CheckBoxChecked(ByVal strId As String) Handles m_rbnMain.CheckBoxChecked
        ShowStatus("CheckBoxChecked: " & strId)
    End Sub

    Private Sub m_rbnMain_CheckBoxUnChecked(ByVal strId As String) Handles m_rbnMain.CheckBoxUnChecked
        ShowStatus("CheckBoxUnChecked: " & strId)
    End Sub

    Private Sub m_rbnMain_RadioButtonChecked(ByVal strId As String) Handles m_rbnMain.RadioButtonChecked
        ShowStatus("RadioButtonChecked: " & strId)
    End Sub

    Private Sub m_rbnMain_MEditPreviewKeyDown(ByVal strText As String) Handles m_rbnMain.MEditPreviewKeyDown
        ShowStatus("MEditPreviewKeyDown: " & strText)
    End Sub

    Private Sub m_rbnMain_Close() Handles m_rbnMain.Close
        ShowStatus("Close")
        m_winMain.Close()
    End Sub

    ''' <summary>
    ''' A short loop in a WaitDialog owned by the window; its cancel button stops the loop early.
    ''' </summary>
    Private Sub RunWaitDialog()
        ' At 100 ms a step, the full loop takes about 2 seconds of UI-thread time.
        Const INT_STEPS As Integer = 20
        Dim dlgWait As New WaitDialog With {.Owner = m_winMain}
        dlgWait.MainMessage = "Working"
        dlgWait.SetProgressMax = INT_STEPS
        dlgWait.Show()
        For intStep As Integer = 1 To INT_STEPS
            ' IsAborting is checked before each step, so a cancel takes effect at the next pass;
            ' steps already shown stay shown.
            If dlgWait.IsAborting Then Exit For
            dlgWait.SubMessage = "Step " & intStep
            ' For example, the third pass shows "3 / 20".
            dlgWait.ProgressMessage = intStep & " / " & INT_STEPS
            System.Threading.Thread.Sleep(100)
            dlgWait.PerformStep()
            dlgWait.Refresh()
        Next
        dlgWait.Close()
        ' IsAborting is read after Close to tell a cancelled run from a finished one.
        ShowStatus(If(dlgWait.IsAborting, "WaitDialog: cancelled", "WaitDialog: done"))
    End Sub

End Module
