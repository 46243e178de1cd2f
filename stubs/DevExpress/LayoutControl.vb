' Stand-in for DevExpress WPF, namespace DevExpress.Xpf.LayoutControl: groups lay out their children
' as a stack, a group box or tabs; the layout control writes its arrangement to XML and reads it
' back, raising WriteElementToXML and ReadElementFromXML for each named element.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Windows.Markup
Imports System.Xml

Namespace DevExpress.Xpf.LayoutControl

    Public Class FrameworkElements
        Inherits ObjectModel.ObservableCollection(Of FrameworkElement)
    End Class

    Public Enum LayoutGroupView
        Group
        GroupBox
        Tabs
    End Enum

    Public Enum LayoutItemLabelPosition
        Left
        Top
    End Enum

    ''' <summary>A group of layout elements, shown one after another, in a group box, or as tabs.</summary>
    <ContentProperty("Children")>
    Public Class LayoutGroup
        Inherits ContentControl

        Public Shared ReadOnly ViewProperty As DependencyProperty = DependencyProperty.Register("View", GetType(LayoutGroupView), GetType(LayoutGroup), New PropertyMetadata(LayoutGroupView.Group, AddressOf OnLayoutChanged))
        Public Shared ReadOnly OrientationProperty As DependencyProperty = DependencyProperty.Register("Orientation", GetType(Orientation), GetType(LayoutGroup), New PropertyMetadata(Orientation.Horizontal, AddressOf OnLayoutChanged))
        Public Shared ReadOnly HeaderProperty As DependencyProperty = DependencyProperty.Register("Header", GetType(Object), GetType(LayoutGroup))

        Public ReadOnly Property Children As New FrameworkElements

        Private Tabs As TabControl

        Public Sub New()
            AddHandler Children.CollectionChanged, Sub() Arrange()
            Arrange()
        End Sub

        Public Property View As LayoutGroupView
            Get
                Return CType(GetValue(ViewProperty), LayoutGroupView)
            End Get
            Set(value As LayoutGroupView)
                SetValue(ViewProperty, value)
            End Set
        End Property

        Public Property Orientation As Orientation
            Get
                Return CType(GetValue(OrientationProperty), Orientation)
            End Get
            Set(value As Orientation)
                SetValue(OrientationProperty, value)
            End Set
        End Property

        ''' <summary>The caption of the group box, or of the tab that shows this group.</summary>
        Public Property Header As Object
            Get
                Return GetValue(HeaderProperty)
            End Get
            Set(value As Object)
                SetValue(HeaderProperty, value)
            End Set
        End Property

        ''' <summary>Shows the tab of that child, when this group shows tabs.</summary>
        Public Sub SelectTab(child As FrameworkElement)
            If Tabs Is Nothing Then Return
            Dim index = Children.IndexOf(child)
            If index >= 0 Then Tabs.SelectedIndex = index
        End Sub

        Private Shared Sub OnLayoutChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            CType(d, LayoutGroup).Arrange()
        End Sub

        ''' <summary>Hosts the children anew for the current view.</summary>
        Private Sub Arrange()
            Dim selected = If(Tabs Is Nothing, -1, Tabs.SelectedIndex)
            DetachChildren(Content)
            Tabs = Nothing
            If View = LayoutGroupView.Tabs Then
                Tabs = New TabControl
                For Each child In Children
                    Dim tab As New TabItem With {.Content = child}
                    If TypeOf child Is LayoutGroup Then tab.SetBinding(HeaderedContentControl.HeaderProperty, New Binding("Header") With {.Source = child})
                    Tabs.Items.Add(tab)
                Next
                Tabs.SelectedIndex = If(selected >= 0 AndAlso selected < Children.Count, selected, If(Children.Count > 0, 0, -1))
                Content = Tabs
                Return
            End If
            Dim panel As New StackPanel With {.Orientation = Orientation}
            For Each child In Children
                panel.Children.Add(child)
            Next
            If View = LayoutGroupView.GroupBox Then
                Dim box As New GroupBox With {.Content = panel}
                box.SetBinding(HeaderedContentControl.HeaderProperty, New Binding("Header") With {.Source = Me})
                Content = box
            Else
                Content = panel
            End If
        End Sub

        Private Shared Sub DetachChildren(host As Object)
            If TypeOf host Is GroupBox Then host = CType(host, GroupBox).Content
            If TypeOf host Is Panel Then CType(host, Panel).Children.Clear()
            If TypeOf host Is TabControl Then
                For Each page In CType(host, TabControl).Items.OfType(Of TabItem)()
                    page.Content = Nothing
                Next
            End If
        End Sub
    End Class

    ''' <summary>A labelled element of a layout; the label stands left of the content or on top of it.</summary>
    Public Class LayoutItem
        Inherits ContentControl

        Public Shared ReadOnly LabelProperty As DependencyProperty = DependencyProperty.Register("Label", GetType(Object), GetType(LayoutItem))
        Public Shared ReadOnly LabelPositionProperty As DependencyProperty = DependencyProperty.Register("LabelPosition", GetType(LayoutItemLabelPosition), GetType(LayoutItem), New PropertyMetadata(LayoutItemLabelPosition.Left, AddressOf OnLabelPositionChanged))

        Private Shared ReadOnly LeftTemplate As ControlTemplate = MakeTemplate(Dock.Left)
        Private Shared ReadOnly TopTemplate As ControlTemplate = MakeTemplate(Dock.Top)

        Public Sub New()
            Template = LeftTemplate
        End Sub

        Public Property Label As Object
            Get
                Return GetValue(LabelProperty)
            End Get
            Set(value As Object)
                SetValue(LabelProperty, value)
            End Set
        End Property

        Public Property LabelPosition As LayoutItemLabelPosition
            Get
                Return CType(GetValue(LabelPositionProperty), LayoutItemLabelPosition)
            End Get
            Set(value As LayoutItemLabelPosition)
                SetValue(LabelPositionProperty, value)
            End Set
        End Property

        Private Shared Sub OnLabelPositionChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            CType(d, LayoutItem).Template = If(CType(e.NewValue, LayoutItemLabelPosition) = LayoutItemLabelPosition.Top, TopTemplate, LeftTemplate)
        End Sub

        Private Shared Function MakeTemplate(dock As Dock) As ControlTemplate
            Dim root As New FrameworkElementFactory(GetType(DockPanel))
            Dim label As New FrameworkElementFactory(GetType(ContentPresenter))
            label.SetValue(DockPanel.DockProperty, dock)
            label.SetValue(FrameworkElement.MarginProperty, New Thickness(0, 0, 4, 2))
            label.SetValue(FrameworkElement.VerticalAlignmentProperty, If(dock = Dock.Left, VerticalAlignment.Center, VerticalAlignment.Top))
            label.SetValue(ContentPresenter.ContentProperty, New TemplateBindingExtension(LabelProperty))
            root.AppendChild(label)
            root.AppendChild(New FrameworkElementFactory(GetType(ContentPresenter)))
            Return New ControlTemplate(GetType(LayoutItem)) With {.VisualTree = root}
        End Function
    End Class

    ''' <summary>Several elements side by side in one place of a layout.</summary>
    Public Class LayoutItemPanel
        Inherits WrapPanel
    End Class

    Public Class LayoutControlSelectionChangedEventArgs
        Inherits EventArgs

        Public ReadOnly Property SelectedElements As FrameworkElements

        Public Sub New(selectedElements As FrameworkElements)
            Me.SelectedElements = selectedElements
        End Sub
    End Class

    Public Class LayoutControlReadElementFromXMLEventArgs
        Inherits EventArgs

        Public ReadOnly Property Element As FrameworkElement
        Public ReadOnly Property Xml As XmlReader

        Public Sub New(element As FrameworkElement, xml As XmlReader)
            Me.Element = element
            Me.Xml = xml
        End Sub
    End Class

    Public Class LayoutControlWriteElementToXMLEventArgs
        Inherits EventArgs

        Public ReadOnly Property Element As FrameworkElement
        Public ReadOnly Property Xml As XmlWriter

        Public Sub New(element As FrameworkElement, xml As XmlWriter)
            Me.Element = element
            Me.Xml = xml
        End Sub
    End Class

    ''' <summary>Selects elements while the layout is customized.</summary>
    Public Class LayoutControlCustomizationController
        Public Event SelectionChanged As EventHandler(Of LayoutControlSelectionChangedEventArgs)

        Public ReadOnly Property SelectedElements As New FrameworkElements

        Friend Sub [Select](element As FrameworkElement)
            SelectedElements.Clear()
            If element IsNot Nothing Then SelectedElements.Add(element)
            RaiseEvent SelectionChanged(Me, New LayoutControlSelectionChangedEventArgs(SelectedElements))
        End Sub
    End Class

    Public Class LayoutControlController
        Public Event IsCustomizationChanged As EventHandler

        Public ReadOnly Property CustomizationController As New LayoutControlCustomizationController

        Friend Sub RaiseIsCustomizationChanged(control As LayoutControl)
            RaiseEvent IsCustomizationChanged(control, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>
    ''' The root group of a layout. In customization a click selects the layout element under the
    ''' mouse. Its arrangement (groups, their view, orientation and header, the order of the named
    ''' elements) is written to and read from XML.
    ''' </summary>
    Public Class LayoutControl
        Inherits LayoutGroup

        Public Shared ReadOnly IsCustomizationProperty As DependencyProperty = DependencyProperty.Register("IsCustomization", GetType(Boolean), GetType(LayoutControl), New PropertyMetadata(False, AddressOf OnIsCustomizationChanged))
        ''' <summary>
        ''' These attached properties are only stored and read back in this stub, and nothing here
        ''' sizes an element by them; in DevExpress, setting them to true lets the user resize the
        ''' element with the mouse.
        ''' </summary>
        Public Shared ReadOnly AllowHorizontalSizingProperty As DependencyProperty = DependencyProperty.RegisterAttached("AllowHorizontalSizing", GetType(Boolean), GetType(LayoutControl))
        Public Shared ReadOnly AllowVerticalSizingProperty As DependencyProperty = DependencyProperty.RegisterAttached("AllowVerticalSizing", GetType(Boolean), GetType(LayoutControl))

        Private Const ElementTag As String = "Element"

        Public Event ReadElementFromXML As EventHandler(Of LayoutControlReadElementFromXMLEventArgs)
        Public Event WriteElementToXML As EventHandler(Of LayoutControlWriteElementToXMLEventArgs)

        Public ReadOnly Property Controller As New LayoutControlController

        ''' <summary>Elements of the layout that are not shown.</summary>
        Public ReadOnly Property AvailableItems As New FrameworkElements

        Public Sub New()
            Orientation = Orientation.Vertical
        End Sub

        Public Property IsCustomization As Boolean
            Get
                Return CBool(GetValue(IsCustomizationProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsCustomizationProperty, value)
            End Set
        End Property

        Public Shared Sub SetAllowHorizontalSizing(element As DependencyObject, value As Boolean)
            element.SetValue(AllowHorizontalSizingProperty, value)
        End Sub

        Public Shared Function GetAllowHorizontalSizing(element As DependencyObject) As Boolean
            Return CBool(element.GetValue(AllowHorizontalSizingProperty))
        End Function

        Public Shared Sub SetAllowVerticalSizing(element As DependencyObject, value As Boolean)
            element.SetValue(AllowVerticalSizingProperty, value)
        End Sub

        Public Shared Function GetAllowVerticalSizing(element As DependencyObject) As Boolean
            Return CBool(element.GetValue(AllowVerticalSizingProperty))
        End Function

        Private Shared Sub OnIsCustomizationChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim control = CType(d, LayoutControl)
            control.Controller.RaiseIsCustomizationChanged(control)
            If Not CBool(e.NewValue) Then control.Controller.CustomizationController.Select(Nothing)
        End Sub

        ''' <summary>
        ''' In customization this stub only selects: the click picks the nearest LayoutItem or
        ''' LayoutGroup above the clicked element and is marked handled. In DevExpress,
        ''' customization also lets the user drag elements to new places in the layout, which
        ''' nothing here supports.
        ''' </summary>
        Protected Overrides Sub OnPreviewMouseLeftButtonDown(e As MouseButtonEventArgs)
            MyBase.OnPreviewMouseLeftButtonDown(e)
            If Not IsCustomization Then Return
            Dim source = TryCast(e.OriginalSource, DependencyObject)
            While source IsNot Nothing AndAlso source IsNot Me
                If TypeOf source Is LayoutItem OrElse TypeOf source Is LayoutGroup Then
                    Controller.CustomizationController.Select(CType(source, FrameworkElement))
                    e.Handled = True
                    Return
                End If
                source = If(TypeOf source Is Visual, VisualTreeHelper.GetParent(source), LogicalTreeHelper.GetParent(source))
            End While
        End Sub

        Public Sub WriteToXML(xml As XmlWriter)
            xml.WriteStartElement("Layout")
            WriteGroup(Me, xml)
            xml.WriteEndElement()
        End Sub

        Private Sub WriteGroup(group As LayoutGroup, xml As XmlWriter)
            For Each child In group.Children
                If String.IsNullOrEmpty(child.Name) Then Continue For
                xml.WriteStartElement(ElementTag)
                xml.WriteAttributeString("ID", child.Name)
                Dim childGroup = TryCast(child, LayoutGroup)
                If childGroup IsNot Nothing Then
                    xml.WriteAttributeString("View", childGroup.View.ToString())
                    xml.WriteAttributeString("Orientation", childGroup.Orientation.ToString())
                End If
                RaiseEvent WriteElementToXML(Me, New LayoutControlWriteElementToXMLEventArgs(child, xml))
                If childGroup IsNot Nothing Then WriteGroup(childGroup, xml)
                xml.WriteEndElement()
            Next
        End Sub

        ''' <summary>
        ''' Moves the named elements into the groups and order the XML gives; a group's elements
        ''' that the XML leaves out go to AvailableItems.
        ''' </summary>
        Public Sub ReadFromXML(xml As XmlReader)
            Dim known As New Dictionary(Of String, FrameworkElement)
            CollectElements(Me, known)
            For Each item In AvailableItems
                If Not String.IsNullOrEmpty(item.Name) Then known(item.Name) = item
            Next
            xml.MoveToContent()
            If xml.IsEmptyElement Then Return
            xml.ReadStartElement()
            ReadGroup(Me, xml, known)
        End Sub

        Private Sub ReadGroup(group As LayoutGroup, xml As XmlReader, known As Dictionary(Of String, FrameworkElement))
            Dim order As New List(Of FrameworkElement)
            While xml.MoveToContent() = XmlNodeType.Element
                Dim element As FrameworkElement = Nothing
                If known.TryGetValue(If(xml.GetAttribute("ID"), ""), element) Then
                    Dim childGroup = TryCast(element, LayoutGroup)
                    If childGroup IsNot Nothing Then
                        Dim view As LayoutGroupView, orientation As Orientation
                        If [Enum].TryParse(xml.GetAttribute("View"), view) Then childGroup.View = view
                        If [Enum].TryParse(xml.GetAttribute("Orientation"), orientation) Then childGroup.Orientation = orientation
                    End If
                    RaiseEvent ReadElementFromXML(Me, New LayoutControlReadElementFromXMLEventArgs(element, xml))
                    order.Add(element)
                End If
                Dim empty = xml.IsEmptyElement
                If TypeOf element Is LayoutGroup AndAlso Not empty Then
                    xml.ReadStartElement()
                    ReadGroup(CType(element, LayoutGroup), xml, known)
                Else
                    xml.Skip()
                End If
            End While
            If xml.NodeType = XmlNodeType.EndElement Then xml.ReadEndElement()
            For Each old In group.Children.Where(Function(c) Not order.Contains(c) AndAlso Not String.IsNullOrEmpty(c.Name)).ToList()
                group.Children.Remove(old)
                AvailableItems.Add(old)
            Next
            For index = 0 To order.Count - 1
                Dim element = order(index)
                Dim from = FindGroup(Me, element)
                If from IsNot Nothing Then from.Children.Remove(element)
                AvailableItems.Remove(element)
                group.Children.Insert(Math.Min(index, group.Children.Count), element)
            Next
        End Sub

        Private Shared Sub CollectElements(group As LayoutGroup, known As Dictionary(Of String, FrameworkElement))
            For Each child In group.Children
                If Not String.IsNullOrEmpty(child.Name) Then known(child.Name) = child
                If TypeOf child Is LayoutGroup Then CollectElements(CType(child, LayoutGroup), known)
            Next
        End Sub

        Private Shared Function FindGroup(group As LayoutGroup, element As FrameworkElement) As LayoutGroup
            If group.Children.Contains(element) Then Return group
            For Each child In group.Children.OfType(Of LayoutGroup)()
                Dim found = FindGroup(child, element)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>Reads and writes one dependency property of an element as an attribute of its layout XML.</summary>
    Public Module LayoutControlXmlExtensions
        <Extension>
        Public Sub WritePropertyToXML(element As FrameworkElement, xml As XmlWriter, [property] As DependencyProperty, propertyName As String)
            Dim value = element.GetValue([property])
            If value Is Nothing Then Return
            xml.WriteAttributeString(propertyName, TypeDescriptor.GetConverter(value.GetType()).ConvertToInvariantString(value))
        End Sub

        <Extension>
        Public Sub ReadPropertyFromXML(element As FrameworkElement, xml As XmlReader, [property] As DependencyProperty, propertyName As String, propertyType As Type)
            Dim text = xml.GetAttribute(propertyName)
            If text Is Nothing Then Return
            element.SetValue([property], TypeDescriptor.GetConverter(propertyType).ConvertFromInvariantString(text))
        End Sub
    End Module

End Namespace
