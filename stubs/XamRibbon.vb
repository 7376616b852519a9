' Stand-in for the vendor's ribbon control (Infragistics.Windows.Ribbon): written from ComRibbon's
' calls, with only the members it uses, on plain WPF controls. It has no drawing, theme or key-tip
' overlay of its own; KeyTip, SmallImage and ToolTip are kept as set.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Ribbon

    ''' <summary>
    ''' The ribbon: the application menu and the quick access toolbar on top, the tabs below.
    ''' </summary>
    Public Class XamRibbon
        Inherits DockPanel

        Private ReadOnly m_pnlTop As New StackPanel With {.Orientation = Orientation.Horizontal}
        Private m_appMenu As ApplicationMenu
        Private m_blnIsMinimized As Boolean

        Public ReadOnly Property QuickAccessToolbar As New QuickAccessToolbar
        Public ReadOnly Property Tabs As New ObservableCollection(Of RibbonTabItem)

        Public Sub New()
            DockPanel.SetDock(m_pnlTop, Dock.Top)
            m_pnlTop.Children.Add(QuickAccessToolbar)
            Me.Children.Add(m_pnlTop)
            Me.Children.Add(New TabControl With {.ItemsSource = Tabs})
            ' A tab added while minimized hides its groups too.
            AddHandler Tabs.CollectionChanged, Sub(sender, e) IsMinimized = m_blnIsMinimized
        End Sub

        Public Property ApplicationMenu As ApplicationMenu
            Get
                Return m_appMenu
            End Get
            Set(ByVal value As ApplicationMenu)
                If m_appMenu IsNot Nothing Then
                    m_pnlTop.Children.Remove(m_appMenu)
                End If
                m_appMenu = value
                m_pnlTop.Children.Insert(0, value)
            End Set
        End Property

        ''' <summary>
        ''' True hides the groups of every tab and keeps the tab headers.
        ''' </summary>
        Public Property IsMinimized As Boolean
            Get
                Return m_blnIsMinimized
            End Get
            Set(ByVal value As Boolean)
                m_blnIsMinimized = value
                For Each tabItem As RibbonTabItem In Tabs
                    CType(tabItem.Content, UIElement).Visibility = If(value, Visibility.Collapsed, Visibility.Visible)
                Next
            End Set
        End Property

        ''' <summary>
        ''' Searches the application menu and every group, with the panels and menus inside them, for
        ''' the tool whose Id is p_strId; Nothing when there is none.
        ''' </summary>
        Public Function GetToolById(ByVal p_strId As String) As FrameworkElement
            Dim lstItems As New List(Of Object)
            If m_appMenu IsNot Nothing Then
                lstItems.Add(m_appMenu)
            End If
            For Each tabItem As RibbonTabItem In Tabs
                For Each grpItem As RibbonGroup In tabItem.RibbonGroups
                    lstItems.AddRange(grpItem.Items.Cast(Of Object))
                Next
            Next

            ' The list grows while it is read, so what panels and menus hold is searched as well.
            Dim intIdx As Integer = 0
            Do While intIdx < lstItems.Count
                Dim objItem As Object = lstItems(intIdx)
                If TypeOf objItem Is IRibbonTool AndAlso CType(objItem, IRibbonTool).Id = p_strId Then
                    Return CType(objItem, FrameworkElement)
                End If
                If TypeOf objItem Is Panel Then
                    lstItems.AddRange(CType(objItem, Panel).Children.Cast(Of Object))
                ElseIf TypeOf objItem Is MenuTool Then
                    lstItems.AddRange(CType(objItem, MenuTool).Items.Cast(Of Object))
                End If
                intIdx += 1
            Loop
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' A tab that shows its groups side by side. The groups are the tab's logical children, so a
    ''' group's Parent is its tab.
    ''' </summary>
    Public Class RibbonTabItem
        Inherits TabItem

        Public Property KeyTip As String
        Public ReadOnly Property RibbonGroups As New ObservableCollection(Of RibbonGroup)

        Public Sub New()
            Dim fefPanel As New FrameworkElementFactory(GetType(StackPanel))
            fefPanel.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal)
            ' The fixed height lets a ToolVerticalWrapPanel wrap into columns.
            Me.Content = New ItemsControl With {.ItemsSource = RibbonGroups, .Height = 90,
                                                .ItemsPanel = New ItemsPanelTemplate(fefPanel)}
            AddHandler RibbonGroups.CollectionChanged, AddressOf RibbonGroupsChanged
        End Sub

        Private Sub RibbonGroupsChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
            If e.NewItems Is Nothing Then Return
            For Each grpItem As RibbonGroup In e.NewItems
                Me.AddLogicalChild(grpItem)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A group: its items side by side, its caption under them. What is added to Items has the group
    ''' as Parent.
    ''' </summary>
    Public Class RibbonGroup
        Inherits ItemsControl

        Private Shared ReadOnly s_tmpGroup As ControlTemplate = CreateTemplate()

        Public Property Id As String
        Public Property Caption As String
        Public Property SmallImage As ImageSource

        Public Sub New()
            Me.Template = s_tmpGroup
        End Sub

        Private Shared Function CreateTemplate() As ControlTemplate
            Dim fefCaption As New FrameworkElementFactory(GetType(TextBlock))
            fefCaption.SetValue(DockPanel.DockProperty, Dock.Bottom)
            fefCaption.SetValue(HorizontalAlignmentProperty, HorizontalAlignment.Center)
            fefCaption.SetBinding(TextBlock.TextProperty, New Binding("Caption") With {.RelativeSource = RelativeSource.TemplatedParent})
            Dim fefItems As New FrameworkElementFactory(GetType(StackPanel))
            fefItems.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal)
            fefItems.SetValue(Panel.IsItemsHostProperty, True)
            Dim fefGroup As New FrameworkElementFactory(GetType(DockPanel))
            fefGroup.SetValue(MarginProperty, New Thickness(4, 0, 4, 0))
            fefGroup.AppendChild(fefCaption)
            fefGroup.AppendChild(fefItems)
            Return New ControlTemplate(GetType(RibbonGroup)) With {.VisualTree = fefGroup}
        End Function
    End Class

    Public Enum RibbonPanelVerticalToolAlignment
        Top
        Center
    End Enum

    ''' <summary>
    ''' Stacks its tools top to bottom and wraps into columns where the group's height runs out.
    ''' </summary>
    Public Class ToolVerticalWrapPanel
        Inherits WrapPanel

        Private m_enmAlignment As RibbonPanelVerticalToolAlignment

        Public Sub New()
            Me.Orientation = Orientation.Vertical
        End Sub

        ''' <summary>
        ''' Center centers the tools in the group's height; Top, the default, starts them at the top.
        ''' </summary>
        Public Property VerticalToolAlignment As RibbonPanelVerticalToolAlignment
            Get
                Return m_enmAlignment
            End Get
            Set(ByVal value As RibbonPanelVerticalToolAlignment)
                m_enmAlignment = value
                Me.VerticalAlignment = If(value = RibbonPanelVerticalToolAlignment.Center, VerticalAlignment.Center, VerticalAlignment.Stretch)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A panel of RadioButtonTools, of which one is checked at a time.
    ''' </summary>
    Public Class ButtonGroup
        Inherits StackPanel
    End Class

    Public Class QuickAccessToolbar
        Inherits ToolBar
    End Class

    Public Enum QatPlaceholderToolType
        Tool
        RibbonGroup
    End Enum

    ''' <summary>
    ''' Holds a tool's or a group's place in the quick access toolbar, shown by the target's id.
    ''' </summary>
    Public Class QatPlaceholderTool
        Inherits TextBlock

        Public Property TargetType As QatPlaceholderToolType

        Public Property TargetId As String
            Get
                Return Me.Text
            End Get
            Set(ByVal value As String)
                Me.Text = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The application menu: a button that drops down its ButtonTools and shows Image.
    ''' </summary>
    Public Class ApplicationMenu
        Inherits MenuTool

        Private m_imgSource As ImageSource

        Public Sub New()
            ' Keeps the button clickable before an image is set.
            Me.MinWidth = 24
            Me.MinHeight = 22
        End Sub

        Public Property Image As ImageSource
            Get
                Return m_imgSource
            End Get
            Set(ByVal value As ImageSource)
                m_imgSource = value
                Me.Content = New System.Windows.Controls.Image With {.Source = value, .Width = 16, .Height = 16}
            End Set
        End Property
    End Class

End Namespace
