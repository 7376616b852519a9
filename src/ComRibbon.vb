' Builds a ribbon at run time from an XML definition and lets callers reach its parts by string
' id. Assigning RibbonItem checks the document, creates the application menu, then walks ribbon,
' tab, group, item and sub-item elements. Each element becomes an STC_ITEM that CreateOneControl
' appends to the newest tab, group or group item, so elements must be processed in document order.
' GetControl searches the tool registry, then tabs, groups and panels, and leaves the matched
' panel's index in m_intIndexInGroup for SelectedRadioToolById. Clicks, checks and selections are
' re-raised as id-based events. On Loaded the quick access toolbar and the minimized state are
' restored from config files keyed by the first registered window, and they are saved again when
' that window closes.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Infragistics.Windows.Ribbon
Imports Infragistics.Windows.Editors
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports COMLIBRARY.ComFunc.MdlControl
Imports System.Windows.Media.Imaging
Imports System.Windows.Media
Imports COMLIBRARY.ComFunc
Imports System.Xml

Partial Public Class ComRibbon
    Inherits XamRibbon

    ''' <summary>
    ''' Carries one ribbon element from a loader to CreateOneControl. A default instance has enmKind
    ''' TabItem (zero) and Nothing strings, and GetXMLInSTCItem relies on that. An item whose kind
    ''' is still TabItem after its attributes are read takes its kind from the first letter of its
    ''' id.
    ''' </summary>
    Public Structure STC_ITEM
        Public enmKind As ENM_KIND
        Public strId As String
        Public strCaption As String
        Public strImage As String
        Public strHelp As String
        Public strKeyTip As String

        ''' <summary>
        ''' Builds an item from explicit values. An empty image later gives the default image in
        ''' GetImageSource, and an empty help text means no tooltip is created.
        ''' </summary>
        Public Sub New(ByVal p_enmKind As ENM_KIND, _
                      ByVal p_strId As String, _
                      ByVal p_strCaption As String, _
                      Optional ByVal p_strImage As String = "", _
                      Optional ByVal p_strHelp As String = "", _
                      Optional ByVal p_strKeyTip As String = "")
            Me.enmKind = p_enmKind
            Me.strId = p_strId
            Me.strCaption = p_strCaption
            Me.strImage = p_strImage
            Me.strHelp = p_strHelp
            Me.strKeyTip = p_strKeyTip

        End Sub

        ''' <summary>
        ''' Copies one RIBBON record. TOOL becomes the tooltip text, and KIND's number is cast to
        ''' ENM_KIND without a range check. Any exception is swallowed, which keeps the fields
        ''' assigned before it and leaves the rest at their defaults. strKeyTip is never set by this
        ''' overload.
        ''' </summary>
        Public Sub New(ByVal p_recRibbon As COMLIBRARY.RIBBON)
            Try
                With p_recRibbon
                    Me.enmKind = CType(.KIND.Value, ENM_KIND)
                    Me.strId = .ID
                    Me.strCaption = .CAPTION
                    Me.strImage = .IMAGE
                    Me.strHelp = .TOOL
                End With
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Reads the reader's current row, so the caller must already have advanced it with Read.
        ''' Columns KIND, ID, CAPTION, IMAGE and TOOL are expected. A failure on any column is
        ''' swallowed and keeps only the fields copied before it.
        ''' </summary>
        Public Sub New(ByVal p_rdrRibbon As SqlDataReader)
            Try
                Me.enmKind = CType(p_rdrRibbon("KIND"), ENM_KIND)
                Me.strId = p_rdrRibbon("ID")
                Me.strCaption = p_rdrRibbon("CAPTION")
                Me.strImage = p_rdrRibbon("IMAGE")
                Me.strHelp = p_rdrRibbon("TOOL")
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Works like the RIBBON overload, except that p_blnSetValue chooses the source of the id:
        ''' True takes VALUE and False takes ID.
        ''' </summary>
        Public Sub New(ByVal p_recRibbon As COMLIBRARY.RIBBONITEM, ByVal p_blnSetValue As Boolean)
            Try
                With p_recRibbon
                    Me.enmKind = CType(.KIND.Value, ENM_KIND)
                    If p_blnSetValue Then
                        Me.strId = .VALUE
                    Else
                        Me.strId = .ID
                    End If
                    Me.strCaption = .CAPTION
                    Me.strImage = .IMAGE
                    Me.strHelp = .TOOL
                End With
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Reader form of the VALUE/ID choice: True puts the VALUE column into strId and False the
        ''' ID column. The other columns and the error handling match the single-argument reader
        ''' overload.
        ''' </summary>
        Public Sub New(ByVal p_rdrRibbon As SqlDataReader, ByVal p_blnSetValue As Boolean)
            Try
                Me.enmKind = CType(p_rdrRibbon("KIND"), ENM_KIND)
                If p_blnSetValue Then
                    Me.strId = p_rdrRibbon("VALUE")
                Else
                    Me.strId = p_rdrRibbon("ID")
                End If
                Me.strCaption = p_rdrRibbon("CAPTION")
                Me.strImage = p_rdrRibbon("IMAGE")
                Me.strHelp = p_rdrRibbon("TOOL")
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Reads lowercase attributes id, caption, image and help, whereas GetXMLInSTCItem reads
        ''' uppercase ones. The element name picks the kind. A name outside the Select, such as
        ''' ribbon, leaves enmKind at TabItem. ReadAttribute turns a missing attribute into an empty
        ''' string rather than Nothing.
        ''' </summary>
        Public Sub New(ByVal emtItem As XmlElement)
            Try
                Dim ReadAttribute = _
                Function(ByVal strTag As String) As String
                    Dim strRetValue As String = String.Empty

                    'タグ取得
                    Dim attr As XmlAttribute = emtItem.Attributes(strTag)
                    If attr IsNot Nothing Then
                        strRetValue = attr.Value
                    End If

                    Return strRetValue
                End Function


                Select Case emtItem.Name
                    Case "tab"
                        Me.enmKind = ENM_KIND.TabItem
                    Case "group"
                        Me.enmKind = ENM_KIND.Group
                    Case "button"
                        Me.enmKind = ENM_KIND.Button
                    Case "combo"
                        Me.enmKind = ENM_KIND.ComboBox
                    Case "menu"            '追加
                        Me.enmKind = ENM_KIND.MenuTool
                    Case "item"
                        Me.enmKind = ENM_KIND.ComboItem
                    Case "radio"
                        Me.enmKind = ENM_KIND.RadioButtonTool
                    Case "check"
                        Me.enmKind = ENM_KIND.CheckBox
                    Case "TextEditor"
                        Me.enmKind = ENM_KIND.TextEditorTool
                End Select
                Me.strId = ReadAttribute("id")
                Me.strCaption = ReadAttribute("caption")
                Me.strImage = ReadAttribute("image")
                Me.strHelp = ReadAttribute("help")

            Catch ex As Exception

            End Try
        End Sub


    End Structure

#Region "event"

    ''' <summary>
    ''' Every event reports the sender by string id: a ButtonTool, CheckBoxTool or RadioButtonTool
    ''' passes its Id, and a plain RadioButton passes its Name. An empty string is passed when the
    ''' sender has no id.
    ''' </summary>
    Public Event Close()
    Public Event RightButtonDown()
    Public Event ButtonClicked(ByVal strId As String)
    ''' <summary>
    ''' strKey is the selected value as text. For items built from the definition or through
    ''' SetComboItem, this is the item's key or id, not its displayed caption.
    ''' </summary>
    Public Event ComboSelected(ByVal strId As String, ByVal strKey As String)
    Public Event CheckBoxChecked(ByVal strId As String)
    Public Event CheckBoxUnChecked(ByVal strId As String)
    Public Event RadioButtonChecked(ByVal strId As String)
    ''' <summary>
    ''' Raised from any TextEditorTool when Enter is pressed, with the trimmed text. The tool's id
    ''' is not passed, so handlers cannot tell editors apart.
    ''' </summary>
    Public Event MEditPreviewKeyDown(ByVal strText As String)

#End Region

#Region "Enum"

    ''' <summary>
    ''' These numbers are what KIND attributes and database columns hold. GroupVerticalBtn (11) and
    ''' GroupVerticalCtl (21) matter only on group elements, where they pick the layout through
    ''' SetGrpDispMode before the item is stored as Group. MenuItem is forced onto every child of a
    ''' MenuTool, whatever its attributes say.
    ''' </summary>
    Public Enum ENM_KIND
        TabItem = 0
        Group = 1
        Button = 2
        MenuTool = 3
        MenuItem = 4
        ComboBox = 5
        ComboItem = 6
        RadioButtonTool = 7
        RadioButtonItem = 8
        CheckBox = 9
        RadioButton = 17
        GroupVerticalBtn = 11
        GroupVerticalCtl = 21
        TextEditorTool = 22
    End Enum

    ''' <summary>
    ''' Uses the same numbers as the group layout values of ENM_KIND: 1 matches Group, 11 matches
    ''' GroupVerticalBtn and 21 matches GroupVerticalCtl.
    ''' </summary>
    Public Enum ENM_GRP_KIND
        Nomal = 1
        BtnVertical = 11
        CtlVertical = 21
    End Enum

#End Region

#Region "定数"

    ''' <summary>
    ''' CreateRibbonControl compares bHelp and bClose with XML element names and gives those items
    ''' the fixed key tips H and E. SetKeyTip skips both letters in its single-letter range.
    ''' bAppClose is the id of the application-menu close button. bAppHelp is the button id that
    ''' opens the help file.
    ''' </summary>
    Public Const STR_RIBBON_BTN_HELP As String = "bHelp"
    Public Const STR_RIBBON_BTN_CLOSE As String = "bClose"
    Public Const STR_RIBBON_BTN_HELP_APP As String = "bAppHelp"
    Public Const STR_RIBBON_BTN_CLOSE_APP As String = "bAppClose"
    ''' <summary>
    ''' File name combined with the executing assembly's folder when the bAppHelp button is clicked.
    ''' </summary>
    Private Const STR_HELP_FILE_GARREVAN As String = "ヘルプマニュアル.pdf"

#End Region

#Region "変数"

    ''' <summary>
    ''' Layout of the group currently being filled, set by SetGrpDispMode. It carries over from a
    ''' group to all of that group's items and decides whether a tool goes straight into the group
    ''' or into the ToolVerticalWrapPanel at Items(0).
    ''' </summary>
    Private m_enmGrpDisp As ENM_KIND
    ''' <summary>
    ''' Base folder that GetImageSource combines with image names; it is filled once in the
    ''' constructor.
    ''' </summary>
    Private m_strImagePath As String
    ''' <summary>
    ''' Ribbon definition taken from the provider's Document. CreateRibbonControl expects it to have
    ''' a single root element named ribbon.
    ''' </summary>
    Private m_xdcData As Xml.XmlDocument
    ''' <summary>
    ''' Error lines that AddItem collects during one build. The RibbonItem setter creates it anew
    ''' before each build, and ShowRibbonCreateError joins it, so it must exist before either runs.
    ''' </summary>
    Private m_lstErr As List(Of String)
    ''' <summary>
    ''' Last exception recorded by lookups and builders in place of rethrowing it. AddItem reads its
    ''' Message after CreateOneControl returns False, and every False path in CreateOneControl sets
    ''' it first. Lookups overwrite it too, so it only describes the call that set it most recently.
    ''' </summary>
    Private m_expNow As Exception
    Private m_blnQatUseable As Boolean = False
    ''' <summary>
    ''' Index stored by GetControlInPanel on its last match: the position among the group's items,
    ''' or, for a match inside a ToolVerticalWrapPanel, the position among that panel's children.
    ''' SelectedRadioToolById reads it straight after its own GetControl call.
    ''' </summary>
    Private m_intIndexInGroup As Integer
    ''' <summary>
    ''' Config key for the QAT and minimized settings, built as assembly.class from the first
    ''' WindowInfomations entry. It stays an empty string when that list is empty, so every such
    ''' host shares the same key.
    ''' </summary>
    Private m_strAsm As String = ""

