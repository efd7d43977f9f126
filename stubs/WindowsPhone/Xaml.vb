' Stand-in for the phone platform: builds a XAML file's elements, as a phone's XAML parser does.
Imports System.Globalization
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Xml
Imports Microsoft.Phone.Controls

Namespace WindowsPhone
    Friend Module Xaml
        Private Const XamlNamespace = "http://schemas.microsoft.com/winfx/2006/xaml"
        Private Const PresentationNamespace = "http://schemas.microsoft.com/winfx/2006/xaml/presentation"
        Private Const Members = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

        Private Function Read(assembly As Assembly, resource As String) As XmlElement
            Using stream = assembly.GetManifestResourceStream(resource)
                If stream Is Nothing Then Throw New IO.FileNotFoundException("No resource " & resource & " in " & assembly.GetName().Name)
                Dim document As New XmlDocument
                document.Load(stream)
                Return document.DocumentElement
            End Using
        End Function

        ''' <summary>
        ''' Sets the component's properties and children from the XAML of its root element.
        ''' </summary>
        Sub Load(component As Object, resource As String)
            Fill(component, Read(component.GetType().Assembly, resource), component, True)
        End Sub

        ''' <summary>
        ''' Creates the page class that a XAML file of the app names in its x:Class.
        ''' </summary>
        Function CreatePage(resource As String) As PhoneApplicationPage
            Dim assembly = Application.Current.GetType().Assembly
            Dim name = Read(assembly, resource).GetAttribute("Class", XamlNamespace)
            Dim type = assembly.GetTypes().FirstOrDefault(Function(t) t.FullName = name OrElse t.FullName.EndsWith("." & name))
            If type Is Nothing Then Throw New TypeLoadException("No class " & name & " for " & resource)
            Return DirectCast(Activator.CreateInstance(type), PhoneApplicationPage)
        End Function

        ''' <summary>
        ''' Creates the element's object and fills it. Names inside a template set no field of the
        ''' root.
        ''' </summary>
        Function Build(element As XmlElement, root As Object, named As Boolean) As Object
            If element.NamespaceURI = PresentationNamespace AndAlso element.LocalName = "DataTemplate" Then
                Return New DataTemplate(element, root)
            End If
            Dim type = FindType(element.NamespaceURI, element.LocalName, root)
            If type Is Nothing Then Throw New XmlException("Unknown element " & element.Name)
            Dim item = Activator.CreateInstance(type)
            Fill(item, element, root, named)
            Return item
        End Function

        Private Function FindType(ns As String, name As String, root As Object) As Type
            Dim names As String()
            If ns = PresentationNamespace Then
                names = {"System.Windows.Controls." & name, "System.Windows." & name}
            ElseIf ns.StartsWith("clr-namespace:") Then
                names = {ns.Substring(14).Split(";"c)(0) & "." & name}
            Else
                Return Nothing
            End If
            For Each assembly In {GetType(Xaml).Assembly, root.GetType().Assembly}
                For Each fullName In names
                    Dim type = assembly.GetType(fullName)
                    If type IsNot Nothing Then Return type
                Next
            Next
            Return Nothing
        End Function

        Private Sub Fill(item As Object, element As XmlElement, root As Object, named As Boolean)
            For Each attribute As XmlAttribute In element.Attributes
                If attribute.NamespaceURI = XamlNamespace AndAlso attribute.LocalName = "Name" Then
                    SetName(item, attribute.Value, root, named)
                ElseIf attribute.NamespaceURI = "" Then
                    SetAttribute(item, attribute.Name, attribute.Value, root)
                End If
            Next
            For Each child In element.ChildNodes.OfType(Of XmlElement)()
                If child.LocalName.Contains(".") Then
                    SetPropertyElement(item, child, root, named)
                Else
                    AddContent(item, Build(child, root, named))
                End If
            Next
        End Sub

        Private Sub SetName(item As Object, name As String, root As Object, named As Boolean)
            Dim element = TryCast(item, FrameworkElement)
            If element IsNot Nothing Then element.Name = name
            If Not named OrElse item Is root Then Return
            Dim p = root.GetType().GetProperty(name, Members)
            If p IsNot Nothing Then
                p.SetValue(root, item)
            Else
                root.GetType().GetField(name, Members)?.SetValue(root, item)
            End If
        End Sub

        ''' <summary>
        ''' An event hooks the root's method of that name; a property takes a plain value, a
        ''' binding or a static resource. What the stand-in does not model is passed over.
        ''' </summary>
        Private Sub SetAttribute(item As Object, name As String, value As String, root As Object)
            If name.Contains(".") Then
                Dim owner = FindType(PresentationNamespace, name.Split("."c)(0), root)
                Dim setter = owner?.GetMethod("Set" & name.Split("."c)(1))
                setter?.Invoke(Nothing, {item, value})
                Return
            End If
            Dim e = item.GetType().GetEvent(name)
            If e IsNot Nothing Then
                Dim handler = root.GetType().GetMethod(value, Members)
                If handler Is Nothing Then Throw New MissingMethodException(root.GetType().Name, value)
                e.AddEventHandler(item, [Delegate].CreateDelegate(e.EventHandlerType, root, handler))
                Return
            End If
            Dim p = item.GetType().GetProperty(name)
            ' An attribute that names no property of the item, or a read-only one, is skipped
            ' silently in this stub, while Silverlight's XAML parser fails the load with a parse
            ' error.
            If p Is Nothing OrElse Not p.CanWrite Then Return
            ' Only the text before the first comma is read as the path, so settings such as Mode
            ' or Converter are ignored in this stub, while Silverlight applies them to the
            ' binding.
            If value.StartsWith("{Binding") Then
                Dim path = value.Substring(8).TrimEnd("}"c).Split(","c)(0).Trim()
                If path.StartsWith("Path=") Then path = path.Substring(5)
                DirectCast(item, FrameworkElement).AddBinding(New Binding With {.Path = path, .Target = p})
            ElseIf value.StartsWith("{StaticResource ") Then
                p.SetValue(item, ConvertTo(Application.Current.Resources(value.Substring(16).TrimEnd("}"c).Trim()), p.PropertyType))
            Else
                p.SetValue(item, ConvertTo(value, p.PropertyType))
            End If
        End Sub

        ''' <summary>
        ''' Owner.Property: a property of the item (a list takes each child), or an attached one
        ''' that the owner sets.
        ''' </summary>
        Private Sub SetPropertyElement(item As Object, element As XmlElement, root As Object, named As Boolean)
            Dim parts = element.LocalName.Split("."c)
            Dim owner = FindType(element.NamespaceURI, parts(0), root)
            Dim children = element.ChildNodes.OfType(Of XmlElement)()
            If owner IsNot Nothing AndAlso Not owner.IsInstanceOfType(item) Then
                Dim setter = owner.GetMethod("Set" & parts(1))
                For Each child In If(setter Is Nothing, {}, children)
                    setter.Invoke(Nothing, {item, Build(child, root, named)})
                Next
                Return
            End If
            Dim p = item.GetType().GetProperty(parts(1))
            If p Is Nothing Then Return
            For Each child In children
                Dim list = TryCast(p.GetValue(item), IList)
                If list IsNot Nothing Then
                    list.Add(Build(child, root, named))
                Else
                    p.SetValue(item, Build(child, root, named))
                End If
            Next
        End Sub

        Private Sub AddContent(item As Object, child As Object)
            For Each name In {"Children", "Items", "Buttons", "Content"}
                Dim p = item.GetType().GetProperty(name)
                If p Is Nothing Then Continue For
                If name = "Content" Then p.SetValue(item, child) Else DirectCast(p.GetValue(item), IList).Add(child)
                Return
            Next
            Throw New XmlException(item.GetType().Name & " takes no content")
        End Sub

        Function ConvertTo(value As Object, type As Type) As Object
            If value Is Nothing OrElse type.IsInstanceOfType(value) Then Return value
            If type Is GetType(String) Then Return value.ToString()
            type = If(Nullable.GetUnderlyingType(type), type)
            If type.IsEnum Then Return [Enum].Parse(type, value.ToString())
            If type Is GetType(Uri) Then Return New Uri(value.ToString(), UriKind.RelativeOrAbsolute)
            Return Convert.ChangeType(value, type, CultureInfo.InvariantCulture)
        End Function
    End Module
End Namespace
