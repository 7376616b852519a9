' Stand-in for the vendor's ribbon control (Infragistics.Windows.Ribbon): the tools that ComRibbon
' creates, written from its calls on plain WPF controls. Each shows the Caption it is given as its
' text, except the two editors, which keep it as set; KeyTip and SmallImage are kept as set.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports Infragistics.Windows.Editors

Namespace Ribbon

    ''' <summary>
    ''' What GetToolById looks for.
    ''' </summary>
    Friend Interface IRibbonTool
        Property Id As String
    End Interface

    Public Class ButtonTool
        Inherits Button
        Implements IRibbonTool

        Public Property Id As String Implements IRibbonTool.Id
        Public Property KeyTip As String
        Public Property SmallImage As ImageSource

        Public Property Caption As String
            Get
                Return TryCast(Me.Content, String)
            End Get
            Set(ByVal value As String)
                Me.Content = value
            End Set
        End Property
    End Class

    Public Class CheckBoxTool
        Inherits CheckBox
        Implements IRibbonTool

        Public Property Id As String Implements IRibbonTool.Id
        Public Property KeyTip As String
        Public Property SmallImage As ImageSource

        Public Property Caption As String
            Get
                Return TryCast(Me.Content, String)
            End Get
            Set(ByVal value As String)
                Me.Content = value
            End Set
        End Property
    End Class

    Public Class RadioButtonTool
        Inherits RadioButton
        Implements IRibbonTool

        Public Property Id As String Implements IRibbonTool.Id
        Public Property KeyTip As String
        Public Property SmallImage As ImageSource
    End Class

    ''' <summary>
    ''' A button that drops its Items down below it when clicked.
    ''' </summary>
    Public Class MenuTool
        Inherits Button
        Implements IRibbonTool

        Private ReadOnly m_mnuDrop As New ContextMenu

        Public Property Id As String Implements IRibbonTool.Id
        Public Property KeyTip As String
        Public Property SmallImage As ImageSource

        Public Sub New()
            m_mnuDrop.PlacementTarget = Me
            m_mnuDrop.Placement = PlacementMode.Bottom
            ' A click on one of its buttons closes the drop-down.
            m_mnuDrop.AddHandler(ButtonBase.ClickEvent, New RoutedEventHandler(Sub(sender, e) m_mnuDrop.IsOpen = False))
        End Sub

        Public Property Caption As String
            Get
                Return TryCast(Me.Content, String)
            End Get
            Set(ByVal value As String)
                Me.Content = value
            End Set
        End Property

        Public ReadOnly Property Items As ItemCollection
            Get
                Return m_mnuDrop.Items
            End Get
        End Property

        Protected Overrides Sub OnClick()
            MyBase.OnClick()
            m_mnuDrop.IsOpen = True
        End Sub
    End Class

    Public Class TextEditorTool
        Inherits TextBox
        Implements IRibbonTool

        Public Property Id As String Implements IRibbonTool.Id
        Public Property KeyTip As String
        Public Property Caption As String

        Public Sub New()
            Me.MinWidth = 100
        End Sub

        Public ReadOnly Property TextLength As Integer
            Get
                Return Me.Text.Length
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A combo of ComboBoxDataItems, each shown by its DisplayText.
    ''' </summary>
    Public Class ComboEditorTool
        Inherits ComboBox
        Implements IRibbonTool

        Public Property Id As String Implements IRibbonTool.Id
        Public Property KeyTip As String
        Public Property Caption As String

        Public Event SelectedItemChanged As RoutedPropertyChangedEventHandler(Of Object)

        Public Sub New()
            Me.DisplayMemberPath = "DisplayText"
            Me.MinWidth = 100
        End Sub

        ''' <summary>
        ''' The Value of the selected item. Setting it selects the item with that Value, or none.
        ''' </summary>
        Public Property Value As Object
            Get
                Dim itmSelected As ComboBoxDataItem = TryCast(Me.SelectedItem, ComboBoxDataItem)
                Return If(itmSelected Is Nothing, Nothing, itmSelected.Value)
            End Get
            Set(ByVal p_objValue As Object)
                Me.SelectedItem = Me.Items.OfType(Of ComboBoxDataItem).FirstOrDefault(Function(itm) Equals(itm.Value, p_objValue))
            End Set
        End Property

        Protected Overrides Sub OnSelectionChanged(ByVal e As SelectionChangedEventArgs)
            MyBase.OnSelectionChanged(e)
            Dim objOld As Object = If(e.RemovedItems.Count > 0, e.RemovedItems(0), Nothing)
            RaiseEvent SelectedItemChanged(Me, New RoutedPropertyChangedEventArgs(Of Object)(objOld, Me.SelectedItem))
        End Sub
    End Class

End Namespace