#End Region

#Region "プロパティ"

    ''' <summary>
    ''' Changes only the image of the ApplicationMenu that exists at the time of the call.
    ''' SetAppMenu, which runs inside the RibbonItem setter, installs a new menu without an image,
    ''' so an icon set before RibbonItem is lost. A missing file gives the default image, and errors
    ''' are swallowed.
    ''' </summary>
    Public WriteOnly Property AppIcon() As String
        Set(ByVal value As String)
            Try
                Me.ApplicationMenu.Image = GetImageSource(value)
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Each assignment builds the ribbon from the provider's Document. HasError and the error list
    ''' are reset first because AddItem writes to them during the build. Existing tabs are not
    ''' cleared, so a second assignment adds to the current ribbon, and ids that repeat are reported
    ''' as already used. On failure the collected lines appear in one box, after any message
    ''' CreateRibbonControl showed itself.
    ''' </summary>
    Public WriteOnly Property RibbonItem() As XmlDataProvider
        Set(ByVal value As XmlDataProvider)
            '↓ 処理速度測定 START
            Dim sw As New System.Diagnostics.Stopwatch()
            sw.Start()

            'エラー成分を初期化
            Me.HasError = False

            'エラーメッセージ用の領域を確保
            Me.m_lstErr = New List(Of String)

            'データをメンバに移送
            Me.m_xdcData = value.Document
            'コントロールを作成する
            If CreateRibbonControl() = False Then
                ' 全てのコントロールの作成を行い、メッセージを出力する
                ShowRibbonCreateError()
            End If


            sw.Stop()

            ' ElapsedTicks counts Stopwatch ticks, so dividing by Frequency gives seconds. For
            ' example, 2,500,000 ticks at 10,000,000 ticks per second prints 0.25.
            Dim elapsedSec As Double = sw.ElapsedTicks / System.Diagnostics.Stopwatch.Frequency
            Console.WriteLine("ComRibbon起動時間：" & elapsedSec.ToString & "秒")
            '↑ 処理速度測定 END

        End Set
    End Property

#Region "ConfigSetting"

    ''' <summary>
    ''' Gets or sets one key in RibbonIsMinimized.config. Each access opens a fresh ConfigSetting
    ''' through GetMinimizedConfigClass, so nothing is cached between the read at Loaded and the
    ''' write at window close.
    ''' </summary>
    Private Property MinimizedConfigValue(ByVal p_strKey As String) As String
        Get
            Return GetMinimizedConfigClass.GetValue(p_strKey)
        End Get
        Set(ByVal value As String)
            Call GetMinimizedConfigClass.SetValue(p_strKey, value)
        End Set
    End Property

    ''' <summary>
    ''' Same pattern for RibbonQAT.config: each get or set creates its own ConfigSetting through
    ''' GetQatConfigClass.
    ''' </summary>
    Private Property QatConfigValue(ByVal p_strKey As String) As String
        Get
            Return GetQatConfigClass.GetValue(p_strKey)
        End Get
        Set(ByVal p_strValue As String)
            Call GetQatConfigClass.SetValue(p_strKey, p_strValue)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Resolves the id through GetControl on every access. For an unknown id, or one GetControl
    ''' cannot return, the setter does nothing and the getter reports False rather than throwing.
    ''' </summary>
    Public Property IsToolEnabled(ByVal strId As String) As Boolean
        Set(ByVal value As Boolean)
            Dim ctlTool As System.Windows.Controls.Control = Me.GetControl(strId)
            If ctlTool Is Nothing = False Then
                ctlTool.IsEnabled = value
            End If
        End Set
        Get
            Dim oRet As Boolean
            Dim ctlTool As System.Windows.Controls.Control = Me.GetControl(strId)
            If ctlTool Is Nothing = False Then
                oRet = ctlTool.IsEnabled
            Else
                oRet = False
            End If
            Return oRet
        End Get

    End Property

    ''' <summary>
    ''' Sets visibility by id. When a ComboEditorTool sits directly in a StackPanel, the whole panel
    ''' is shown or hidden, together with its other children. Otherwise the tool itself changes. The
    ''' getter reports Visible for an unknown id, so it cannot tell a missing tool from a shown one.
    ''' </summary>
    Public Property ToolVisibility(ByVal strId As String) As Windows.Visibility
        Set(ByVal value As Windows.Visibility)
            Dim ctlTool As System.Windows.Controls.Control = Me.GetControl(strId)
            If ctlTool Is Nothing = False Then
                If TypeOf ctlTool Is ComboEditorTool Then
                    Dim oStkPnl As StackPanel = TryCast(ctlTool.Parent, StackPanel)
                    If oStkPnl Is Nothing = False Then
                        oStkPnl.Visibility = value
                    Else
                        ctlTool.Visibility = value
                    End If
                Else
                    ctlTool.Visibility = value
                End If
            End If
        End Set
        Get
            Dim oRet As System.Windows.Visibility
            Dim ctlTool As System.Windows.Controls.Control = Me.GetControl(strId)
            If ctlTool Is Nothing = False Then
                oRet = ctlTool.Visibility
            Else
                oRet = Visibility.Visible
            End If
            Return oRet
        End Get
    End Property

#Region "ラジオボタン関連"

    ''' <summary>
    ''' Covers both radio kinds the builder creates: a RadioButtonTool found by its Id, and a plain
    ''' RadioButton found by its Name. Ids of any other control type, or unknown ids, are ignored by
    ''' the setter and read as False.
    ''' </summary>
    Public Property RadioValue(ByVal p_strId As String) As Boolean
        Set(ByVal value As Boolean)
            Dim ctlTool As System.Windows.Controls.Control = Me.GetControl(p_strId)
            If TypeOf (ctlTool) Is RadioButtonTool Then
                Dim tml As RadioButtonTool = CType(ctlTool, RadioButtonTool)
                tml.IsChecked = value '選択されたツールの文字を入力
            ElseIf TypeOf (ctlTool) Is RadioButton Then
                Dim ctlBtn As RadioButton = CType(ctlTool, RadioButton)
                ctlBtn.IsChecked = value
            End If
        End Set
        Get
            Dim ctlTool As System.Windows.Controls.Control = Me.GetControl(p_strId)
            If TypeOf (ctlTool) Is RadioButtonTool Then
                Dim tml As RadioButtonTool = CType(ctlTool, RadioButtonTool)
                If tml Is Nothing = False Then
                    Return tml.IsChecked.Value
                End If

            ElseIf TypeOf (ctlTool) Is RadioButton Then
                Dim ctlBtn As RadioButton = CType(ctlTool, RadioButton)
                If ctlBtn Is Nothing = False Then
                    Return ctlBtn.IsChecked.Value
                End If
            End If

            Return False
        End Get
    End Property

#End Region

#Region "コンボボックス関連"

    ''' <summary>
    ''' When the assigned value selects no item (SelectedIndex stays below zero), the first item is
    ''' selected instead. So with items keyed 01 and 02, setting 99 leaves 01 selected. An unknown
    ''' id is ignored.
    ''' </summary>
    Public Property ComboValue(ByVal strId As String) As String
        Set(ByVal value As String)
            Dim tml As ComboEditorTool = Me.GetControl(Of ComboEditorTool)(strId)
            If tml Is Nothing = False Then
                tml.Value = value '選択されたツールの文字を入力
                If tml.SelectedIndex < 0 Then
                    tml.SelectedIndex = 0
                End If
            End If
        End Set

        Get
            ' Returns Nothing for an unknown id. It also returns Nothing when the combo has no
            ' value, because the ToString failure is caught and kept in m_expNow.
            Try
                Dim tml As ComboEditorTool = Me.GetControl(Of ComboEditorTool)(strId)
                If tml Is Nothing = False Then
                    Return tml.Value.ToString
                End If
            Catch ex As Exception
                m_expNow = ex
            End Try
            Return Nothing
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Also decides, at Loaded, whether SetUseQAT restores the toolbar or hides it, so it should be
    ''' set before the control loads.
    ''' </summary>
    Public Property IsQatUseable() As Boolean
        Set(ByVal value As Boolean)
            m_blnQatUseable = value
            ' Outside the designer, setting True detaches the handlers that block right-click and
            ' the Apps key. If this runs before Loaded, Loaded attaches them anyway, which is why
            ' both handlers check IsQatUseable and do nothing while it is True.
            If Not CBool(DesignerProperties.IsInDesignModeProperty.GetMetadata(GetType(DependencyObject)).DefaultValue) AndAlso m_blnQatUseable = True Then
                RemoveHandler Me.MouseRightButtonUp, AddressOf RibbonMouseRightButtonUp
                RemoveHandler Me.KeyUp, AddressOf RibbonKeyUp
            End If
        End Set
        Get
            Return m_blnQatUseable
        End Get
    End Property


    ''' <summary>
    ''' リボン読込の際にエラーが発生したかどうか
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property HasError() As Boolean = False
    ''' <summary>
    ''' エラー発生時にメッセージ表示を行うかどうか
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IsShowErrorMessage() As Boolean = True

#End Region


    ''' <summary>
    ''' Points the default style key at XamRibbon, so the derived control uses the base ribbon's
    ''' default template instead of looking for one keyed to ComRibbon.
    ''' </summary>
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(ComRibbon), _
            New FrameworkPropertyMetadata(GetType(XamRibbon)))
    End Sub

    ''' <summary>
    ''' Loads the ResRibbon resource dictionary from the COMCONTROL assembly. It supplies the
    ''' BtnDefalt, BtnSmall, ChkDefalt and ChkSmall styles and the g_keyImgDefault image that
    ''' FindResource looks up during the build. It then stores the image folder used by
    ''' GetImageSource.
    ''' </summary>
    Public Sub New()
        Me.Resources.Source = New Uri("pack://application:,,,/COMCONTROL;component/ResRibbon.xaml")
        DesignerProperties.GetIsInDesignMode(Me)

        'メンバ初期化
        m_strImagePath = COMLIBRARY.ComFunc.MdlComValue.GetImageFilePath
    End Sub

    ''' <summary>
    ''' Skipped in the designer so that no config files are read and no handlers are attached at
    ''' design time. At run time the QAT and the minimized state are restored first. The right-click
    ''' and Apps-key blockers are attached afterwards.
    ''' </summary>
    Private Sub ComRibbon_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If CBool(DesignerProperties.IsInDesignModeProperty.GetMetadata(GetType(DependencyObject)).DefaultValue) OrElse DesignerProperties.GetIsInDesignMode(Me) Then
            Return
        End If

        SetUseQAT()

        'リボンの状態復元
        SetRibbonSize()

        AddHandler Me.MouseRightButtonUp, AddressOf RibbonMouseRightButtonUp
        AddHandler Me.KeyUp, AddressOf RibbonKeyUp

    End Sub

#Region "イベント"

#Region "WPF固有"

