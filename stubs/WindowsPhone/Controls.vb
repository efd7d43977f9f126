' Stand-in for the phone platform: the Silverlight controls that the app's pages use.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Windows.Controls.Primitives

Namespace System.Windows.Controls

    ''' <summary>
    ''' Children that know their parent, so they inherit its DataContext.
    ''' </summary>
    Public Class UIElementCollection
        Inherits Collection(Of FrameworkElement)
        ''' <summary>
        ''' Silverlight's UIElementCollection holds UIElement, while this one takes only
        ''' FrameworkElement.
        ''' </summary>
        Private ReadOnly _owner As FrameworkElement

        Friend Sub New(owner As FrameworkElement)
            _owner = owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As FrameworkElement)
            MyBase.InsertItem(index, item)
            item.Parent = _owner
        End Sub
    End Class

    Public MustInherit Class Panel
        Inherits FrameworkElement
        Public ReadOnly Property Children As UIElementCollection

        Protected Sub New()
            Children = New UIElementCollection(Me)
        End Sub

        Friend Overrides Function LogicalChildren() As IEnumerable(Of FrameworkElement)
            Return Children.Concat(MyBase.LogicalChildren())
        End Function
    End Class

    Public Class Grid
        Inherits Panel
    End Class

    Public Class StackPanel
        Inherits Panel
    End Class

    Public Class ContentControl
        Inherits FrameworkElement
        Private _content As Object

        Public Property Content As Object
            Get
                Return _content
            End Get
            Set(value As Object)
                _content = value
                Dim element = TryCast(value, FrameworkElement)
                If element IsNot Nothing Then element.Parent = Me
            End Set
        End Property

        Friend Overrides Function LogicalChildren() As IEnumerable(Of FrameworkElement)
            Dim element = TryCast(_content, FrameworkElement)
            If element Is Nothing Then Return MyBase.LogicalChildren()
            Return MyBase.LogicalChildren().Append(element)
        End Function

        Friend Overrides Sub Show(lines As List(Of String))
            If _content IsNot Nothing AndAlso TypeOf _content IsNot FrameworkElement Then lines.Add(_content.ToString())
            MyBase.Show(lines)
        End Sub
    End Class

    Public Class UserControl
        Inherits ContentControl

        ''' <summary>
        ''' Loads the class's own XAML file, as a phone build's generated code does.
        ''' </summary>
        Protected Sub InitializeComponent()
            Application.LoadComponent(Me, New Uri("/" & Me.GetType().Assembly.GetName().Name & ";component/" & Me.GetType().Name & ".xaml", UriKind.Relative))
        End Sub
    End Class

    Public Class ScrollViewer
        Inherits ContentControl
    End Class

    Public Class Button
        Inherits ButtonBase
    End Class

    Public Class TextBlock
        Inherits FrameworkElement
        Public Property Text As String
        Public Property FontWeight As FontWeight

        Friend Overrides Sub Show(lines As List(Of String))
            If String.IsNullOrEmpty(Text) Then Return
            lines.Add(If(FontWeight.Weight >= 700, "**" & Text & "**", Text))
        End Sub
    End Class

    Public Class Image
        Inherits FrameworkElement
        Public Property Source As Uri

        Friend Overrides Sub Show(lines As List(Of String))
            If Source IsNot Nothing Then lines.Add("<" & Source.OriginalString & ">")
        End Sub
    End Class

    ''' <summary>
    ''' Holds the Items that the XAML gives, or makes one element from ItemTemplate for each item
    ''' of ItemsSource, with the item as its DataContext, and makes them anew when the collection
    ''' changes.
    ''' </summary>
    Public Class ItemsControl
        Inherits FrameworkElement
        Private _itemsSource As IEnumerable
        Friend ReadOnly Containers As New List(Of FrameworkElement)
        Public ReadOnly Property Items As UIElementCollection

        Public Sub New()
            Items = New UIElementCollection(Me)
        End Sub

        Public Property ItemTemplate As DataTemplate

        Public Property ItemsSource As IEnumerable
            Get
                Return _itemsSource
            End Get
            Set(value As IEnumerable)
                ' Silverlight throws when ItemsSource is set while Items has entries. This stub
                ' has no such check and keeps both.
                If value Is _itemsSource Then Return
                Dim old = TryCast(_itemsSource, INotifyCollectionChanged)
                If old IsNot Nothing Then RemoveHandler old.CollectionChanged, AddressOf ItemsChanged
                _itemsSource = value
                Dim changing = TryCast(value, INotifyCollectionChanged)
                If changing IsNot Nothing Then AddHandler changing.CollectionChanged, AddressOf ItemsChanged
                ItemsChanged(Me, Nothing)
            End Set
        End Property

        Private Sub ItemsChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            ' Any change rebuilds every element here, so elements made from the template lose
            ' their state, whereas Silverlight's ItemsControl adds or removes only the containers
            ' of the changed items.
            Containers.Clear()
            If _itemsSource Is Nothing Then Return
            For Each item In _itemsSource
                Dim element = If(ItemTemplate?.LoadContent(), New TextBlock With {.Text = item?.ToString()})
                element.DataContext = item
                element.Parent = Me
                Containers.Add(element)
            Next
        End Sub

        Friend Overrides Function LogicalChildren() As IEnumerable(Of FrameworkElement)
            Return Items.Concat(Containers).Concat(MyBase.LogicalChildren())
        End Function

        Friend Overrides Sub Show(lines As List(Of String))
            For i = 0 To Containers.Count - 1
                lines.Add(i + 1 & ". " & String.Join("  ", Containers(i).Lines()))
            Next
        End Sub
    End Class

    Public Class ListBox
        Inherits ItemsControl
    End Class

    ''' <summary>
    ''' The XAML of one item, built anew for each item.
    ''' </summary>
    Public Class DataTemplate
        Private ReadOnly _xaml As Xml.XmlElement
        Private ReadOnly _root As Object

        Friend Sub New(xaml As Xml.XmlElement, root As Object)
            _xaml = xaml
            _root = root
        End Sub

        Public Function LoadContent() As FrameworkElement
            ' Silverlight's LoadContent returns a DependencyObject, while this one gives a
            ' FrameworkElement built from the template's first child element.
            Return WindowsPhone.Xaml.Build(_xaml.ChildNodes.OfType(Of Xml.XmlElement)().First(), _root, False)
        End Function
    End Class

    Public Class SelectionChangedEventArgs
        Inherits RoutedEventArgs
        ''' <summary>
        ''' Silverlight's constructor takes the removed items first, and its args also carry
        ''' RemovedItems. This stub keeps only the added items.
        ''' </summary>
        Public Sub New(addedItems As IList)
            Me.AddedItems = addedItems
        End Sub
        Public ReadOnly Property AddedItems As IList
    End Class
End Namespace

Namespace System.Windows.Controls.Primitives
    Public Class ButtonBase
        Inherits ContentControl
        Public Property IsEnabled As Boolean = True
        Public Event Click As EventHandler(Of RoutedEventArgs)

        ''' <summary>
        ''' A disabled button does nothing.
        ''' </summary>
        Friend Sub Tap()
            If IsEnabled Then RaiseEvent Click(Me, New RoutedEventArgs)
        End Sub

        ''' <summary>
        ''' What the button's content reads, its images left out.
        ''' </summary>
        Friend Function Caption() As String
            Return String.Join(" ", ContentLines().Where(Function(l) Not l.StartsWith("<")))
        End Function

        Friend Overrides Sub Show(lines As List(Of String))
            lines.Add("[ " & String.Join(" ", ContentLines()) & " ]" & If(IsEnabled, "", " disabled"))
        End Sub

        Private Function ContentLines() As List(Of String)
            Dim lines As New List(Of String)
            MyBase.Show(lines)
            Return lines
        End Function
    End Class
End Namespace
