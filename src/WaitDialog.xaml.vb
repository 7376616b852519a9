Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Public Class WaitDialog : Inherits Window

    Public Enum MessageState
        Disable = 0
        OnlyMain = 1
        DisableSub = 3
        DisableProg = 5
        Enable = 7
    End Enum
    Public Enum ProgressState
        Disable = 0
        Enable = 1
        Indeterminate = 2
    End Enum
    ''' <summary>
    ''' 연산의 진행을 중지할 것인지 확인합니다.
    ''' </summary>
    Private m_blnAborting As Boolean = False

    ''' <summary>
    ''' 연산의 진행상황을 보여주는 대화상자가 화면에 보여진 상태인지 확인합니다.
    ''' </summary>
    ''' <remarks>만약 필요한 경우 Through 연산을 실행하는 및 스레드를 사용하려할때 주로 사용됩니다.</remarks>
    Private m_blnShowing As Boolean = False

    ''' <summary>
    ''' ProgressBarr의 Value를 증가시킬 Step의 값을 정의합니다.
    ''' </summary>
    Private m_intPrgStep As Integer = 1

    Private m_bgw As System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' 연산의 진행을 종료하고자 요청되었음을 알림.
    ''' </summary>
    Public Event ProgressAbort As System.ComponentModel.CancelEventHandler

    ''' <summary>
    ''' 기존 연산 진행 중 Owner창을 Enable시키고 이 창만 Blocking 되었던 환경에서 Owner창도 전체 Bloking하여 제어하기 위함입니다.
    ''' </summary>
    ''' <remarks>필요한 경우 설정</remarks>
    Public Property OwnerIsEnabledAutoOperation As Boolean = True

    ''' <summary>
    ''' 포아그라운드 작업인지 여부를 가져오거나 설정합니다. False인 경우 무조건 호출후에 바로 프로그램 실행을 리턴하고 다이어로그는 사라지게 됩니다.
    ''' </summary>
    ''' <remarks>Default는 False입니다.</remarks>
    Public Property IsThreadRunning As Boolean = False

    Private m_blnCanUseClose As Boolean = False

    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        MyBase.OnSourceInitialized(e)
        ' Reassigning runs the setter again now that the window handle exists, so a value set
        ' before showing takes effect on the X button.
        IsCloseButtonEnable = IsCloseButtonEnable
    End Sub

    ''' <summary>
    ''' This hides Window.ShowDialog; it only returns False and never shows the window.
    ''' </summary>
    Public Shadows Function ShowDialog() As Boolean?
        Return False
    End Function

    ''' <summary>
    ''' 메세지가 출력될 Control인 TextBlock의 visibility가 변화하는 곳입니다.
    ''' </summary>
    ''' <remarks> 
    ''' 없음 / 메세지출력 / 서브메세지출력 / 프로그레스출력 / 메세지 및 프로그레스 출력 / 서브메세지 및 프로그레스출력 / 세계지 및 서브메세지출력 / 세계지 및 서브메세지 및 프로그레스 출력
    ''' </remarks>
    Public Shadows Sub Show()
        'ShowDialog에서 Show로 변경됨.
        If Not Me.UseCancelButton Then
            Me.btnCancel.Visibility = Windows.Visibility.Hidden
        End If

        ' Hidden keeps each block's space, so the SizeToContent height stays the same in every
        ' mode. Values not listed leave the current visibility unchanged.
        Select Case MessageType
            Case MessageState.Enable
                Me.txtMainMsg.Visibility = Windows.Visibility.Visible
                Me.txtSubMsg.Visibility = Windows.Visibility.Visible
                Me.txtProgress.Visibility = Windows.Visibility.Visible
            Case MessageState.DisableProg
                Me.txtMainMsg.Visibility = Windows.Visibility.Visible
                Me.txtSubMsg.Visibility = Windows.Visibility.Visible
                Me.txtProgress.Visibility = Windows.Visibility.Hidden
            Case MessageState.DisableSub
                Me.txtMainMsg.Visibility = Windows.Visibility.Visible
                Me.txtSubMsg.Visibility = Windows.Visibility.Hidden
                Me.txtProgress.Visibility = Windows.Visibility.Visible
            Case MessageState.OnlyMain
                Me.txtMainMsg.Visibility = Windows.Visibility.Visible
                Me.txtSubMsg.Visibility = Windows.Visibility.Hidden
                Me.txtProgress.Visibility = Windows.Visibility.Hidden
            Case MessageState.Disable
                Me.txtMainMsg.Visibility = Windows.Visibility.Hidden
                Me.txtSubMsg.Visibility = Windows.Visibility.Hidden
                Me.txtProgress.Visibility = Windows.Visibility.Hidden
        End Select

        Select Case ProgressType
            Case ProgressState.Enable
                Me.prgMeter.Visibility = Windows.Visibility.Visible
                Me.prgMeter.IsIndeterminate = False
            Case ProgressState.Indeterminate
                Me.prgMeter.Visibility = Windows.Visibility.Visible
                Me.prgMeter.IsIndeterminate = True
            Case ProgressState.Disable
                Me.prgMeter.Visibility = Windows.Visibility.Hidden
                Me.prgMeter.IsIndeterminate = False
        End Select

        ' The owner is disabled before the window appears, so it cannot take input while the work
        ' runs.
        If Me.OwnerIsEnabledAutoOperation Then
            COMLIBRARY.ComFunc.SetEnableWindow(Owner, False)
        End If

        MyBase.Show()
        ' Cleared on every Show, so a cancel from an earlier run does not carry over.
        Me.m_blnAborting = False
        Me.m_blnShowing = True
    End Sub

    ''' <summary>
    ''' This hides Window.Close by signature; a call through a Window-typed reference skips this
    ''' method and leaves the owner disabled.
    ''' </summary>
    Public Overloads Sub Close()
        Me.m_blnShowing = False
        ' The owner is re-enabled before the base close, so the Closed handler activates an
        ' enabled window.
        If Me.OwnerIsEnabledAutoOperation Then
            COMLIBRARY.ComFunc.SetEnableWindow(Owner, True)
        End If
        MyBase.Close()
    End Sub

    ''' <summary>
    ''' 이벤트를 통해 중단요청이 성공했는지 확인합니다.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        Dim myArgs As New System.ComponentModel.CancelEventArgs
        ' A handler sets Cancel to True to veto the request; only when none does is IsAborting
        ' set.
        RaiseEvent ProgressAbort(Me, myArgs)
        If Not myArgs.Cancel Then
            Call Abort()
        End If
    End Sub

    ''' <summary>
    ''' This only raises a flag; the running work must poll IsAborting and stop itself.
    ''' </summary>
    Private Sub Abort()
        Me.m_blnAborting = True
    End Sub

    Public ReadOnly Property IsAborting() As Boolean
        Get
            Return Me.m_blnAborting
        End Get
    End Property

    ''' <summary>
    ''' WaitDialog에 설정된 Close버튼가능 여부에 따라 X버튼이 활성화/비활성화 설정되도록 프로그램 합니다.
    ''' </summary>
    ''' <remarks>Default값은 False입니다.</remarks>
    Public Property IsCloseButtonEnable() As Boolean
        Get
            Return m_blnCanUseClose
        End Get
        Set(value As Boolean)
            m_blnCanUseClose = value

            COMLIBRARY.ComFunc.SetWindowCloseEnabled(Me, m_blnCanUseClose)
        End Set
    End Property

    Public Sub Refresh()
        ' Pumps only when IsThreadRunning is False, that is, when the caller's work holds the UI
        ' thread and nothing else would paint.
        If Not Me.IsThreadRunning Then
            Dim frame As New System.Windows.Threading.DispatcherFrame()
            ' The callback runs at Background priority, after pending render and input work, and
            ' its clearing of Continue ends the nested frame.
            Dim dispatcherOperation = System.Windows.Threading.Dispatcher.CurrentDispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, New System.Windows.Threading.DispatcherOperationCallback(Function(f As Object)
                                                                                                                                                                                                                         DirectCast(f, System.Windows.Threading.DispatcherFrame).Continue = False
                                                                                                                                                                                                                         Return Nothing
                                                                                                                                                                                                                     End Function), frame)
            System.Windows.Threading.Dispatcher.PushFrame(frame)
            ' If the frame ended another way, such as dispatcher shutdown, the pending callback is
            ' removed so it cannot act on a dead frame.
            If dispatcherOperation.Status <> Windows.Threading.DispatcherOperationStatus.Completed Then
                dispatcherOperation.Abort()
            End If
        End If
    End Sub

#Region "Property"
    ''' <summary>
    ''' 취소 버튼을 사용 가능여부 설정
    ''' </summary>
    Public Property IsCancelButtonEnabled() As Boolean
        Get
            Return btnCancel.IsEnabled
        End Get
        Set(ByVal value As Boolean)
            ' Disabling keeps the button visible; UseCancelButton controls whether it is shown at
            ' all.
            btnCancel.IsEnabled = value
        End Set
    End Property

    Private _useCancelButton As Boolean = True

    ''' <summary>
    ''' 취소 버튼 보여질지 말지 결정한다
    ''' </summary>
    ''' <remarks>Default는 True</remarks>
    Public Property UseCancelButton As Boolean
        Get
            Return _useCancelButton
        End Get
        Set(value As Boolean)
            _useCancelButton = value
            If Not _useCancelButton Then
                Me.btnCancel.Visibility = Windows.Visibility.Hidden
            Else
                Me.btnCancel.Visibility = Windows.Visibility.Visible
            End If
        End Set
    End Property

    ''' <summary>
    ''' MessageType ProgressType 설정되어있는지 확인 
    ''' </summary>
    ''' <remarks>Settting된 사항은 Message로 출력</remarks>
    Public Property MessageType() As MessageState = MessageState.Enable

    ''' <summary>
    ''' ProgressType 설정되어있는지 확인 
    ''' </summary>
    ''' <remarks>Settting된 사항은 Message로 출력</remarks>
    Public Property ProgressType() As ProgressState = ProgressState.Enable


    ''' <summary>
    ''' MainMessage 설정 및 확인
    ''' </summary>
    Public Property MainMessage() As String
        Get
            Return Me.txtMainMsg.Text
        End Get
        Set(ByVal value As String)
            ' Each setter calls Refresh so the change paints even while the caller blocks the UI
            ' thread.
            Me.txtMainMsg.Text = value
            Me.Refresh()
        End Set
    End Property


    ''' <summary>
    ''' SubMessage 설정 및 확인
    ''' </summary>
    Public Property SubMessage() As String
        Get
            Return txtSubMsg.Text
        End Get
        Set(ByVal value As String)
            txtSubMsg.Text = value
            Me.Refresh()
        End Set
    End Property

    ''' <summary>
    ''' ProgressMessage 설정 및 확인
    ''' </summary>
    Public Property ProgressMessage() As String
        Get
            Return Me.txtProgress.Text
        End Get
        Set(ByVal value As String)
            Me.txtProgress.Text = value
            Me.Refresh()
        End Set
    End Property

    ''' <summary>
    ''' WidnowTitle 설정 및 확인
    ''' </summary>
    Public Property WidnowTitle() As String
        Get
            Return Me.Title
        End Get
        Set(ByVal value As String)
            Me.Title = value
            Me.Refresh()
        End Set
    End Property

    ''' <summary>
    ''' 프로그래스바 값 할당 및 변경
    ''' </summary>
    Public Property SetProgressValue() As Double
        Get
            Return Me.prgMeter.Value
        End Get
        Set(ByVal value As Double)
            Me.prgMeter.Value = value
            Me.Refresh()
        End Set
    End Property

    ''' <summary>
    ''' 프로그래스바에서 표시해성 할 Maximum Value 전체 수량 설정
    ''' </summary>
    Public Property SetProgressMax() As Double
        Get
            Return prgMeter.Maximum
        End Get
        Set(ByVal value As Double)
            prgMeter.Maximum = value
            Me.Refresh()
        End Set
    End Property

    ''' <summary>
    ''' 프로그래스바에서 표시해성 할 Minimum Value 수량 설정
    ''' </summary>
    Public Property SetProgressMin() As Double
        Get
            Return prgMeter.Minimum
        End Get
        Set(ByVal value As Double)
            prgMeter.Minimum = value
            Me.Refresh()
        End Set
    End Property

    ''' <summary>
    ''' 프로그래스바에서 Minimum으로부터 Maximum의 Value까지 증가에 있어서 한번 증가시에 증가시키는 양
    ''' </summary>
    Public WriteOnly Property SetProgressStep() As Integer
        Set(ByVal value As Integer)
            ' Default is 1; zero makes PerformStep leave the bar unchanged and a negative value
            ' moves it backwards.
            Me.m_intPrgStep = value
            Me.Refresh()
        End Set
    End Property

#End Region

    Public Sub New()

        ' 이 호출은 디자이너에 필요합니다.
        InitializeComponent()

    End Sub


    Public Sub PerformStep()
        ' ProgressBar clamps Value to Minimum..Maximum. With Minimum 0, Maximum 10 and step 3, the
        ' fourth call gives 12, which is clamped to 10.
        Me.prgMeter.Value += Me.m_intPrgStep
        Me.Refresh()
    End Sub


    Private Sub WaitDialog_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If Me.Owner IsNot Nothing Then
            ' Brings the owner back to the front once this window is gone, so focus returns to it.
            Me.Owner.Activate()

        End If
    End Sub

    ''' <summary>
    ''' 중지 버튼을 제외한 다른 컨트롤은 모든 키 효과 없음, 버튼은 엔터가 취소와 같이 반응
    ''' </summary>
    Public Sub KeyCursor(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        ' The style attaches this to every Button in the window; swallowing the arrow keys keeps
        ' focus on the cancel button.
        Select Case e.Key
            Case Key.Up, Key.Down, Key.Left, Key.Right
                e.Handled = True
        End Select
    End Sub
End Class