#Region "クリック"

    ''' <summary>
    ''' Only the bAppHelp button does extra work: it opens the help file found next to the executing
    ''' assembly. Every other button, including menu items and the application close button, just
    ''' raises ButtonClicked with its Id. An empty string is raised when the Id is Nothing.
    ''' </summary>
    Private Sub ButtonToolClicked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim strId As String = ""

        Dim ctlBtn As ButtonTool = TryCast(sender, ButtonTool)

        If ctlBtn.Id Is Nothing = False Then
            strId = ctlBtn.Id

            If strId = STR_RIBBON_BTN_HELP_APP Then

                Dim sstrExcutePath As String = System.IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)
                Dim strHelp As String = System.IO.Path.Combine(sstrExcutePath, STR_HELP_FILE_GARREVAN)
                Dim strApp As String = Application.Current.ToString
                If strHelp <> "" Then
                    ' When IsFileExistsCreate reports False, the handler returns before
                    ' ButtonClicked, so clicking help without the file raises no event.
                    If MdlFile.IsFileExistsCreate(strHelp, False) = False Then
                        Return
                    End If
                    Dim si As New ProcessStartInfo
                    si.FileName = strHelp
                    Process.Start(si)
                End If
            End If
        End If
        RaiseEvent ButtonClicked(strId)
    End Sub

#End Region

#Region "コンボボックス変更"

    ''' <summary>
    ''' Reports a selection with the combo's Id and the text of its new Value.
    ''' </summary>
    Private Sub ComboChanged(ByVal sender As Object, ByVal e As Windows.RoutedPropertyChangedEventArgs(Of Object))

        Dim strId As String = ""
        Dim strKey As String = ""

        Dim cbxTool As ComboEditorTool = TryCast(sender, ComboEditorTool)

        If cbxTool.Id Is Nothing = False Then
            strId = cbxTool.Id
            ' A change that leaves no value, for example when ItemsSource is replaced, returns
            ' here. The drop-down is not closed and ComboSelected is not raised.
            If cbxTool.Value Is Nothing Then
                Return
            End If
            strKey = cbxTool.Value.ToString
        End If

        ' The drop-down is closed before ComboSelected is raised, so handlers run with the list
        ' already shut.
        cbxTool.IsDropDownOpen = False
        RaiseEvent ComboSelected(strId, strKey)
    End Sub

#End Region

#Region "チェックボックス"

    ''' <summary>
    ''' The Checked and Unchecked events are reported separately. Each passes the tool's Id, or an
    ''' empty string when it has none.
    ''' </summary>
    Private Sub CheckBoxToolChecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim strId As String = ""
        Dim ctlChkBox As CheckBoxTool = TryCast(sender, CheckBoxTool)
        If ctlChkBox.Id Is Nothing = False Then
            strId = ctlChkBox.Id
        End If
        RaiseEvent CheckBoxChecked(strId)
    End Sub

    Private Sub CheckBoxToolUnChecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim strId As String = ""
        Dim ctlChkBox As CheckBoxTool = TryCast(sender, CheckBoxTool)
        If ctlChkBox.Id Is Nothing = False Then
            strId = ctlChkBox.Id
        End If
        RaiseEvent CheckBoxUnChecked(strId)
    End Sub


#End Region

#Region "ラジオボタン"

    ''' <summary>
    ''' Only Checked is wired for radio controls, so a button that becomes unchecked because a
    ''' sibling was chosen raises nothing. Tools report their Id and plain RadioButtons their Name,
    ''' where CreateOneControl stores the id.
    ''' </summary>
    Private Sub RadioButtoChecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim strId As String = ""

        'タイプにより、処理を切り分けで行う
        If sender.GetType = GetType(RadioButtonTool) Then
            Dim tml As RadioButtonTool = TryCast(sender, RadioButtonTool)
            If tml.Id Is Nothing = False Then
                strId = tml.Id
            End If
        Else
            Dim ctlRadio As RadioButton = TryCast(sender, RadioButton)
            If ctlRadio.Name Is Nothing = False Then
                strId = ctlRadio.Name
            End If
        End If


        RaiseEvent RadioButtonChecked(strId)

    End Sub


#End Region

    ''' <summary>
    ''' Attached to the application close button after ButtonToolClicked. A click therefore raises
    ''' ButtonClicked first and then Close.
    ''' </summary>
    Private Sub aplBtnClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        RaiseEvent Close()
    End Sub

#End Region

    ''' <summary>
    ''' Enter commits the editor's text to listeners. Delete is swallowed whenever it has nothing to
    ''' delete forward.
    ''' </summary>
    Private Sub TextEditorToolPreviewKeyDown(ByVal sender As Object, _
                                             ByVal e As System.Windows.Input.KeyEventArgs)

        '候補中、エンターで確定で入力
        Dim tml As TextEditorTool

        Select Case e.Key
            ' Enter is always marked handled, so the editor never processes it further.
            ' MEditPreviewKeyDown carries the trimmed text.
            Case Key.Enter
                tml = TryCast(sender, TextEditorTool)
                If tml.Text.Trim Is Nothing = False Then
                    RaiseEvent MEditPreviewKeyDown(tml.Text.Trim)
                End If
                e.Handled = True

            ' Delete passes through only when there is text and the caret is not at its end.
            ' Otherwise it is marked handled.
            Case Key.Delete
                tml = TryCast(sender, TextEditorTool)
                If tml.Text.Trim = "" Then
                    e.Handled = True
                Else
                    If tml.SelectionStart = tml.TextLength Then
                        e.Handled = True
                    End If

                End If

        End Select
    End Sub


#End Region

#Region "メソッド"

#Region "パブリック"

    ''' <summary>　指定されたＩＤのラジオボタンコントロールを返す(StackPanelで返す)
    ''' <para>作成者：</para>
    ''' <para>作成日：2013/02/20</para>
    ''' </summary>
    ''' <param name="p_strId">   ID</param>
    ''' <returns>       あればラジオボタンコントロール、なければ、Nothing</returns>
    ''' <remarks></remarks>
    Public Function GetRadioPanel(ByVal p_strId As String) As StackPanel

        ' Returns the StackPanel whose Tag equals p_strId. AddBtnGrp and AddStackPanel tag these
        ' panels with the radio element's name, so that name is the id to pass. Only tabs with a
        ' Tag and groups with an Id are searched. Within a group, GetStackPanelInPanel checks the
        ' direct items and one level inside ToolVerticalWrapPanels. Nothing comes back when
        ' nothing matches or an exception is caught into m_expNow.
        Dim stkRet As StackPanel = Nothing

        'IDのリボンが見つかるまで検索
        Try

            'ツールバーボタンに存在しない場合、メインバー内部を検索
            If Me.GetToolById(p_strId) Is Nothing = False Then stkRet = Nothing
            If stkRet Is Nothing Then

                '未発見の場合
                For Each tabItem As RibbonTabItem In MyBase.Tabs

                    If tabItem.Tag Is Nothing = False Then
                        GetRibbonTab(p_strId)
                        If stkRet Is Nothing = False Then Return Nothing

                        For Each grpItem As RibbonGroup In tabItem.RibbonGroups
                            If grpItem.Id Is Nothing = False Then
                                GetRibbonGroup(p_strId, tabItem)
                                If stkRet Is Nothing = False Then Return Nothing

                                If grpItem.Items.Count > 0 Then
                                    stkRet = GetStackPanelInPanel(p_strId, grpItem)
                                    '発見の場合
                                    If stkRet Is Nothing = False Then Return stkRet
                                End If

                            End If
                        Next
                    End If
                Next
            End If

        Catch ex As Exception
            m_expNow = ex
        End Try

        Return stkRet
    End Function

    ''' <summary>　指定されたＩＤのコントロールを返す
    ''' <para>作成者：</para>
    ''' <para>作成日：</para>
    ''' </summary>
    ''' <param name="p_strId">   ID</param>
    ''' <returns>       あればコントロール、なければ、Nothing</returns>
    ''' <remarks></remarks>
    Public Function GetControl(Of typCtrl As Control)(ByVal p_strId As String) As typCtrl


        'デフォルトで参照不可 
        GetControl = Nothing

        ' A control of another type gives Nothing instead of a cast exception, so a caller's
        ' single Nothing test covers both an unknown id and the wrong type.
        Try
            Dim ctlRet As Control = Me.GetControl(p_strId)
            If IsNothing(ctlRet) = False Then
                GetControl = TryCast(ctlRet, typCtrl)
            End If
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>　指定されたＩＤのコントロールを返す
    ''' <para>作成者：</para>
    ''' <para>作成日：</para>
    ''' </summary>
    ''' <param name="p_strId">   ID</param>
    ''' <returns>       あればコントロール、なければ、Nothing</returns>
    ''' <remarks></remarks>
    Public Function GetControl(ByVal p_strId As String) As Control

        ' Searches in this order: the ribbon's tool registry (GetToolById), tabs by Tag, groups by
        ' Id, then the panels inside each group. The first match wins. CreateOneControl refuses
        ' any id this method already finds, which keeps ids unique across all of these kinds.
        ' Exceptions are kept in m_expNow and the result so far is returned.
        Dim ctlRet As Control = Nothing

        'IDのリボンが見つかるまで検索
        Try
            'ツールバーボタンに存在しない場合、メインバー内部を検索

            Dim tolBase As FrameworkElement = Me.GetToolById(p_strId)

            If tolBase IsNot Nothing Then
                ctlRet = CType(tolBase, Control)
            End If

            If ctlRet Is Nothing Then

                '未発見の場合
                For Each tabItem As RibbonTabItem In MyBase.Tabs

                    If tabItem.Tag Is Nothing = False Then
                        ' GetRibbonTab scans every tab, not just tabItem, so the first tagged tab
                        ' already decides every tab id.
                        ctlRet = GetRibbonTab(p_strId)
                        If ctlRet Is Nothing = False Then Return ctlRet
                        For Each grpItem As RibbonGroup In tabItem.RibbonGroups
                            If grpItem.Id Is Nothing = False Then
                                ctlRet = GetRibbonGroup(p_strId, tabItem)
                                If ctlRet Is Nothing = False Then Return ctlRet
                                If grpItem.Items.Count > 0 Then
                                    ' A match on a radio panel's tag returns the owning
                                    ' RibbonGroup, not the panel, and the panel's index is stored
                                    ' in m_intIndexInGroup. SelectedRadioToolById depends on both.
                                    ctlRet = GetControlInPanel(p_strId, grpItem)
                                    '発見の場合
                                    If ctlRet Is Nothing = False Then Return ctlRet
                                End If
                            End If
                        Next
                    End If
                Next
            End If

        Catch ex As Exception
            m_expNow = ex
        End Try

        Return ctlRet

    End Function

#Region "コントロールの生成関連"

    ''' <summary>　前部品として持つﾘﾎﾞﾝのすべてのコントロールを抹消する
    ''' <para>作成者：</para>
    ''' <para>作成日：</para>
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearAllItem()
        ' Removes the tabs together with their groups and tools. The application menu and the
        ' quick access toolbar items are left as they are.
        Me.Tabs.Clear()
    End Sub

    ''' <summary>　 キーヒントのテキストを設定する
    ''' <para>作成者：</para>
    ''' <para>作成日：</para>
    ''' </summary>
    ''' <param name="p_intCnt">  呼出側でカウントアップするカウント数</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetKeyTip(ByVal p_intCnt As Integer) As String
        ' Maps a 1-based counter to a key tip. Counts 1 to 24 give single letters A to Z without E
        ' and H, which are reserved for the close and help buttons. Counts 25 to 50 give 0
        ' followed by A to Z, including E and H. For example, 26 becomes 26 - 24 = 2, giving 0B.
        Select Case p_intCnt
            Case 1
                Return "A"
            Case 2
                Return "B"
            Case 3
                Return "C"
            Case 4
                Return "D"
            Case 5
                Return "F"
            Case 6
                Return "G"
            Case 7
                Return "I"
            Case 8
                Return "J"
            Case 9
                Return "K"
            Case 10
                Return "L"
            Case 11
                Return "M"
            Case 12
                Return "N"
            Case 13
                Return "O"
            Case 14
                Return "P"
            Case 15
                Return "Q"
            Case 16
                Return "R"
            Case 17
                Return "S"
            Case 18
                Return "T"
            Case 19
                Return "U"
            Case 20
                Return "V"
            Case 21
                Return "W"
            Case 22
                Return "X"
            Case 23
                Return "Y"
            Case 24
                Return "Z"
            Case Else

                ' The inner Select handles counts 25 to 50. Zero, negative counts and anything
                ' above 50 match neither Select and end at ZZ, so several tools can share that
                ' tip.
                Select Case p_intCnt - 24
                    Case 1
                        Return "0A"
                    Case 2
                        Return "0B"
                    Case 3
                        Return "0C"
                    Case 4
                        Return "0D"
                    Case 5
                        Return "0E"
                    Case 6
                        Return "0F"
                    Case 7
                        Return "0G"
                    Case 8
                        Return "0H"
                    Case 9
                        Return "0I"
                    Case 10
                        Return "0J"
                    Case 11
                        Return "0K"
                    Case 12
                        Return "0L"
                    Case 13
                        Return "0M"
                    Case 14
                        Return "0N"
                    Case 15
                        Return "0O"
                    Case 16
                        Return "0P"
                    Case 17
                        Return "0Q"
                    Case 18
                        Return "0R"
                    Case 19
                        Return "0S"
                    Case 20
                        Return "0T"
                    Case 21
                        Return "0U"
                    Case 22
                        Return "0V"
                    Case 23
                        Return "0W"
                    Case 24
                        Return "0X"
                    Case 25
                        Return "0Y"
                    Case 26
                        Return "0Z"

                End Select
                Return "ZZ"
        End Select

    End Function

#End Region

#Region "コントロールへの追加・挿入関連"

    ''' <summary>コンボボックスへ表示アイテムをセットする
    ''' <para>作成者：</para>
    ''' <para>作成日：</para>
    ''' </summary>
    ''' <param name="p_strCombo">   </param>
    ''' <param name="p_dicItem">    </param>
    ''' <remarks></remarks>
    Public Sub SetComboItem(ByVal p_strCombo As String, ByVal p_dicItem As Dictionary(Of String, String))
        ' Replaces the combo's ItemsSource with a new list in the dictionary's own order,
        ' discarding items added from the definition. Keys become item values, which ComboValue
        ' and ComboSelected report, and values become the display text. p_strCombo must name an
        ' existing ComboEditorTool; otherwise the cast or the assignment throws to the caller.
        Dim cmbTarget As ComboEditorTool = CType(Me.GetControl(p_strCombo), ComboEditorTool)
        Dim cmbListItem As ComboBoxDataItem
        Dim oItemList As New LinkedList(Of ComboBoxDataItem)

        For Each kvp In From rec As KeyValuePair(Of String, String) In p_dicItem
            cmbListItem = New ComboBoxDataItem
            cmbListItem.Value = kvp.Key
            cmbListItem.DisplayText = kvp.Value
            oItemList.AddLast(cmbListItem)
        Next
        cmbTarget.ItemsSource = oItemList
    End Sub

    ''' <summary>コンボボックスへ表示アイテムをセットする(キーをコード・テキストを名称に変換)
    ''' <para>作成者：</para>
    ''' <para>作成日：</para>
    ''' </summary>
    ''' <param name="p_strCombo">   </param>
    ''' <param name="p_dicItem">    </param>
    ''' <remarks></remarks>
    Public Sub SetComboItemDesc(ByVal p_strCombo As String, ByVal p_dicItem As Dictionary(Of String, String))
        Dim cmbTarget As ComboEditorTool = CType(Me.GetControl(p_strCombo), ComboEditorTool)
        Dim cmbListItem As ComboBoxDataItem
        Dim oItemList As New LinkedList(Of ComboBoxDataItem)

        ' Same as SetComboItem, but the items are sorted by key in descending text order. Keys 1,
        ' 2 and 10 come out as 2, 10, 1, because text comparison places 10 between 1 and 2.
        For Each kvp In From rec As KeyValuePair(Of String, String) In p_dicItem _
                        Order By rec.Key Descending

            cmbListItem = New ComboBoxDataItem
            cmbListItem.Value = kvp.Key
            cmbListItem.DisplayText = kvp.Value
            oItemList.AddLast(cmbListItem)
        Next
        cmbTarget.ItemsSource = oItemList
    End Sub


    ''' <summary>　指定されたコントロールを、指定されたＩＤのコントロールの２番目に挿入する
    ''' <para>作成者：</para>
    ''' <para>作成日：</para>
    ''' </summary>
    ''' <param name="p_strId">               挿入するIDのコントロール</param>
    ''' <param name="p_ctlTool">             挿入するコントロールオブジェクト</param>
    ''' <param name="p_blnInsFirstByGroup">  指定したコントロールの一つ目として登録するか：[TRUE]する　[FALSE]しない
    ''' <para>　　　　　　　　　　　　　　　[TRUE]で、指定ID=グループ名称の場合、グループの一つ目に登録される</para></param>
    ''' <returns>           [TRUE]で正常、[FALSE]でエラー
    ''' <para>　　　</para></returns>
    ''' <remarks></remarks>
    Public Function InsertControl(ByVal p_strId As String _
                            , ByVal p_ctlTool As Control _
                            , Optional ByVal p_blnInsFirstByGroup As Boolean = False) As Boolean

        ' Returns True when the control was placed, or in the cases that need no placement. A
        ' lookup or cast failure goes to the catch, which shows the error and leaves the result
        ' False.
        InsertControl = False

        Try
            '対象のコントロールオブジェクト取得
            Dim fwkParent As FrameworkElement
            ' An id starting with r is treated as a radio panel tag and found with GetRadioPanel.
            ' Every other id goes through GetControl. An empty id throws on Substring and ends in
            ' the catch.
            If p_strId.Substring(0, 1) = "r" Then
                fwkParent = Me.GetRadioPanel(p_strId)
            Else
                fwkParent = Me.GetControl(p_strId)
            End If


            'グループの一つ目として追加
            If p_blnInsFirstByGroup Then
                If fwkParent Is Nothing Then Return False
                Select Case fwkParent.GetType
                    Case GetType(RibbonTabItem)
                        Dim item As RibbonTabItem = CType(fwkParent, RibbonTabItem)
                        Dim grpOne As RibbonGroup = TryCast(p_ctlTool, RibbonGroup)
                        If grpOne Is Nothing = False Then
                            item.RibbonGroups.Insert(0, grpOne)
                        End If

                    Case GetType(RibbonGroup)
                        CType(fwkParent, RibbonGroup).Items.Insert(0, p_ctlTool)

                    ' For a wrap panel target, the new control goes into the wrap panel's own
                    ' parent panel, directly after the target, not inside the target.
                    Case GetType(ToolVerticalWrapPanel)
                        Dim ctlParent As Panel = TryCast(fwkParent.Parent, ToolVerticalWrapPanel)
                        Dim intIdx As Integer = ctlParent.Children.IndexOf(fwkParent)

                        ctlParent.Children.Insert(intIdx + 1, p_ctlTool)

                    Case Else
                        Return False

                End Select

                Return True
            End If

            '指定したコントロールの一つ後ろに登録
            Select Case fwkParent.GetType
                ' A plain radio button lives in its group's StackPanel, so the new control goes
                ' after the whole panel, not between the buttons.
                Case GetType(Controls.RadioButton)
                    Dim ctlParent As System.Windows.Controls.StackPanel = CType(fwkParent.Parent, System.Windows.Controls.StackPanel)
                    Dim grpParent As RibbonGroup = TryCast(ctlParent.Parent, RibbonGroup)
                    If grpParent Is Nothing = False Then
                        Dim intIdx As Integer = grpParent.Items.IndexOf(ctlParent)

                        grpParent.Items.Insert(intIdx + 1, p_ctlTool)
                    End If

                ' A RadioButtonTool sits in a ButtonGroup inside a StackPanel, so the lookup
                ' climbs two levels before inserting after that panel in the group.
                Case GetType(RadioButtonTool)
                    Dim ctlParent As System.Windows.Controls.StackPanel = CType(CType(fwkParent.Parent, ButtonGroup).Parent, System.Windows.Controls.StackPanel)
                    Dim grpParent As RibbonGroup = TryCast(ctlParent.Parent, RibbonGroup)
                    If grpParent Is Nothing = False Then
                        Dim intIdx As Integer = grpParent.Items.IndexOf(ctlParent)

                        grpParent.Items.Insert(intIdx + 1, p_ctlTool)
                    End If

                ' A tab target adds nothing yet still returns True.
                Case GetType(RibbonTabItem)

                ' p_ctlTool must be a RibbonGroup here; it is placed directly after the target
                ' group in the same tab.
                Case GetType(RibbonGroup)
                    Dim ctlParent As RibbonTabItem = TryCast(fwkParent.Parent, RibbonTabItem)
                    Dim grpTarget As RibbonGroup = CType(fwkParent, RibbonGroup)
                    Dim grpAdd As RibbonGroup = CType(p_ctlTool, RibbonGroup)
                    Dim intIdx As Integer = ctlParent.RibbonGroups.IndexOf(grpTarget)

                    ctlParent.RibbonGroups.Insert(intIdx + 1, grpAdd)

                ' Any other tool is placed after itself in its parent RibbonGroup or
                ' ToolVerticalWrapPanel. Parents of other types add nothing, and True is still
                ' returned.
                Case Else
                    Select Case fwkParent.Parent.GetType
                        Case GetType(RibbonGroup)
                            Dim ctlParent As System.Windows.Controls.ItemsControl = TryCast(fwkParent.Parent, RibbonGroup)
                            Dim intIdx As Integer = ctlParent.Items.IndexOf(fwkParent)

                            ctlParent.Items.Insert(intIdx + 1, p_ctlTool)

                        Case GetType(ToolVerticalWrapPanel)
                            Dim ctlParent As Panel = TryCast(fwkParent.Parent, ToolVerticalWrapPanel)
                            Dim intIdx As Integer = ctlParent.Children.IndexOf(fwkParent)

                            ctlParent.Children.Insert(intIdx + 1, p_ctlTool)
                    End Select

            End Select

            InsertControl = True

        Catch ex As Exception
            ' This goes to the shared error dialog rather than ShowErrorMessage, so
            ' IsShowErrorMessage does not silence it.
            MdlError.ShowErrorMessage(ex, "", "")
        End Try

    End Function

