' Stand-in browser engine for Mono's System.Windows.Forms.WebBrowser, which has no engine on these
' machines. Mono loads it with MONO_BROWSER_ENGINE=webkit from the assembly mono-webkit. It fetches
' pages over HTTP with one cookie jar, parses them with HtmlAgilityPack and follows clicked links and
' forms. It runs no script and renders nothing: the control's area stays blank.
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Activation
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports System.Runtime.Remoting.Services
Imports System.Text
Imports HtmlAgilityPack
Imports Mono.WebBrowser
Imports Mono.WebBrowser.DOM

Namespace Mono.WebKit

    ''' <summary>
    ''' What Mono creates. A Visual Basic class cannot implement IWebBrowser, whose CreateNewWindow
    ''' event returns a value, so creating this class gives an EngineProxy that Mono can cast to
    ''' IWebBrowser and that hands each call on to an Engine.
    ''' </summary>
    <EngineProxy>
    Public Class WebBrowser
        Inherits ContextBoundObject
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Public Class EngineProxyAttribute
        Inherits ProxyAttribute

        Public Overrides Function CreateInstance(serverType As Type) As MarshalByRefObject
            Return New EngineProxy(serverType).GetTransparentProxy()
        End Function
    End Class

    ''' <summary>
    ''' Calls the Engine member of the same name and parameters (an event's add_ and remove_
    ''' included). A member that the Engine lacks does nothing and returns its type's default.
    ''' </summary>
    Public Class EngineProxy
        Inherits RealProxy
        Implements IRemotingTypeInfo

        Private ReadOnly objEngine As New Engine()

        Public Sub New(serverType As Type)
            MyBase.New(serverType)
        End Sub

        Public Overrides Function Invoke(msg As IMessage) As IMessage
            If TypeOf msg Is IConstructionCallMessage Then
                Return EnterpriseServicesHelper.CreateConstructionReturnMessage(msg, GetTransparentProxy())
            End If
            Dim msgCall As IMethodCallMessage = msg
            Dim mtdEngine As MethodInfo = GetType(Engine).GetMethod(msgCall.MethodName, msgCall.MethodSignature)
            Dim typReturn As Type = CType(msgCall.MethodBase, MethodInfo).ReturnType
            Dim objReturn As Object = Nothing
            If mtdEngine IsNot Nothing Then
                objReturn = mtdEngine.Invoke(objEngine, msgCall.Args)
            ElseIf typReturn.IsValueType AndAlso typReturn IsNot GetType(Void) Then
                objReturn = Activator.CreateInstance(typReturn)
            End If
            Return New ReturnMessage(objReturn, Nothing, 0, msgCall.LogicalCallContext, msgCall)
        End Function

        Public Function CanCastTo(fromType As Type, o As Object) As Boolean Implements IRemotingTypeInfo.CanCastTo
            Return fromType Is GetType(IWebBrowser)
        End Function

        Public Property TypeName As String Implements IRemotingTypeInfo.TypeName
    End Class

    ''' <summary>
    ''' The engine behind IWebBrowser, and its own navigation object. A page is loaded on a later
    ''' turn of the control's message loop, as a real engine loads it while the program waits.
    ''' </summary>
    Public Class Engine
        Implements INavigation

        Const cstrBlankPage As String = "<html><body></body></html>"
        Private ctlHost As System.Windows.Forms.Control
        Private docCurrent As Document
        Private ReadOnly cookies As New CookieContainer()
        Public Event LoadStarted As LoadStartedEventHandler
        Public Event LoadCommited As LoadCommitedEventHandler
        Public Event LoadFinished As LoadFinishedEventHandler

        Public Function Load(handle As IntPtr, width As Integer, height As Integer) As Boolean
            ctlHost = System.Windows.Forms.Control.FromHandle(handle)
            docCurrent = New Document(Me, "about:blank", cstrBlankPage)
            Return True
        End Function

        Public ReadOnly Property Document As IDocument
            Get
                Return docCurrent
            End Get
        End Property

        Public ReadOnly Property Navigation As INavigation
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' Mono has just dropped its document, and the program reads it again before the new page
        ''' comes, so the page now shown is reported loaded first.
        ''' </summary>
        Public Sub Go(url As String) Implements INavigation.Go
            RaiseEvent LoadFinished(Me, New LoadFinishedEventArgs(docCurrent.Url))
            LoadLater(If(url = "", "about:blank", url), Nothing)
        End Sub

        ''' <summary>
        ''' An A inside a FORM with no real href submits the form's named INPUTs; any other A
        ''' follows its href.
        ''' </summary>
        Friend Sub Click(nodClicked As HtmlNode)
            Dim uriPage As New Uri(docCurrent.Url)
            Dim strHref As String = HtmlEntity.DeEntitize(nodClicked.GetAttributeValue("href", ""))
            Dim nodForm As HtmlNode = nodClicked.Ancestors("form").FirstOrDefault()
            If nodForm IsNot Nothing AndAlso (strHref = "" OrElse strHref = "#" OrElse strHref.StartsWith("javascript:")) Then
                Dim strFields = From nodInput In nodForm.Descendants("input")
                                Where nodInput.GetAttributeValue("name", "") <> ""
                                Select Uri.EscapeDataString(nodInput.GetAttributeValue("name", "")) + "=" +
                                    Uri.EscapeDataString(nodInput.GetAttributeValue("value", ""))
                LoadLater(New Uri(uriPage, HtmlEntity.DeEntitize(nodForm.GetAttributeValue("action", ""))).AbsoluteUri,
                          String.Join("&", strFields))
            Else
                LoadLater(New Uri(uriPage, strHref).AbsoluteUri, Nothing)
            End If
        End Sub

        Private Sub LoadLater(strUrl As String, strPostData As String)
            ctlHost.BeginInvoke(New Action(Sub() Fetch(strUrl, strPostData)))
        End Sub

        ''' <summary>
        ''' GETs strUrl, or POSTs strPostData to it, follows redirects and decodes the body by the
        ''' charset of its Content-Type, UTF-8 when it names none.
        ''' </summary>
        Private Sub Fetch(strUrl As String, strPostData As String)
            RaiseEvent LoadStarted(Me, New LoadStartedEventArgs(strUrl, ""))
            Dim strHtml As String = cstrBlankPage
            If strUrl <> "about:blank" Then
                Dim request As HttpWebRequest = WebRequest.Create(strUrl)
                request.CookieContainer = cookies
                If strPostData IsNot Nothing Then
                    Dim bytBody As Byte() = Encoding.ASCII.GetBytes(strPostData)
                    request.Method = "POST"
                    request.ContentType = "application/x-www-form-urlencoded"
                    Using stmBody As Stream = request.GetRequestStream()
                        stmBody.Write(bytBody, 0, bytBody.Length)
                    End Using
                End If
                Using response As HttpWebResponse = request.GetResponse()
                    strUrl = response.ResponseUri.AbsoluteUri
                    Dim strCharset As String = (From strPart In response.ContentType.Split(";"c)
                                                Where strPart.Trim().StartsWith("charset=", StringComparison.OrdinalIgnoreCase)
                                                Select strPart.Trim().Substring(8).Trim(""""c)).DefaultIfEmpty("utf-8").First()
                    Using reader As New StreamReader(response.GetResponseStream(), Encoding.GetEncoding(strCharset))
                        strHtml = reader.ReadToEnd()
                    End Using
                End Using
            End If
            docCurrent = New Document(Me, strUrl, strHtml)
            RaiseEvent LoadCommited(Me, New LoadCommitedEventArgs(strUrl))
            RaiseEvent LoadFinished(Me, New LoadFinishedEventArgs(strUrl))
        End Sub

        Public Function Back() As Boolean Implements INavigation.Back
            ' Always returns False without moving, unlike a real engine, which goes back through
            ' its history and returns True when it did.
            Return False
        End Function
        Public Function Forward() As Boolean Implements INavigation.Forward
            Return False
        End Function
        Public Sub Go(index As Integer) Implements INavigation.Go
        End Sub
        Public Sub Go(index As Integer, relative As Boolean) Implements INavigation.Go
        End Sub
        Public Sub Go(url As String, flags As LoadFlags) Implements INavigation.Go
        End Sub
        Public Sub Home() Implements INavigation.Home
        End Sub
        ''' <summary>
        ''' Does nothing in this stub, unlike a real engine, which loads the current page again.
        ''' </summary>
        Public Sub Reload() Implements INavigation.Reload
        End Sub
        Public Sub Reload([option] As ReloadOption) Implements INavigation.Reload
        End Sub
        Public Sub [Stop]() Implements INavigation.Stop
        End Sub
        Public ReadOnly Property CanGoBack As Boolean Implements INavigation.CanGoBack
        Public ReadOnly Property CanGoForward As Boolean Implements INavigation.CanGoForward
        Public ReadOnly Property HistoryCount As Integer Implements INavigation.HistoryCount
    End Class

    ''' <summary>
    ''' A node of a parsed page. Reading Owner marks it as the target of the document's next
    ''' InvokeScript, since Mono's InvokeMember names no element.
    ''' </summary>
    Public Class Node
        Implements INode

        Protected docOwner As Document
        Protected ReadOnly nodNode As HtmlNode

        Public Sub New(owner As Document, node As HtmlNode)
            docOwner = owner
            nodNode = node
        End Sub

        Public ReadOnly Property Owner As IDocument Implements INode.Owner
            Get
                docOwner.nodTarget = nodNode
                Return docOwner
            End Get
        End Property

        ''' <summary>
        ''' The descendant elements in document order, only those named strTagName (in any case)
        ''' unless it is Nothing.
        ''' </summary>
        Protected Function Find(strTagName As String) As ElementList
            Return New ElementList(From nodChild In nodNode.Descendants()
                                   Where nodChild.NodeType = HtmlNodeType.Element AndAlso
                                       (strTagName Is Nothing OrElse nodChild.Name.Equals(strTagName, StringComparison.OrdinalIgnoreCase))
                                   Select New Element(docOwner, nodChild))
        End Function

        ''' <summary>
        ''' Returns Nothing and leaves the page unchanged, unlike the DOM appendChild, which adds
        ''' the child and returns it.
        ''' </summary>
        Public Function AppendChild(child As INode) As INode Implements INode.AppendChild
            Return Nothing
        End Function
        ''' <summary>
        ''' Handlers are neither stored nor ever called in this stub, unlike a real engine, which
        ''' calls them when the event fires.
        ''' </summary>
        Public Sub AttachEventHandler(eventName As String, handler As [Delegate]) Implements INode.AttachEventHandler
        End Sub
        Public Sub AttachEventHandler(eventName As String, handler As EventHandler) Implements INode.AttachEventHandler
        End Sub
        Public Sub DetachEventHandler(eventName As String, handler As [Delegate]) Implements INode.DetachEventHandler
        End Sub
        Public Sub DetachEventHandler(eventName As String, handler As EventHandler) Implements INode.DetachEventHandler
        End Sub
        Public Function NodeEquals(obj As Object) As Boolean Implements INode.Equals
            Return Equals(obj)
        End Function
        ''' <summary>
        ''' Does nothing, so no handler runs, unlike a real engine, which dispatches the event to
        ''' the node.
        ''' </summary>
        Public Sub FireEvent(eventName As String) Implements INode.FireEvent
        End Sub
        Public Function NodeHashCode() As Integer Implements INode.GetHashCode
            Return GetHashCode()
        End Function
        Public Function InsertBefore(newChild As INode, refChild As INode) As INode Implements INode.InsertBefore
            Return Nothing
        End Function
        Public Function RemoveChild(child As INode) As INode Implements INode.RemoveChild
            Return Nothing
        End Function
        Public Function ReplaceChild(newChild As INode, oldChild As INode) As INode Implements INode.ReplaceChild
            Return Nothing
        End Function
        Public ReadOnly Property AccessibleObject As IntPtr Implements INode.AccessibleObject
        Public ReadOnly Property Attributes As IAttributeCollection Implements INode.Attributes
        Public ReadOnly Property ChildNodes As INodeList Implements INode.ChildNodes
        Public ReadOnly Property FirstChild As INode Implements INode.FirstChild
        Public ReadOnly Property LastChild As INode Implements INode.LastChild
        Public ReadOnly Property LocalName As String Implements INode.LocalName
        Public ReadOnly Property [Next] As INode Implements INode.Next
        Public ReadOnly Property Parent As INode Implements INode.Parent
        Public ReadOnly Property Previous As INode Implements INode.Previous
        Public ReadOnly Property Type As NodeType Implements INode.Type
        Public Property Value As String Implements INode.Value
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
    End Class

    ''' <summary>
    ''' An element as IE shows it: upper-case tag names, attributes in any case, "className" for
    ''' the class attribute.
    ''' </summary>
    Public Class Element
        Inherits Node
        Implements IElement

        Public Sub New(owner As Document, node As HtmlNode)
            MyBase.New(owner, node)
        End Sub

        Public ReadOnly Property TagName As String Implements IElement.TagName
            Get
                Return nodNode.Name.ToUpperInvariant()
            End Get
        End Property

        Public Function GetAttribute(name As String) As String Implements IElement.GetAttribute
            If name.Equals("className", StringComparison.OrdinalIgnoreCase) Then name = "class"
            Return HtmlEntity.DeEntitize(nodNode.GetAttributeValue(name, ""))
        End Function

        ''' <summary>
        ''' Setting it on an INPUT sets the value that a submit sends.
        ''' </summary>
        Public Property InnerText As String Implements IElement.InnerText
            Get
                Return HtmlEntity.DeEntitize(nodNode.InnerText)
            End Get
            Set(value As String)
                ' Setting it on any element but an INPUT does nothing here, unlike the DOM, where
                ' it replaces the element's text.
                If TagName = "INPUT" Then nodNode.SetAttributeValue("value", value)
            End Set
        End Property

        Public Property Style As String Implements IElement.Style
            Get
                Return nodNode.GetAttributeValue("style", "")
            End Get
            Set(value As String)
                nodNode.SetAttributeValue("style", value)
            End Set
        End Property

        Public ReadOnly Property All As IElementCollection Implements IElement.All
            Get
                Return Find(Nothing)
            End Get
        End Property

        Public Function GetElementsByTagName(id As String) As IElementCollection Implements IElement.GetElementsByTagName
            Return Find(id)
        End Function

        Public Function AppendElement(child As IElement) As IElement Implements IElement.AppendChild
            Return Nothing
        End Function
        Public Sub Blur() Implements IElement.Blur
        End Sub
        Public Sub Focus() Implements IElement.Focus
        End Sub
        Public Function ElementHashCode() As Integer Implements IElement.GetHashCode
            Return GetHashCode()
        End Function
        Public Function HasAttribute(name As String) As Boolean Implements IElement.HasAttribute
            ' Returns False even for an attribute the element has, unlike the DOM hasAttribute,
            ' which returns True for any attribute present.
            Return False
        End Function
        Public Sub ScrollIntoView(alignWithTop As Boolean) Implements IElement.ScrollIntoView
        End Sub
        ''' <summary>
        ''' Ignores both arguments, unlike the DOM setAttribute, which adds or changes the
        ''' attribute; here only InnerText on an INPUT and Style write to the node.
        ''' </summary>
        Public Sub SetAttribute(name As String, value As String) Implements IElement.SetAttribute
        End Sub
        Public ReadOnly Property Children As IElementCollection Implements IElement.Children
        Public ReadOnly Property ClientHeight As Integer Implements IElement.ClientHeight
        Public ReadOnly Property ClientWidth As Integer Implements IElement.ClientWidth
        Public ReadOnly Property ContentStream As Stream Implements IElement.ContentStream
        Public Property Disabled As Boolean Implements IElement.Disabled
        Public Property InnerHTML As String Implements IElement.InnerHTML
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
        Public Property TabIndex As Integer Implements IElement.TabIndex
    End Class

    ''' <summary>
    ''' A loaded page. Its only script is a click on the element whose Owner was read last.
    ''' </summary>
    Public Class Document
        Inherits Node
        Implements IDocument

        Private ReadOnly brwEngine As Engine
        Friend nodTarget As HtmlNode

        Public Sub New(engine As Engine, url As String, html As String)
            MyBase.New(Nothing, Parse(html))
            docOwner = Me
            brwEngine = engine
            Me.Url = url
        End Sub

        Private Shared Function Parse(html As String) As HtmlNode
            Dim docParsed As New HtmlDocument()
            docParsed.LoadHtml(html)
            Return docParsed.DocumentNode
        End Function

        Public ReadOnly Property Url As String Implements IDocument.Url

        Public ReadOnly Property Body As IElement Implements IDocument.Body
            Get
                Return New Element(Me, nodNode.SelectSingleNode("//body"))
            End Get
        End Property

        Public Function GetElementById(id As String) As IElement Implements IDocument.GetElementById
            Dim nodFound As HtmlNode = nodNode.OwnerDocument.GetElementbyId(id)
            Return If(nodFound Is Nothing, Nothing, New Element(Me, nodFound))
        End Function

        Public Function GetElementsByTagName(id As String) As IElementCollection Implements IDocument.GetElementsByTagName
            Return Find(id)
        End Function

        Public Function InvokeScript(script As String) As String Implements IDocument.InvokeScript
            ' Evaluates no script: any script containing "click()" clicks the element whose Owner
            ' was read last, and any other script does nothing and gives an empty string, unlike a
            ' real engine, which runs the script and returns its result.
            If script.ToLowerInvariant().Contains("click()") Then brwEngine.Click(nodTarget)
            Return ""
        End Function

        Public Function CreateAttribute(name As String) As IAttribute Implements IDocument.CreateAttribute
            Return Nothing
        End Function
        ''' <summary>
        ''' Returns Nothing, unlike the DOM createElement, which returns a new element.
        ''' </summary>
        Public Function CreateElement(tagName As String) As IElement Implements IDocument.CreateElement
            Return Nothing
        End Function
        Public Function GetElement(x As Integer, y As Integer) As IElement Implements IDocument.GetElement
            Return Nothing
        End Function
        Public Function DocumentHashCode() As Integer Implements IDocument.GetHashCode
            Return GetHashCode()
        End Function
        ''' <summary>
        ''' Drops the text, unlike document.write, which adds it to the page.
        ''' </summary>
        Public Sub Write(text As String) Implements IDocument.Write
        End Sub
        Public ReadOnly Property Active As IElement Implements IDocument.Active
        Public Property ActiveLinkColor As String Implements IDocument.ActiveLinkColor
        Public ReadOnly Property Anchors As IElementCollection Implements IDocument.Anchors
        Public ReadOnly Property Applets As IElementCollection Implements IDocument.Applets
        Public Property BackColor As String Implements IDocument.BackColor
        Public Property Background As String Implements IDocument.Background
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
        Public Event LoadStopped As EventHandler Implements IDocument.LoadStopped
    End Class

    ''' <summary>
    ''' A list of elements; Mono only enumerates it.
    ''' </summary>
    Public Class ElementList
        Inherits ArrayList
        Implements IElementCollection

        Public Sub New(elements As IEnumerable(Of Element))
            MyBase.New(elements.ToList())
        End Sub

        Public Property ElementItem(index As Integer) As IElement Implements IElementCollection.Item
            Get
                ' Gives Nothing for every index, unlike a DOM collection, which returns the
                ' element at that index; the elements stay reachable through the ArrayList base.
                Return Nothing
            End Get
            Set(value As IElement)
            End Set
        End Property
        Public Property NodeItem(index As Integer) As INode Implements INodeList.Item
            Get
                Return Nothing
            End Get
            Set(value As INode)
            End Set
        End Property
        Public Function ListHashCode() As Integer Implements IElementCollection.GetHashCode, INodeList.GetHashCode
            Return GetHashCode()
        End Function
    End Class

End Namespace
