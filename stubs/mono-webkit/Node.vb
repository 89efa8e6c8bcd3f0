' Part of the stand-in browser engine (see WebBrowser.vb): one node of a page's tree, the document itself included.
' It reads HTML into a tree and writes it out again, for what the program reads and changes through Mono's
' HtmlDocument and HtmlElement. One lock guards every tree, since the picture injection edits it from several
' threads at once. Members that nothing calls hold plain defaults or throw NotSupportedException.
Imports System.Net
Imports System.Text

Namespace Mono.WebKit

    Public Class Node
        Implements IElement, IDocument

        Friend Shared ReadOnly Gate As New Object
        ' Counts the changes made to the trees, so that the page view knows when to list the links again
        Friend Shared Changes As Integer

        Private Shared ReadOnly VoidTags As String() = {"area", "base", "br", "col", "embed", "hr", "img", "input", "link", "meta", "param", "source", "wbr"}
        ''' <summary>
        ''' Only script and style are read as raw text here; a browser's HTML parser also reads the
        ''' content of textarea and title as text, so a "&lt;" inside them starts a tag in this stub
        ''' but stays text in a browser.
        ''' </summary>
        Private Shared ReadOnly RawTags As String() = {"script", "style"}

        ' Lower case; Nothing for a text node, "#document" for the document
        Private ReadOnly Tag As String
        Private Text As String = ""
        Private ReadOnly Attrs As New List(Of String())
        Private ReadOnly Kids As New List(Of Node)
        Private Up As Node
        Friend Address As String

        Private Sub New(tag As String)
            Me.Tag = tag
        End Sub

        ' Reads a whole page into a new document
        Public Shared Function Parse(html As String, address As String) As Node
            Dim doc As New Node("#document") With {.Address = address}
            doc.AddHtml(html)
            Return doc
        End Function

        Private Sub Add(kid As Node)
            kid.Up = Me
            Kids.Add(kid)
        End Sub

        Private Shared Sub AddText(parent As Node, text As String)
            parent.Add(New Node(Nothing) With {.Text = WebUtility.HtmlDecode(text)})
        End Sub

        Private Shared Function SkipPast(html As String, mark As String, from As Integer) As Integer
            Dim found As Integer = html.IndexOf(mark, Math.Min(from, html.Length), StringComparison.Ordinal)
            Return If(found < 0, html.Length, found + mark.Length)
        End Function

        ' Adds the nodes of an HTML fragment after this node's children; an end tag closes the nearest open element
        ' of its name, and one that matches none is left out
        Private Sub AddHtml(html As String)
            ' Each start tag nests under whatever element is still open, with no implied end tags
            ' and no added html, head or body elements; a browser's HTML parser instead closes an
            ' open p when a div starts, for example, and always builds html, head and body.
            Dim open As New List(Of Node) From {Me}
            Dim i As Integer = 0
            Do While i < html.Length
                Dim lt As Integer = html.IndexOf("<"c, i)
                If lt < 0 OrElse lt = html.Length - 1 Then lt = html.Length
                If lt > i Then AddText(open(open.Count - 1), html.Substring(i, lt - i))
                If lt = html.Length Then Exit Do
                Dim c As Char = html(lt + 1)
                ' Comments, doctypes and "<?" sections are dropped from the tree here, whereas a
                ' browser keeps them as comment or doctype nodes, so InnerHTML read back from this
                ' stub never contains comments.
                If String.CompareOrdinal(html, lt, "<!--", 0, 4) = 0 Then
                    i = SkipPast(html, "-->", lt + 4)
                ElseIf c = "!"c OrElse c = "?"c Then
                    i = SkipPast(html, ">", lt)
                ElseIf c = "/"c Then
                    i = SkipPast(html, ">", lt)
                    Dim name As String = html.Substring(lt + 2, i - lt - 2).TrimEnd(">"c).Trim().ToLowerInvariant()
                    For k As Integer = open.Count - 1 To 1 Step -1
                        If open(k).Tag = name Then
                            open.RemoveRange(k, open.Count - k)
                            Exit For
                        End If
                    Next
                ElseIf Char.IsLetter(c) Then
                    i = ReadElement(html, lt + 1, open)
                Else
                    AddText(open(open.Count - 1), "<")
                    i = lt + 1
                End If
            Loop
        End Sub

        ' Reads a start tag with its attributes (quoted, unquoted or bare, with or without space between them)
        Private Shared Function ReadElement(html As String, p As Integer, open As List(Of Node)) As Integer
            Dim start As Integer = p
            Do While p < html.Length AndAlso Not Char.IsWhiteSpace(html(p)) AndAlso html(p) <> ">"c AndAlso html(p) <> "/"c
                p += 1
            Loop
            Dim el As New Node(html.Substring(start, p - start).ToLowerInvariant())
            Dim closed As Boolean = False
            Do While p < html.Length AndAlso html(p) <> ">"c
                If Char.IsWhiteSpace(html(p)) OrElse html(p) = "/"c Then
                    closed = html(p) = "/"c
                    p += 1
                    Continue Do
                End If
                closed = False
                start = p
                Do While p < html.Length AndAlso Not Char.IsWhiteSpace(html(p)) AndAlso "=>/".IndexOf(html(p)) < 0
                    p += 1
                Loop
                Dim name As String = html.Substring(start, p - start).ToLowerInvariant()
                Dim value As String = ""
                Do While p < html.Length AndAlso Char.IsWhiteSpace(html(p))
                    p += 1
                Loop
                If p < html.Length AndAlso html(p) = "="c Then
                    p += 1
                    Do While p < html.Length AndAlso Char.IsWhiteSpace(html(p))
                        p += 1
                    Loop
                    If p < html.Length AndAlso (html(p) = """"c OrElse html(p) = "'"c) Then
                        Dim close As Integer = html.IndexOf(html(p), p + 1)
                        If close < 0 Then close = html.Length
                        value = html.Substring(p + 1, close - p - 1)
                        p = Math.Min(close + 1, html.Length)
                    Else
                        start = p
                        Do While p < html.Length AndAlso Not Char.IsWhiteSpace(html(p)) AndAlso html(p) <> ">"c
                            p += 1
                        Loop
                        value = html.Substring(start, p - start)
                    End If
                End If
                If name <> "" AndAlso el.FindAttr(name) Is Nothing Then el.Attrs.Add({name, WebUtility.HtmlDecode(value)})
            Loop
            open(open.Count - 1).Add(el)
            p = Math.Min(p + 1, html.Length)
            If Array.IndexOf(RawTags, el.Tag) >= 0 Then
                Dim close As Integer = html.IndexOf("</" & el.Tag, p, StringComparison.OrdinalIgnoreCase)
                If close < 0 Then close = html.Length
                If close > p Then el.Add(New Node(Nothing) With {.Text = html.Substring(p, close - p)})
                Return SkipPast(html, ">", close)
            End If
            If Not closed AndAlso Array.IndexOf(VoidTags, el.Tag) < 0 Then open.Add(el)
            Return p
        End Function

        Private Sub WriteHtml(sb As StringBuilder)
            For Each kid As Node In Kids
                If kid.Tag Is Nothing Then
                    ' WebUtility.HtmlEncode also turns quotes and apostrophes in text into
                    ' character references; a browser's innerHTML serializer escapes only &, < and
                    ' > (and the non-breaking space) in text.
                    sb.Append(If(Array.IndexOf(RawTags, Tag) >= 0, kid.Text, WebUtility.HtmlEncode(kid.Text)))
                    Continue For
                End If
                sb.Append("<").Append(kid.Tag)
                For Each attr As String() In kid.Attrs
                    sb.Append(" ").Append(attr(0)).Append("=""").Append(WebUtility.HtmlEncode(attr(1))).Append("""")
                Next
                sb.Append(">")
                If Array.IndexOf(VoidTags, kid.Tag) < 0 Then
                    kid.WriteHtml(sb)
                    sb.Append("</").Append(kid.Tag).Append(">")
                End If
            Next
        End Sub

        Private Sub WriteText(sb As StringBuilder)
            For Each kid As Node In Kids
                If kid.Tag Is Nothing Then sb.Append(kid.Text) Else kid.WriteText(sb)
            Next
        End Sub

        Private Function FindAttr(name As String) As String()
            Return Attrs.Find(Function(attr) attr(0) = name.ToLowerInvariant())
        End Function

        Private Sub Collect(tagName As String, found As ElementList)
            For Each kid As Node In Kids
                If kid.Tag Is Nothing Then Continue For
                If kid.Tag = tagName Then found.Add(kid)
                kid.Collect(tagName, found)
            Next
        End Sub

        Private Function FindId(id As String) As Node
            For Each kid As Node In Kids
                If kid.Tag Is Nothing Then Continue For
                If kid.GetAttribute("id") = id Then Return kid
                Dim found As Node = kid.FindId(id)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

        ' The members that the program calls

        Public Function GetAttribute(name As String) As String Implements IElement.GetAttribute
            SyncLock Gate
                Dim attr As String() = FindAttr(name)
                Return If(attr Is Nothing, "", attr(1))
            End SyncLock
        End Function

        Public Sub SetAttribute(name As String, value As String) Implements IElement.SetAttribute
            SyncLock Gate
                Dim attr As String() = FindAttr(name)
                If attr Is Nothing Then Attrs.Add({name.ToLowerInvariant(), value}) Else attr(1) = value
                Changes += 1
            End SyncLock
        End Sub

        Public Function AppendChild(child As IElement) As IElement Implements IElement.AppendChild
            SyncLock Gate
                Dim kid As Node = DirectCast(child, Node)
                If kid.Up IsNot Nothing Then kid.Up.Kids.Remove(kid)
                Add(kid)
                Changes += 1
                Return kid
            End SyncLock
        End Function

        Public Property InnerHTML As String Implements IElement.InnerHTML
            Get
                SyncLock Gate
                    Dim sb As New StringBuilder()
                    WriteHtml(sb)
                    Return sb.ToString()
                End SyncLock
            End Get
            Set(value As String)
                SyncLock Gate
                    For Each kid As Node In Kids
                        kid.Up = Nothing
                    Next
                    Kids.Clear()
                    AddHtml(value)
                    Changes += 1
                End SyncLock
            End Set
        End Property

        Public Property InnerText As String Implements IElement.InnerText
            Get
                SyncLock Gate
                    Dim sb As New StringBuilder()
                    WriteText(sb)
                    Return sb.ToString()
                End SyncLock
            End Get
            Set(value As String)
                ' Setting InnerText throws in this stub, unlike a browser engine, where it
                ' replaces the element's children with one text node.
                Throw New NotSupportedException()
            End Set
        End Property

        Public ReadOnly Property Parent As INode Implements INode.Parent
            Get
                SyncLock Gate
                    Return Up
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property Children As IElementCollection Implements IElement.Children
            Get
                SyncLock Gate
                    Dim found As New ElementList()
                    found.AddRange(Kids.FindAll(Function(kid) kid.Tag IsNot Nothing))
                    Return found
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property TagName As String Implements IElement.TagName
            Get
                Return Tag.ToUpperInvariant()
            End Get
        End Property

        Public Function GetElementsByTagName(name As String) As IElementCollection Implements IElement.GetElementsByTagName, IDocument.GetElementsByTagName
            SyncLock Gate
                Dim found As New ElementList()
                Collect(name.ToLowerInvariant(), found)
                Return found
            End SyncLock
        End Function

        Public Function GetElementById(id As String) As IElement Implements IDocument.GetElementById
            SyncLock Gate
                Return FindId(id)
            End SyncLock
        End Function

        Public Function CreateElement(tagName As String) As IElement Implements IDocument.CreateElement
            Return New Node(tagName.ToLowerInvariant())
        End Function

        Public ReadOnly Property Url As String Implements IDocument.Url
            Get
                Return Address
            End Get
        End Property

        Public Overrides Function Equals(obj As Object) As Boolean Implements INode.Equals
            Return MyBase.Equals(obj)
        End Function

        Public Overrides Function GetHashCode() As Integer Implements INode.GetHashCode, IElement.GetHashCode, IDocument.GetHashCode
            Return MyBase.GetHashCode()
        End Function

        ' The members that nothing calls

        Public Function AppendNode(child As INode) As INode Implements INode.AppendChild
            Throw New NotSupportedException()
        End Function
        Public Sub AttachEventHandler(eventName As String, handler As [Delegate]) Implements INode.AttachEventHandler
            Throw New NotSupportedException()
        End Sub
        Public Sub AttachEventHandler(eventName As String, handler As EventHandler) Implements INode.AttachEventHandler
            Throw New NotSupportedException()
        End Sub
        Public Sub DetachEventHandler(eventName As String, handler As [Delegate]) Implements INode.DetachEventHandler
            Throw New NotSupportedException()
        End Sub
        Public Sub DetachEventHandler(eventName As String, handler As EventHandler) Implements INode.DetachEventHandler
            Throw New NotSupportedException()
        End Sub
        Public Sub FireEvent(eventName As String) Implements INode.FireEvent
            Throw New NotSupportedException()
        End Sub
        Public Function InsertBefore(newChild As INode, refChild As INode) As INode Implements INode.InsertBefore
            Throw New NotSupportedException()
        End Function
        Public Function RemoveChild(child As INode) As INode Implements INode.RemoveChild
            Throw New NotSupportedException()
        End Function
        Public Function ReplaceChild(newChild As INode, oldChild As INode) As INode Implements INode.ReplaceChild
            Throw New NotSupportedException()
        End Function
        Public Sub Blur() Implements IElement.Blur
            Throw New NotSupportedException()
        End Sub
        Public Sub Focus() Implements IElement.Focus
            Throw New NotSupportedException()
        End Sub
        Public Function HasAttribute(name As String) As Boolean Implements IElement.HasAttribute
            Throw New NotSupportedException()
        End Function
        Public Sub ScrollIntoView(alignWithTop As Boolean) Implements IElement.ScrollIntoView
            Throw New NotSupportedException()
        End Sub
        Public Function CreateAttribute(name As String) As IAttribute Implements IDocument.CreateAttribute
            Throw New NotSupportedException()
        End Function
        Public Function GetElement(x As Integer, y As Integer) As IElement Implements IDocument.GetElement
            Throw New NotSupportedException()
        End Function
        Public Function InvokeScript(script As String) As String Implements IDocument.InvokeScript
            Throw New NotSupportedException()
        End Function
        Public Sub Write(text As String) Implements IDocument.Write
            Throw New NotSupportedException()
        End Sub

        Public ReadOnly Property AccessibleObject As IntPtr Implements INode.AccessibleObject
        Public ReadOnly Property Attributes As IAttributeCollection Implements INode.Attributes
        Public ReadOnly Property ChildNodes As INodeList Implements INode.ChildNodes
        Public ReadOnly Property FirstChild As INode Implements INode.FirstChild
        Public ReadOnly Property LastChild As INode Implements INode.LastChild
        Public ReadOnly Property LocalName As String Implements INode.LocalName
        Public ReadOnly Property [Next] As INode Implements INode.Next
        Public ReadOnly Property Owner As IDocument Implements INode.Owner
        Public ReadOnly Property Previous As INode Implements INode.Previous
        Public ReadOnly Property Type As NodeType Implements INode.Type
        Public Property Value As String Implements INode.Value
        Public ReadOnly Property All As IElementCollection Implements IElement.All
        Public ReadOnly Property ClientHeight As Integer Implements IElement.ClientHeight
        Public ReadOnly Property ClientWidth As Integer Implements IElement.ClientWidth
        Public ReadOnly Property ContentStream As IO.Stream Implements IElement.ContentStream
        Public Property Disabled As Boolean Implements IElement.Disabled
        Public ReadOnly Property OffsetHeight As Integer Implements IElement.OffsetHeight
        Public ReadOnly Property OffsetLeft As Integer Implements IElement.OffsetLeft
        Public ReadOnly Property OffsetParent As IElement Implements IElement.OffsetParent
        Public ReadOnly Property OffsetTop As Integer Implements IElement.OffsetTop
        Public ReadOnly Property OffsetWidth As Integer Implements IElement.OffsetWidth
        Public Property OuterHTML As String Implements IElement.OuterHTML
        Public Property OuterText As String Implements IElement.OuterText
        Public ReadOnly Property ScrollHeight As Integer Implements IElement.ScrollHeight
        Public Property ScrollLeft As Integer Implements IElement.ScrollLeft
        Public Property ScrollTop As Integer Implements IElement.ScrollTop
        Public ReadOnly Property ScrollWidth As Integer Implements IElement.ScrollWidth
        Public Property Style As String Implements IElement.Style
        Public Property TabIndex As Integer Implements IElement.TabIndex
        Public ReadOnly Property Active As IElement Implements IDocument.Active
        Public Property ActiveLinkColor As String Implements IDocument.ActiveLinkColor
        Public ReadOnly Property Anchors As IElementCollection Implements IDocument.Anchors
        Public ReadOnly Property Applets As IElementCollection Implements IDocument.Applets
        Public Property BackColor As String Implements IDocument.BackColor
        Public Property Background As String Implements IDocument.Background
        ''' <summary>
        ''' Body and DocumentElement stay Nothing here even when the parsed page has html and body
        ''' elements, unlike a browser engine, which returns those elements.
        ''' </summary>
        Public ReadOnly Property Body As IElement Implements IDocument.Body
        Public Property Charset As String Implements IDocument.Charset
        Public Property Cookie As String Implements IDocument.Cookie
        Public ReadOnly Property DocType As IDocumentType Implements IDocument.DocType
        Public ReadOnly Property DocumentElement As IElement Implements IDocument.DocumentElement
        Public ReadOnly Property Domain As String Implements IDocument.Domain
        Public Property ForeColor As String Implements IDocument.ForeColor
        Public ReadOnly Property Forms As IElementCollection Implements IDocument.Forms
        Public ReadOnly Property Images As IElementCollection Implements IDocument.Images
        Public ReadOnly Property Implementation As IDOMImplementation Implements IDocument.Implementation
        Public Property LinkColor As String Implements IDocument.LinkColor
        Public ReadOnly Property Links As IElementCollection Implements IDocument.Links
        Public ReadOnly Property Stylesheets As IStylesheetList Implements IDocument.Stylesheets
        Public Property Title As String Implements IDocument.Title
        Public Property VisitedLinkColor As String Implements IDocument.VisitedLinkColor
        Public ReadOnly Property Window As IWindow Implements IDocument.Window

        ''' <summary>
        ''' No node event is ever raised here, so handlers the program attaches to page elements
        ''' never run, unlike a browser engine, which raises them on clicks, keys and focus changes.
        ''' </summary>
        Public Event Click As NodeEventHandler Implements INode.Click
        Public Event DoubleClick As NodeEventHandler Implements INode.DoubleClick
        Public Event KeyDown As NodeEventHandler Implements INode.KeyDown
        Public Event KeyPress As NodeEventHandler Implements INode.KeyPress
        Public Event KeyUp As NodeEventHandler Implements INode.KeyUp
        Public Event MouseDown As NodeEventHandler Implements INode.MouseDown
        Public Event MouseEnter As NodeEventHandler Implements INode.MouseEnter
        Public Event MouseLeave As NodeEventHandler Implements INode.MouseLeave
        Public Event MouseMove As NodeEventHandler Implements INode.MouseMove
        Public Event MouseOver As NodeEventHandler Implements INode.MouseOver
        Public Event MouseUp As NodeEventHandler Implements INode.MouseUp
        Public Event OnBlur As NodeEventHandler Implements INode.OnBlur
        Public Event OnFocus As NodeEventHandler Implements INode.OnFocus
        Public Event LoadStopped As EventHandler Implements IDocument.LoadStopped
    End Class

    ' The elements that a lookup found, in document order, as Mono's HtmlElementCollection reads them
    Public Class ElementList
        Inherits ArrayList
        Implements IElementCollection

        Public Property Element(index As Integer) As IElement Implements IElementCollection.Item
            Get
                Return DirectCast(Me(index), IElement)
            End Get
            Set(value As IElement)
                Me(index) = value
            End Set
        End Property

        Public Property NodeAt(index As Integer) As INode Implements INodeList.Item
            Get
                Return DirectCast(Me(index), INode)
            End Get
            Set(value As INode)
                Me(index) = value
            End Set
        End Property

        Public Overrides Function GetHashCode() As Integer Implements IElementCollection.GetHashCode, INodeList.GetHashCode
            Return MyBase.GetHashCode()
        End Function
    End Class

End Namespace