#End Region

#Region "ラジオボタン関連"

    ''' <summary>　指定されたリボンＩＤのStackPanel内で選択されているRadioButtonToolのコントロールＩＤを取得する
    ''' <para>作成者：</para>
    ''' <para>作成日：</para>
    ''' </summary>
    ''' <param name="p_strId">   リボンＩＤ</param>
    ''' <returns>選択されているRadioButtonToolのコントロールＩＤ</returns>
    ''' <remarks></remarks>
    Public Function SelectedRadioToolById(ByVal p_strId As String) As String

        'デフォルト値
        SelectedRadioToolById = String.Empty

        Dim tmlChild As ButtonGroup
        ' Called with a radio panel's tag, GetControl returns the owning RibbonGroup and stores
        ' the panel's index. This line uses that index to pick the StackPanel back out of the
        ' group's items. p_strId must therefore be the panel tag, meaning the radio element's
        ' name, and the panel must be a direct item of the group.
        Dim stkParent As StackPanel = DirectCast(DirectCast(Me.GetControl(p_strId), RibbonGroup).Items(m_intIndexInGroup), StackPanel)
        ' The first child tells the two layouts apart: plain RadioButtons sit directly in the
        ' panel, while RadioButtonTools sit in one ButtonGroup. Plain buttons report their Name
        ' and tools their Id. When none is checked, the result stays String.Empty.
        If stkParent.Children(0).GetType Is GetType(RadioButton) Then
            'Grid内のチェックを行い、選択されているラジオコントロールのＩＤを取得
            For Each btnChild As RadioButton In stkParent.Children
                '未選択時の場合、次を検査
                If IsNothing(btnChild) = True Then
                    Continue For
                End If

                'チェックされているか
                If btnChild.IsChecked.GetValueOrDefault = True Then
                    'ラジオボタンのＩＤを返す
                    Return btnChild.Name
                End If
            Next
        Else
            'ラジオコントロールを保持したボタングループ内のチェックを行い、選択されているラジオコントロールのＩＤを取得
            tmlChild = DirectCast(stkParent.Children(0), ButtonGroup)
            For Each btnChild As RadioButtonTool In tmlChild.Children
                '未選択時の場合、次を検査
                If IsNothing(btnChild) = True Then
                    Continue For
                End If

                'チェックされているか
                If btnChild.IsChecked.GetValueOrDefault = True Then
                    'ラジオボタンのＩＤを返す
                    Return btnChild.Id
                End If
            Next
        End If

    End Function

#End Region

    ''' <summary>
    ''' クイックアクセスバーを使用出来るか否か
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetUseQAT()
        ' When the QAT is enabled, this restores its saved items and arranges for them to be saved
        ' on close. When it is disabled, the toolbar is collapsed and disabled.
        If m_blnQatUseable Then
            If COMLIBRARY.ComVal.WindowInfomations.Any Then
                Dim stcWindow = COMLIBRARY.ComVal.WindowInfomations.First
                m_strAsm = stcWindow.strAssenbly & "." & stcWindow.strClass
            End If


            ' The stored value is a slash-separated list of target ids. SaveQAT writes it with a
            ' leading slash, so splitting /bSave/gEdit gives an empty first entry, which the loop
            ' skips, then bSave and gEdit.
            Dim strConfg As String = QatConfigValue(m_strAsm)


            If Not String.IsNullOrEmpty(strConfg) Then
                Dim ary = strConfg.Split("/"c).ToList
                Dim tool As QatPlaceholderTool
                For Each strId In ary
                    tool = New QatPlaceholderTool
                    tool.TargetId = strId
                    If Not String.IsNullOrEmpty(strId) Then
                        ' Ids starting with g are restored as group placeholders, matching the
                        ' group prefix used by GetXMLInSTCItem. All other ids are restored as tool
                        ' placeholders.
                        Select Case strId.Substring(0, 1)
                            Case "g"
                                tool.TargetType = QatPlaceholderToolType.RibbonGroup
                            Case Else
                                tool.TargetType = QatPlaceholderToolType.Tool
                        End Select
                        Me.QuickAccessToolbar.Items.Add(tool)
                    End If
                Next
                ' The toolbar is made visible only when something was saved; with no saved value
                ' its visibility is left as it was.
                Me.QuickAccessToolbar.Visibility = Visibility.Visible
            End If

            ' Saving depends on the hosting window's Closed event. When GetParentByChildObject
            ' finds no window, changes to the toolbar are not stored.
            Dim win As Window = GetParentByChildObject(Of Window)(Me)
            If Not IsNothing(win) Then
                AddHandler win.Closed, AddressOf SaveQAT
            End If

        Else
            ' Without the QAT, the toolbar is hidden and disabled. m_blnQatUseable is False in
            ' this branch.
            If Not IsNothing(Me.QuickAccessToolbar) Then
                Me.QuickAccessToolbar.Visibility = Windows.Visibility.Collapsed
                Me.QuickAccessToolbar.IsEnabled = m_blnQatUseable
            End If

        End If

    End Sub


    ''' <summary>
    ''' 縦幅の縮小化を使用出来るか否か
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetRibbonSize()

        ' Recomputes the same config key as SetUseQAT, so the size setting works even when the QAT
        ' is off.
        If COMLIBRARY.ComVal.WindowInfomations.Any Then
            Dim stcWindow = COMLIBRARY.ComVal.WindowInfomations.First
            m_strAsm = stcWindow.strAssenbly & "." & stcWindow.strClass
        End If

        ' An empty value means nothing has been saved yet, and the ribbon opens expanded.
        ' Otherwise the stored text True or False, as written by SaveRibbonSize, is converted with
        ' CBool.
        Dim strConfg As String = MinimizedConfigValue(m_strAsm)
        If String.IsNullOrEmpty(strConfg) Then
            Me.IsMinimized = False
        Else
            Me.IsMinimized = CBool(strConfg)
        End If

        Dim win As Window = GetParentByChildObject(Of Window)(Me)
        If Not IsNothing(win) Then
            AddHandler win.Closed, AddressOf SaveRibbonSize
        End If

    End Sub


    ''' <summary>
    ''' リボンの生成時にエラーがある場合は、メッセージを表示する
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ShowRibbonCreateError()

        ' 全てのエラーメッセージを連結して、ユーザーに表示する
        ShowErrorMessage(Join(m_lstErr.ToArray, vbCrLf))

    End Sub


#End Region

#Region "プライベート"

#Region "メソッド"

#Region "ConfigSettingClass取得"


    ''' <summary>
    ''' Opens RibbonIsMinimized.config through a new ConfigSetting on every call. A construction
    ''' failure is swallowed and Nothing is handed back.
    ''' </summary>
    Private Function GetMinimizedConfigClass() As COMLIBRARY.ConfigSetting
        Dim clsConfigSet As COMLIBRARY.ConfigSetting = Nothing

        Try
            clsConfigSet = New COMLIBRARY.ConfigSetting("RibbonIsMinimized.config", True)
        Catch ex As Exception
        End Try


        Return clsConfigSet
    End Function


    ''' <summary>
    ''' Same pattern for RibbonQAT.config: a new ConfigSetting per call, or Nothing if construction
    ''' fails.
    ''' </summary>
    Private Function GetQatConfigClass() As COMLIBRARY.ConfigSetting
        Dim clsConfigSet As COMLIBRARY.ConfigSetting = Nothing

        Try
            clsConfigSet = New COMLIBRARY.ConfigSetting("RibbonQAT.config", True)
        Catch ex As Exception
        End Try


        Return clsConfigSet
    End Function


#End Region


#Region "コントロールの生成関連"

    ''' <summary>　定義体で設定されたリボン構造からコントロールを生成する
    ''' <para>作成者：</para>
    ''' <para>作成日：</para>
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateControl() As Boolean

        ' Second builder that reads lowercase-attribute definitions through STC_ITEM(XmlElement).
        ' It visits every tab element in the document, each tab's group descendants, and their
        ' children and grandchildren. It stops at the first item AddItem rejects. Unlike
        ' CreateRibbonControl, it assigns no key tips and sets no group layout, and any failure
        ' shows one message.
        Dim BuildSucceeded As Boolean
        Dim strErr As String

        Dim AddElement = _
        Function(ByRef emtItem As XmlElement) As Boolean
            If AddItem(New STC_ITEM(emtItem)) = False Then
                BuildSucceeded = False
                Return False
            End If
            Return True
        End Function

        'エラー成分を初期化
        BuildSucceeded = False
        strErr = ""

        Try
            ' With neither a document nor any tab, Exit Try skips the success flag, so this case
            ' still shows the error and returns False.
            If Me.Tabs.Count = 0 AndAlso m_xdcData Is Nothing Then
                Exit Try
            End If

            'タブコントロールの作成
            For Each tabElm As XmlElement In m_xdcData.GetElementsByTagName("tab")

                If AddElement(tabElm) = False Then
                    Exit Try
                End If

                For Each grpElm As XmlElement In tabElm.GetElementsByTagName("group")

                    If AddElement(grpElm) = False Then
                        Exit Try
                    End If

                    For Each minElm As XmlElement In grpElm.SelectNodes("*")

                        If AddElement(minElm) = False Then
                            Exit Try
                        End If

                        For Each subElm As XmlElement In minElm.SelectNodes("*")

                            If AddElement(subElm) = False Then
                                Exit Try
                            End If

                        Next

                    Next
                Next
            Next
            BuildSucceeded = True

        Catch ex As Exception
            BuildSucceeded = False
            strErr = vbCrLf & ex.Message
        End Try

        If BuildSucceeded = False Then
            ShowErrorMessage("コントロール作成エラー" & strErr)
        End If
        Return BuildSucceeded
    End Function

#Region "コントロールの生成関連"

    ''' <summary>　定義体で設定されたリボン構造がコントロールへ生成出来るかを確認する
    ''' <para>作成者：</para>
    ''' <para>作成日：</para>
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateRibbonControl() As Boolean

        ' blnResult records failure: it becomes True once any AddItem fails. Building continues
        ' after a failed item so that every error ends up in m_lstErr. Success is reported only
        ' when blnResult is still False.
        Dim blnResult As Boolean = False

        If IsNothing(m_xdcData) Then
            ShowErrorMessage("リボンアイテムが存在しません")
            Return False
        End If


        'メニュー作成
        If SetAppMenu() = False Then
            ShowErrorMessage("アプリケーションボタンの作成に失敗しました")
            Return False
        End If

        Dim stcItem As STC_ITEM
        Dim intIdx As Integer = 0
        Dim intBtnIdx As Integer = 0

        Try
            ' The document's root element must be named ribbon; any other name aborts the build
            ' before a single tab is created.
            For Each xtmRoot As XmlElement In m_xdcData.SelectNodes("*")

                'XMLの指定に間違いがある場合は起動しない
                If xtmRoot.Name <> "ribbon" Then
                    ShowErrorMessage("XMLの指定に間違いがあります")
                    Return False
                End If

                ' Each child of the root is a tab. intIdx numbers the tabs from 1 across the whole
                ' ribbon for their key tips. intBtnIdx restarts at 0 for each tab, so item key
                ' tips start again from A in every tab.
                For Each tabElm As XmlElement In xtmRoot.SelectNodes("*")

                    '↓★★★ 20130524 START ★★★
                    '↓Qatボタンを選択とみなしてカウントアップする処理修正 ★★★
                    intBtnIdx = 0
                    '↑Qatボタンを選択とみなしてカウントアップする処理修正 ★★★

                    intIdx = intIdx + 1

                    'STC_ITEM変数初期化
                    stcItem = New STC_ITEM

                    '作成するアイテムのキーヒントを設定
                    stcItem.strKeyTip = SetKeyTip(intIdx)

                    '作成アイテムの設定値を保持
                    GetXMLInSTCItem(stcItem, tabElm)

                    'コントロールの作成
                    blnResult = blnResult Or Not AddItem(stcItem)

                    ' Each child of a tab is a group. GetXMLInSTCItem may read a layout kind (11
                    ' or 21) from KIND, and SetGrpDispMode keeps it as the layout for the group's
                    ' items. The kind is then forced to Group, so a group element becomes a
                    ' RibbonGroup whatever its id prefix.
                    For Each grpElm As XmlElement In tabElm.SelectNodes("*")

                        'STC_ITEM変数初期化
                        stcItem = New STC_ITEM

                        '作成アイテムの設定値を保持
                        GetXMLInSTCItem(stcItem, grpElm)

                        'グループのコントロールを作成
                        SetGrpDispMode(stcItem.enmKind)

                        'Enumに保持
                        stcItem.enmKind = ENM_KIND.Group

                        'コントロールの作成
                        blnResult = blnResult Or Not AddItem(stcItem)

                        'グループの種類により、グループの作成時にアイテムコントロールをセットする
                        If m_enmGrpDisp = ENM_KIND.GroupVerticalCtl Then
                            AddVerticalWrapPanel()
                        End If


                        For Each minElm As XmlElement In grpElm.SelectNodes("*")

                            'STC_ITEM変数初期化
                            stcItem = New STC_ITEM

                            ' Key tips come from the element name or the tab's counter. For
                            ' example, a tab holding bClose, two buttons and a radio element with
                            ' three options gives E, then A and B. The radio element itself takes
                            ' C, and its options take D, F and G.
                            Select Case minElm.Name
                                '起動終了ボタン、ヘルプボタンは、キーヒントに既に設定されているため、対象外
                                Case STR_RIBBON_BTN_CLOSE
                                    stcItem.strKeyTip = "E"

                                Case STR_RIBBON_BTN_HELP
                                    stcItem.strKeyTip = "H"


                                Case Else

                                    '全てを単一グループとして作成するため、カウントアップする
                                    intBtnIdx = intBtnIdx + 1

                                    '作成するアイテムのキーヒントを設定
                                    stcItem.strKeyTip = SetKeyTip(intBtnIdx)


                            End Select

                            '作成アイテムの設定値を保持
                            GetXMLInSTCItem(stcItem, minElm)


                            '生成アイテムコントロールにより処理を切り替え
                            Select Case stcItem.enmKind


                                ' Only the kinds handled below are built at item level. Any other
                                ' kind, such as a bare ComboItem or Group, creates nothing and
                                ' records no error.
                                Case ENM_KIND.Button, ENM_KIND.CheckBox
                                    'コントロールの作成
                                    blnResult = blnResult Or Not AddItem(stcItem)


                                ' The radio element is only a container. AddBtnGrp or
                                ' AddStackPanel adds a panel tagged with the element's name, not
                                ' its ID attribute. Each child then becomes a button of the
                                ' container's kind unless its own KIND attribute says otherwise.
                                Case ENM_KIND.RadioButtonTool, ENM_KIND.RadioButton

                                    Dim enmRadioKind As ENM_KIND = stcItem.enmKind

                                    Select Case enmRadioKind
                                        Case ENM_KIND.RadioButtonTool
                                            'グループの作成(スタックパネル)
                                            AddBtnGrp(minElm.Name)

                                        Case ENM_KIND.RadioButton

                                            'グループの作成(スタックパネル)
                                            AddStackPanel(minElm.Name)

                                    End Select

                                    ' Radio options continue the tab's key-tip counter after the
                                    ' container. GetXMLInSTCItem runs after the kind is preset, so
                                    ' a KIND attribute on an option can override it.
                                    For Each subElm As XmlElement In minElm.SelectNodes("*")

                                        'STC_ITEM変数初期化
                                        stcItem = New STC_ITEM

                                        intBtnIdx = intBtnIdx + 1

                                        stcItem.enmKind = enmRadioKind

                                        stcItem.strKeyTip = SetKeyTip(intBtnIdx)

                                        '作成アイテムの設定値を保持
                                        GetXMLInSTCItem(stcItem, subElm)

                                        'コントロールの作成
                                        blnResult = blnResult Or Not AddItem(stcItem)


                                    Next


                                ' Combo children get no key tip. Their kind comes from KIND or,
                                ' failing that, from an id or element name starting with i. Both
                                ' ID i01 and an element named item with no ID become ComboItems,
                                ' and CreateOneControl appends them to the combo just created.
                                Case ENM_KIND.ComboBox

                                    'コントロールの作成
                                    blnResult = blnResult Or Not AddItem(stcItem)

                                    For Each subElm As XmlElement In minElm.SelectNodes("*")

                                        'STC_ITEM変数初期化
                                        stcItem = New STC_ITEM

                                        GetXMLInSTCItem(stcItem, subElm)

                                        'コントロールの作成
                                        blnResult = blnResult Or Not AddItem(stcItem)

                                    Next
                                ' Menu children are read from their attributes and then forced to
                                ' MenuItem, so their own KIND or id prefix is ignored.
                                Case ENM_KIND.MenuTool

                                    'コントロールの作成
                                    blnResult = blnResult Or Not AddItem(stcItem)

                                    For Each subElm As XmlElement In minElm.SelectNodes("*")

                                        'STC_ITEM変数初期化
                                        stcItem = New STC_ITEM

                                        GetXMLInSTCItem(stcItem, subElm)

                                        stcItem.enmKind = ENM_KIND.MenuItem
                                        'コントロールの作成
                                        blnResult = blnResult Or Not AddItem(stcItem)

                                    Next
                                ' Children of a text editor keep whatever kind their KIND
                                ' attribute or id prefix gives. They are built against the group
                                ' as it stands after the editor was added.
                                Case ENM_KIND.TextEditorTool

                                    'コントロールの作成
                                    blnResult = blnResult Or Not AddItem(stcItem)

                                    For Each subElm As XmlElement In minElm.SelectNodes("*")

                                        'STC_ITEM変数初期化
                                        stcItem = New STC_ITEM

                                        GetXMLInSTCItem(stcItem, subElm)

                                        'コントロールの作成
                                        blnResult = blnResult Or Not AddItem(stcItem)

                                    Next

                            End Select

                        Next

                    Next

                Next

            Next
        Catch ex As Exception
            m_expNow = ex
            MdlError.ShowErrorMessage(ex, "", "")
            ' An unexpected exception marks the whole build as failed and sets HasError, even if
            ' the items added before it are already showing.
            blnResult = True
            HasError = True
        End Try

        'コントロール作成成功判定
        Return blnResult = False

    End Function

    ''' <summary>
    ''' Wraps CreateOneControl. When that returns False, four lines are added to m_lstErr: a
    ''' separator, the id, the message from m_expNow in brackets, and another separator. HasError is
    ''' also set. An exception raised while recording the error is kept in m_expNow and reported as
    ''' False.
    ''' </summary>
    Private Function AddItem(ByVal stcItem As STC_ITEM) As Boolean


        Dim blnResult As Boolean
        Try
            blnResult = CreateOneControl(stcItem)
            If blnResult = False Then
                m_lstErr.Add("-----------------------------------------------------------")
                m_lstErr.Add("・Id:" & stcItem.strId)
                m_lstErr.Add(" [" & m_expNow.Message & "]")
                m_lstErr.Add("-----------------------------------------------------------")
                ' エラーが１回でも起きているならば、フラグを立てる
                HasError = True
            End If
            Return blnResult
        Catch ex As Exception
            Me.m_expNow = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds the container for RadioButtonTools: a StackPanel holding one ButtonGroup, both tagged
    ''' with the radio element's name, as the last item of the last group. CreateOneControl finds
    ''' the ButtonGroup again as that panel's last child, so the options must be added straight
    ''' afterwards.
    ''' </summary>
    Private Sub AddBtnGrp(ByVal p_strId As String)
        Dim stkPanel As New StackPanel
        Dim btnGrp As New ButtonGroup
        btnGrp.Tag = p_strId

        stkPanel.Tag = p_strId
        stkPanel.Children.Add(btnGrp)
        Me.Tabs.Last.RibbonGroups.Last.Items.Add(stkPanel)
    End Sub

    ''' <summary>
    ''' Adds an empty tagged StackPanel as the last group item; plain RadioButtons are then added to
    ''' it as the group's last item.
    ''' </summary>
    Private Sub AddStackPanel(ByVal p_strId As String)
        Dim stkPanel As New StackPanel

        stkPanel.Tag = p_strId
        Me.Tabs.Last.RibbonGroups.Last.Items.Add(stkPanel)
    End Sub

    ''' <summary>
    ''' Added right after a GroupVerticalCtl group is created, so it becomes Items(0), where
    ''' CreateOneControl places that layout's tools.
    ''' </summary>
    Private Sub AddVerticalWrapPanel()
        Dim pnl As New ToolVerticalWrapPanel
        pnl.HorizontalAlignment = HorizontalAlignment.Right
        Me.Tabs.Last.RibbonGroups.Last.Items.Add(pnl)
    End Sub

    ''' <summary>
    ''' Fills p_stcIten in place from uppercase attributes. A missing attribute keeps the value
    ''' already set, so callers can preset the kind and key tip. KIND holds the ENM_KIND number as
    ''' text: KIND="21" gives GroupVerticalCtl and switches the current layout at once. Returns True
    ''' only when every step succeeded.
    ''' </summary>
    Private Function GetXMLInSTCItem(ByRef p_stcIten As STC_ITEM, ByVal p_xmlElm As XmlElement) As Boolean

        Dim blnResult As Boolean
        Try

            If IsNothing(p_xmlElm.Attributes("KIND")) = False Then
                p_stcIten.enmKind = CType(p_xmlElm.Attributes("KIND").Value, ENM_KIND)
                If p_stcIten.enmKind = ENM_KIND.Group OrElse p_stcIten.enmKind = ENM_KIND.GroupVerticalBtn _
                    OrElse p_stcIten.enmKind = ENM_KIND.GroupVerticalCtl Then

                    SetGrpDispMode(p_stcIten.enmKind)
                End If

            End If
            If IsNothing(p_xmlElm.Attributes("CAPTION")) = False Then
                p_stcIten.strCaption = p_xmlElm.Attributes("CAPTION").Value
            End If
            If IsNothing(p_xmlElm.Attributes("IMAGE")) = False Then
                p_stcIten.strImage = p_xmlElm.Attributes("IMAGE").Value
            End If
            If IsNothing(p_xmlElm.Attributes("TOOL")) = False Then
                p_stcIten.strHelp = p_xmlElm.Attributes("TOOL").Value
            End If

            If IsNothing(p_xmlElm.Attributes("ID")) = False Then
                p_stcIten.strId = p_xmlElm.Attributes("ID").Value
            End If

            ' The id falls back to the element name, so it is never empty after this line, and the
            ' prefix test below always has a first character.
            If String.IsNullOrEmpty(p_stcIten.strId) Then
                p_stcIten.strId = p_xmlElm.Name
            End If


            ' The prefix rule applies only while the kind is still TabItem, meaning no KIND
            ' attribute was given or it was 0. g maps to Group, r to RadioButton, x to CheckBox, c
            ' to ComboBox, b to Button, i to ComboItem and e to TextEditorTool. Ids starting with
            ' t or any other letter stay TabItem.
            If p_stcIten.enmKind = ENM_KIND.TabItem AndAlso p_stcIten.strId.Substring(0, 1) <> "t" Then
                Select Case p_stcIten.strId.Substring(0, 1)
                    Case "g"
                        p_stcIten.enmKind = ENM_KIND.Group

                    Case "r"
                        p_stcIten.enmKind = ENM_KIND.RadioButton

                    Case "x"
                        p_stcIten.enmKind = ENM_KIND.CheckBox

                    Case "c"
                        p_stcIten.enmKind = ENM_KIND.ComboBox

                    Case "b"
                        p_stcIten.enmKind = ENM_KIND.Button

                    Case "i"
                        p_stcIten.enmKind = ENM_KIND.ComboItem

                    Case "e"
                        p_stcIten.enmKind = ENM_KIND.TextEditorTool

                End Select
            End If

            blnResult = True

        Catch ex As Exception
            '定義体でのセットミス
            m_expNow = ex

            ' A bad attribute, such as a KIND that is not a number, shows this message and returns
            ' False. Fields read before the error keep their values.
            ShowErrorMessage("XML中のアトリビュート(属性)指定に誤りがあります")
        End Try

        Return blnResult

    End Function

    ''' <summary>
    ''' Any kind other than the two vertical layouts, including TabItem, resets the layout to Group.
    ''' The result stays in effect for every item until the next group is read.
    ''' </summary>
    Private Sub SetGrpDispMode(ByVal p_enmKind As ENM_KIND)
        Select Case p_enmKind
            Case ENM_KIND.GroupVerticalBtn
                m_enmGrpDisp = ENM_KIND.GroupVerticalBtn
            Case ENM_KIND.GroupVerticalCtl
                m_enmGrpDisp = ENM_KIND.GroupVerticalCtl
            Case Else
                m_enmGrpDisp = ENM_KIND.Group
        End Select

    End Sub


    ''' <summary>
    ''' Resolves an image name against m_strImagePath. For example, save.ico becomes that folder
    ''' plus save.ico when the file exists. An empty name or a missing file gives the
    ''' g_keyImgDefault resource from ResRibbon.xaml.
    ''' </summary>
    Private Function GetImageSource(ByVal p_strUri As String) As BitmapImage

        Dim strPath As String = String.Empty
        Dim imgResult As BitmapImage = Nothing
        Dim strFilePath As String = String.Empty

        'パス~とファイル名を格納
        If String.IsNullOrEmpty(p_strUri) = False Then
            strFilePath = System.IO.Path.Combine(m_strImagePath, p_strUri)
        End If

        If String.IsNullOrEmpty(strFilePath) Then
            '未設定時指定資材設定
            imgResult = Me.FindResource("g_keyImgDefault")

        ElseIf System.IO.File.Exists(strFilePath) = False Then
            '存在しない場合
            imgResult = Me.FindResource("g_keyImgDefault")

        Else
            imgResult = New BitmapImage(New Uri(strFilePath))

        End If

        Return imgResult

    End Function

    ''' <summary>
    ''' Creates one control from stcItem and attaches it to the newest part of the tree. Tabs go
    ''' into Tabs, groups into the last tab, tools into the last group, and radio, combo and menu
    ''' entries into the last item of that group, so creation order is a requirement. Empty or
    ''' already used ids are refused with m_expNow set, and any exception during building returns
    ''' False.
    ''' </summary>
    Private Function CreateOneControl(ByVal stcItem As STC_ITEM) As Boolean

        Dim blnRet As Boolean = False

        Try
            'IDがない場合、残り部品を追加する必要がないため抜ける
            If String.IsNullOrEmpty(stcItem.strId) Then
                m_expNow = New Exception("IDが指定されていません")
                Exit Try
            End If

            '↓★★★ 20130126 START ★★★
            'IDが既に存在する場合、残り部品を追加する必要がないため抜ける
            If IsNothing(Me.GetControl(stcItem.strId)) = False Then
                m_expNow = New Exception("IDが既に使用されています")
                Exit Try
            End If
            '↑★★★ 20130126 End ★★★


            'プロパティで指定されたコントロールの追加
            Select Case stcItem.enmKind

                Case ENM_KIND.TabItem
                    Dim item As New RibbonTabItem()

                    item.Header = stcItem.strCaption
                    ' Tabs keep their id in Tag because GetRibbonTab and GetControl look tabs up
                    ' by Tag, not by Id.
                    item.Tag = stcItem.strId
                    item.KeyTip = stcItem.strKeyTip

                    Me.Tabs.Add(item)

                Case ENM_KIND.Group
                    Dim grp As New RibbonGroup()

                    grp.Caption = stcItem.strCaption
                    grp.Id = stcItem.strId

                    '画像取得
                    grp.SmallImage = GetImageSource(stcItem.strImage)

                    If String.IsNullOrEmpty(stcItem.strHelp) = False Then
                        '詳細表示設定
                        Dim oToolTip As New ToolTip
                        oToolTip.Content = stcItem.strHelp
                        grp.ToolTip = oToolTip
                    End If

                    Me.Tabs.Last.RibbonGroups.Add(grp)

                Case ENM_KIND.Button
                    Dim btn As New ButtonTool()

                    btn.SmallImage = GetImageSource(stcItem.strImage)
                    btn.Caption = stcItem.strCaption
                    btn.Id = stcItem.strId
                    btn.KeyTip = stcItem.strKeyTip
                    If String.IsNullOrEmpty(stcItem.strHelp) = False Then
                        '詳細表示設定
                        Dim oToolTip As New ToolTip
                        oToolTip.Content = stcItem.strHelp
                        btn.ToolTip = oToolTip
                    End If

                    ' The layout comes from the current group. Group gives the BtnDefalt style
                    ' straight in the group, GroupVerticalBtn gives BtnSmall straight in the
                    ' group, and GroupVerticalCtl gives BtnSmall inside the wrap panel at
                    ' Items(0).
                    Select Case m_enmGrpDisp

                        Case ENM_KIND.Group
                            'グループは、1カラム
                            btn.Style = Me.FindResource("BtnDefalt")
                            Me.Tabs.Last.RibbonGroups.Last.Items.Add(btn)

                        Case ENM_KIND.GroupVerticalBtn
                            'グループは、2段品
                            btn.Style = Me.FindResource("BtnSmall")
                            Me.Tabs.Last.RibbonGroups.Last.Items.Add(btn)

                        Case ENM_KIND.GroupVerticalCtl
                            'グループは、2段品
                            btn.Style = Me.FindResource("BtnSmall")
                            Dim pnl As ToolVerticalWrapPanel = DirectCast(Me.Tabs.Last.RibbonGroups.Last.Items.Item(0), ToolVerticalWrapPanel)
                            pnl.Children.Add(btn)
                    End Select


                    AddHandler btn.Click, AddressOf ButtonToolClicked

                Case ENM_KIND.ComboBox
                    Dim cbx As New ComboEditorTool()
                    cbx.Id = stcItem.strId
                    cbx.KeyTip = stcItem.strKeyTip
                    cbx.Caption = stcItem.strCaption
                    If String.IsNullOrEmpty(stcItem.strHelp) = False Then
                        '詳細表示設定
                        Dim oToolTip As New ToolTip
                        oToolTip.Content = stcItem.strHelp
                        cbx.ToolTip = oToolTip
                    End If


                    ' In the vertical-control layout, the combo shares the group's first wrap
                    ' panel. Otherwise it gets its own centred wrap panel as a new last item,
                    ' which is where ComboItem creation later looks for it.
                    If m_enmGrpDisp = ENM_KIND.GroupVerticalCtl Then
                        Dim pnl As ToolVerticalWrapPanel = DirectCast(Me.Tabs.Last.RibbonGroups.Last.Items.Item(0), ToolVerticalWrapPanel)
                        pnl.Children.Add(cbx)

                    Else
                        Dim pnl As New ToolVerticalWrapPanel
                        pnl.VerticalToolAlignment = RibbonPanelVerticalToolAlignment.Center
                        pnl.Children.Add(cbx)

                        'アイテムにコンボボックスをタイトルとしてセット
                        Me.Tabs.Last.RibbonGroups.Last.Items.Add(pnl)

                    End If

                    ' The handler is attached after the combo is placed in the tree, and it reacts
                    ' to SelectedItemChanged rather than to ValueChanged.
                    AddHandler cbx.SelectedItemChanged, AddressOf ComboChanged

                Case ENM_KIND.MenuTool
                    Dim mnu As New MenuTool

                    mnu.Id = stcItem.strId
                    mnu.Caption = stcItem.strCaption
                    mnu.KeyTip = stcItem.strKeyTip

                    '画像取得
                    mnu.SmallImage = GetImageSource(stcItem.strImage)
                    ' The menu becomes the group's last item. MenuItem creation relies on that
                    ' position to find it, so its children must follow directly.
                    Me.Tabs.Last.RibbonGroups.Last.Items.Add(mnu)
                    If String.IsNullOrEmpty(stcItem.strHelp) = False Then
                        '詳細表示設定
                        Dim oToolTip As New ToolTip
                        oToolTip.Content = stcItem.strHelp
                        mnu.ToolTip = oToolTip
                    End If

                Case ENM_KIND.CheckBox
                    Dim chk As New CheckBoxTool()
                    chk.Id = stcItem.strId
                    chk.Caption = stcItem.strCaption
                    chk.KeyTip = stcItem.strKeyTip
                    ' Only the vertical-control layout places check boxes in the wrap panel with
                    ' ChkSmall. Every other layout adds them straight to the group with ChkDefalt.
                    Select Case m_enmGrpDisp
                        Case ENM_KIND.GroupVerticalCtl

                            'グループは、3段品(CRCR)
                            chk.Style = Me.FindResource("ChkSmall")
                            Dim pnl As ToolVerticalWrapPanel = DirectCast(Me.Tabs.Last.RibbonGroups.Last.Items.Item(0), ToolVerticalWrapPanel)
                            pnl.Children.Add(chk)
                        Case Else


                            'グループは、1段品(CCCC)
                            chk.Style = Me.FindResource("ChkDefalt")
                            Me.Tabs.Last.RibbonGroups.Last.Items.Add(chk)

                    End Select
                    ' Unlike buttons, check boxes get no default image when the definition names
                    ' none.
                    If String.IsNullOrEmpty(stcItem.strImage) = False Then
                        '画像設定をしているケースのみ
                        chk.SmallImage = GetImageSource(stcItem.strImage)
                    End If

                    If String.IsNullOrEmpty(stcItem.strHelp) = False Then
                        '詳細表示設定
                        Dim oToolTip As New ToolTip
                        oToolTip.Content = stcItem.strHelp
                        chk.ToolTip = oToolTip
                    End If

                    AddHandler chk.Checked, AddressOf CheckBoxToolChecked
                    AddHandler chk.Unchecked, AddressOf CheckBoxToolUnChecked

                Case ENM_KIND.RadioButton
                    '↓★★★ 20130318 Upd START ★★★
                    Dim pnlFlgParent As StackPanel
                    ' The target StackPanel is the group's last item, put there by AddStackPanel.
                    ' The id goes into Name, which is how GetControlInPanel, SelectedRadioToolById
                    ' and RadioButtoChecked identify the button.
                    Dim intChildIdx As Integer = Me.Tabs.Last.RibbonGroups.Last.Items.Count - 1
                    pnlFlgParent = CType(Me.Tabs.Last.RibbonGroups.Last.Items.Item(intChildIdx), StackPanel)

                    Dim btn As New RadioButton
                    btn.Name = stcItem.strId

                    btn.Content = stcItem.strCaption
                    If String.IsNullOrEmpty(stcItem.strHelp) = False Then
                        '詳細表示設定
                        Dim oToolTip As New ToolTip
                        oToolTip.Content = stcItem.strHelp
                        btn.ToolTip = oToolTip
                    End If
                    pnlFlgParent.Children.Add(btn)
                    AddHandler btn.Checked, AddressOf RadioButtoChecked

                Case ENM_KIND.RadioButtonTool
                    Dim pnlFlgParent As StackPanel
                    Dim intChildIdx As Integer = Me.Tabs.Last.RibbonGroups.Last.Items.Count - 1
                    pnlFlgParent = CType(Me.Tabs.Last.RibbonGroups.Last.Items.Item(intChildIdx), StackPanel)
                    ' The ButtonGroup is the last child of the last StackPanel, as built by
                    ' AddBtnGrp; the tool is added inside it.
                    Dim btnGrp As ButtonGroup = CType(pnlFlgParent.Children(pnlFlgParent.Children.Count - 1), ButtonGroup)

                    Dim btn As RadioButtonTool = New RadioButtonTool

                    btn.SmallImage = GetImageSource(stcItem.strImage)
                    btn.Id = stcItem.strId
                    btn.Content = stcItem.strCaption
                    btn.KeyTip = stcItem.strKeyTip
                    If String.IsNullOrEmpty(stcItem.strHelp) = False Then
                        '詳細表示設定
                        Dim oToolTip As New ToolTip
                        oToolTip.Content = stcItem.strHelp
                        btn.ToolTip = oToolTip
                    End If

                    btnGrp.Children.Add(btn)
                    AddHandler btn.Checked, AddressOf RadioButtoChecked
                    '↑★★★ 20130318 Upd End ★★★
                Case ENM_KIND.ComboItem
                    '作成種別により処理を切り替える
                    Dim pnlParent As ToolVerticalWrapPanel

                    ' The combo to fill is the last child of the group's last item, which must be
                    ' a ToolVerticalWrapPanel. Its ItemsSource is created as a LinkedList with the
                    ' first item. Each entry stores the id as its value and the caption as its
                    ' display text.
                    Dim intChildIdx As Integer = Me.Tabs.Last.RibbonGroups.Last.Items.Count - 1

                    pnlParent = CType(Me.Tabs.Last.RibbonGroups.Last.Items.Item(intChildIdx), ToolVerticalWrapPanel)
                    Dim intCtlChildIdx As Integer = pnlParent.Children.Count - 1

                    Dim cbx As ComboEditorTool = CType(pnlParent.Children.Item(intCtlChildIdx), ComboEditorTool)
                    Dim listItem As LinkedList(Of ComboBoxDataItem) = TryCast(cbx.ItemsSource, LinkedList(Of ComboBoxDataItem))
                    If listItem Is Nothing Then
                        listItem = New LinkedList(Of ComboBoxDataItem)
                        cbx.ItemsSource = listItem
                    End If
                    listItem.AddLast(New ComboBoxDataItem(stcItem.strId, stcItem.strCaption))

                Case ENM_KIND.MenuItem
                    Dim mnu As MenuTool

                    ' The parent menu must be the group's last item, so menu entries belong
                    ' directly after their MenuTool.
                    Dim intChildIdx As Integer = Me.Tabs.Last.RibbonGroups.Last.Items.Count - 1
                    mnu = CType(Me.Tabs.Last.RibbonGroups.Last.Items.Item(intChildIdx), MenuTool)

                    Dim btn As New ButtonTool
                    btn.Id = stcItem.strId
                    btn.Content = stcItem.strCaption
                    btn.KeyTip = stcItem.strKeyTip
                    If String.IsNullOrEmpty(stcItem.strHelp) = False Then
                        ' Menu entries take their help text as a plain string tooltip, not a
                        ' ToolTip object.
                        btn.ToolTip = stcItem.strHelp
                    End If
                    btn.SmallImage = GetImageSource(stcItem.strImage)
                    mnu.Items.Add(btn)

                    AddHandler btn.Click, AddressOf ButtonToolClicked

                Case ENM_KIND.TextEditorTool

                    Dim tml As New TextEditorTool

                    tml.Id = stcItem.strId
                    tml.KeyTip = stcItem.strKeyTip
                    tml.Caption = stcItem.strCaption
                    If String.IsNullOrEmpty(stcItem.strHelp) = False Then
                        '詳細表示設定
                        Dim oToolTip As New ToolTip
                        oToolTip.Content = stcItem.strHelp
                        tml.ToolTip = oToolTip
                    End If

                    ' Placement follows the same rule as for combos: the shared first wrap panel
                    ' in the vertical-control layout, otherwise a new centred wrap panel.
                    If m_enmGrpDisp = ENM_KIND.GroupVerticalCtl Then
                        Dim pnl As ToolVerticalWrapPanel = DirectCast(Me.Tabs.Last.RibbonGroups.Last.Items.Item(0), ToolVerticalWrapPanel)
                        pnl.Children.Add(tml)


                    Else
                        Dim pnl As New ToolVerticalWrapPanel
                        pnl.VerticalToolAlignment = RibbonPanelVerticalToolAlignment.Center

                        pnl.Children.Add(tml)

                        'アイテムにテキストエディタをセット
                        Me.Tabs.Last.RibbonGroups.Last.Items.Add(pnl)

                    End If

                    ' PreviewKeyDown lets Enter and Delete be intercepted before the editor
                    ' handles them.
                    AddHandler tml.PreviewKeyDown, AddressOf TextEditorToolPreviewKeyDown

            End Select

            blnRet = True

        Catch ex As Exception
            m_expNow = ex
            blnRet = False
        End Try

        Return blnRet

    End Function

#End Region

#End Region

#Region "メッセージ出力"

    ''' <summary>エラー用メッセージボックス
    ''' <para>作成者：</para>
    ''' <para>作成日：</para>
    ''' </summary>
    ''' <param name="p_strMsg"></param>
    ''' <remarks></remarks>
    Private Sub ShowErrorMessage(ByVal p_strMsg As String)

        ' プロパティが False なら、メッセージを表示しない
        If IsShowErrorMessage() = False Then Return

        ' Every dialog in this class except those from MdlError.ShowErrorMessage passes through
        ' here, so setting IsShowErrorMessage to False silences them all.
        MessageBox.Show(p_strMsg, "ComRibbon", MessageBoxButton.OK, MessageBoxImage.Error)

    End Sub


#End Region

#Region "アプリケーションメニュー"
    ''' <summary>
    ''' The application menu holds only the close button. Its click raises
    ''' ButtonClicked("bAppClose") and then Close, and it takes the E key tip.
    ''' </summary>
    Private Function SetAppMenu() As Boolean

        Dim blnResult As Boolean = False

        Try
            Dim CloseButton As ButtonTool


            Dim CreateCloseButton = _
            Function(ByVal strBtnID As String) As ButtonTool
                CloseButton = New ButtonTool

                Select Case strBtnID

                    Case STR_RIBBON_BTN_CLOSE_APP

                        CloseButton.Id = strBtnID
                        CloseButton.Caption = "終了"
                        CloseButton.SmallImage = GetImageSource("操作_End.ico")
                        CloseButton.KeyTip = "E"

                End Select

                AddHandler CloseButton.Click, AddressOf ButtonToolClicked
                AddHandler CloseButton.Click, AddressOf aplBtnClose_Click
                Return CloseButton

            End Function

            Dim appMenu As New ApplicationMenu
            appMenu.Items.Add(CreateCloseButton(STR_RIBBON_BTN_CLOSE_APP))
            appMenu.Id = "AppMenu"

            ' The new menu replaces any earlier one, including an image set through AppIcon.
            Me.ApplicationMenu = appMenu

            blnResult = True

        Catch ex As Exception
            '定義体でのセットミス
            m_expNow = ex

        End Try

        Return blnResult

    End Function
#End Region

#End Region

    ''' <summary>
    ''' Compares each tab's Tag as text. CreateOneControl gives every tab a Tag.
    ''' </summary>
    Private Function GetRibbonTab(ByVal p_strId As String) As Control
        '存在する場合、対象のタブアイテムをリターン
        For Each tabItem As RibbonTabItem In MyBase.Tabs
            If tabItem.Tag.ToString = p_strId Then
                Return tabItem
            End If
        Next
        '存在しない場合、Nothingをリターン
        Return Nothing

    End Function

    ''' <summary>
    ''' Compares each group's Id as text. Only the groups of the given tab are searched.
    ''' </summary>
    Private Function GetRibbonGroup(ByVal p_strId As String, ByVal p_tabObj As RibbonTabItem) As Control
        '存在する場合、対象のグループをリターン
        For Each grpItem As RibbonGroup In p_tabObj.RibbonGroups
            If grpItem.Id.ToString = p_strId Then
                Return grpItem
            End If
        Next

        '存在しない場合、Nothingをリターン
        Return Nothing

    End Function

    ''' <summary>
    ''' Checks the group's direct items, and the children of each ToolVerticalWrapPanel one level
    ''' down, for a StackPanel tagged p_strId. Panels nested deeper are not searched. Nothing is
    ''' returned when no panel matches.
    ''' </summary>
    Private Function GetStackPanelInPanel(ByVal p_strId As String, ByVal p_rbnGrp As RibbonGroup) As StackPanel
        Dim FoundPanel As StackPanel = Nothing

        Dim MatchPanel = _
            Function(ByVal ctl As Object) As StackPanel
                If ctl.GetType Is GetType(StackPanel) Then
                    FoundPanel = CType(ctl, StackPanel)
                    If FoundPanel.Tag.ToString = p_strId Then
                        Return FoundPanel
                    End If
                End If
                Return Nothing
            End Function

        Try
            For Each item In p_rbnGrp.Items
                If TypeOf item Is ToolVerticalWrapPanel Then
                    For Each ctlChild In CType(item, ToolVerticalWrapPanel).Children

                        FoundPanel = MatchPanel(ctlChild)
                        If FoundPanel Is Nothing = False Then
                            Return FoundPanel
                        End If

                    Next

                Else

                    FoundPanel = MatchPanel(item)
                    If FoundPanel Is Nothing = False Then
                        Return FoundPanel
                    End If

                End If

            Next
        Catch ex As Exception
            m_expNow = ex
        End Try

        Return FoundPanel

    End Function

    ''' <summary>
    ''' Finds radio panels and plain RadioButtons inside a group. A match on a panel's Tag, or on
    ''' its ButtonGroup's Tag, returns the group itself. A RadioButton is matched by Name. Untagged
    ''' panels are skipped. On a match, the position of the item is stored in m_intIndexInGroup.
    ''' </summary>
    Private Function GetControlInPanel(ByVal p_strId As String, ByVal p_rbnGrp As RibbonGroup) As Control
        Dim FoundControl As Control = Nothing
        Dim CurrentPanel As StackPanel = Nothing
        Dim grbRet As ButtonGroup = Nothing

        Dim MatchControl = _
            Function(ByVal ctl As Object) As Control
                If ctl.GetType Is GetType(StackPanel) Then
                    CurrentPanel = CType(ctl, StackPanel)
                    If CurrentPanel.Tag Is Nothing Then
                        Return Nothing
                    End If

                    If CurrentPanel.Tag.ToString = p_strId Then
                        FoundControl = p_rbnGrp
                        Return FoundControl
                    End If

                    ' For a panel holding plain RadioButtons, every child is compared by Name. For
                    ' a panel whose first child is a ButtonGroup, the ButtonGroup's tag is checked
                    ' first.
                    For Each obj In CurrentPanel.Children
                        If obj.GetType Is GetType(RadioButton) Then
                            For Each rdoChild As RadioButton In CurrentPanel.Children
                                If rdoChild.Name = p_strId Then
                                    FoundControl = rdoChild
                                    Return FoundControl
                                End If
                            Next

                        ElseIf CurrentPanel.Children(0).GetType Is GetType(ButtonGroup) Then
                            grbRet = CType(CurrentPanel.Children(0), ButtonGroup)
                            If grbRet.Tag.ToString = p_strId Then
                                FoundControl = p_rbnGrp
                                Return FoundControl
                            End If

                            For Each rdoChild As RadioButton In grbRet.Children
                                If rdoChild.Name = p_strId Then
                                    FoundControl = rdoChild
                                    Return FoundControl
                                End If
                            Next
                        End If
                    Next
                End If
                Return Nothing
            End Function

        Try
            Dim intIdx As Integer = 0
            For Each item In p_rbnGrp.Items
                Dim intJdx As Integer = 0

                ' intIdx counts the group's items and intJdx the children of a wrap panel. The
                ' counter of the level that matched is stored, so the two are not comparable.
                If item.GetType = GetType(ToolVerticalWrapPanel) Then

                    For Each ctlChild In CType(item, ToolVerticalWrapPanel).Children

                        FoundControl = MatchControl(ctlChild)
                        If FoundControl Is Nothing = False Then
                            m_intIndexInGroup = intJdx
                            Return FoundControl

                        End If
                        intJdx = intJdx + 1
                    Next

                Else

                    FoundControl = MatchControl(item)
                    If FoundControl Is Nothing = False Then
                        m_intIndexInGroup = intIdx
                        Return FoundControl
                    End If

                End If
                intIdx = intIdx + 1
            Next
        Catch ex As Exception
            m_expNow = ex
        End Try

        '存在しない場合、Nothingをリターン
        Return FoundControl
    End Function

    ''' <summary>
    ''' Marks the right-button release as handled while the QAT is unusable, so it goes no further
    ''' along its route.
    ''' </summary>
    Private Sub RibbonMouseRightButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        If IsQatUseable = False Then
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Does the same for the Apps key, the keyboard context-menu key, so the right-click path and
    ''' the key path behave alike.
    ''' </summary>
    Private Sub RibbonKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)

        If IsQatUseable = False AndAlso e.Key = Key.Apps Then
            e.Handled = True
        End If

    End Sub


    ''' <summary>
    ''' Writes the toolbar as slash-separated ids with a leading slash. Tools bSave and gEdit give
    ''' /bSave/gEdit, which SetUseQAT splits again. Blank ids are dropped. Any error, such as a
    ''' toolbar item that is not a QatPlaceholderTool, discards the save.
    ''' </summary>
    Private Sub SaveQAT(ByVal sender As Object, ByVal e As System.EventArgs)

        Try
            Dim strConfg As String = ""
            For Each qat As QatPlaceholderTool In Me.QuickAccessToolbar.Items
                If Not String.IsNullOrWhiteSpace(qat.TargetId) Then
                    strConfg = strConfg & "/" & qat.TargetId
                End If
            Next

            QatConfigValue(m_strAsm) = strConfg

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes IsMinimized as "True" or "False", keyed by m_strAsm, for SetRibbonSize to read back
    ''' with CBool. Any exception drops the save silently, as in SaveQAT.
    ''' </summary>
    Private Sub SaveRibbonSize(ByVal sender As Object, ByVal e As System.EventArgs)

        Try
            MinimizedConfigValue(m_strAsm) = Me.IsMinimized.ToString

        Catch ex As Exception

        End Try
    End Sub

#End Region

#End Region

End Class
