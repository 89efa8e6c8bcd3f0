' Stand-in browser engine for Mono's WebBrowser control, which creates Mono.WebKit.WebBrowser from mono-webkit.dll
' when MONO_BROWSER_ENGINE=webkit. It is no renderer. It fetches a page with HttpWebRequest, keeps the page's
' tree (Node.vb) for the program to read and change, and shows the page plainly: its links, in a list that fills
' the browser area. Choosing a link opens it. A javascript: address runs only its window.external calls, on the
' control's ObjectForScripting. Members that nothing calls do nothing or throw NotSupportedException.
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Runtime.Remoting.Activation
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports System.Runtime.Remoting.Services
Imports System.Text.RegularExpressions

Namespace Mono.WebKit

    ' Visual Basic can't declare IWebBrowser.CreateNewWindow, an event whose handler answers a value, so a
    ' WebBrowser is made as a proxy that answers as IWebBrowser and hands each call to an Engine
    <EngineMaker>
    Public Class WebBrowser
        Inherits ContextBoundObject
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Public Class EngineMakerAttribute
        Inherits ProxyAttribute

        Public Overrides Function CreateInstance(serverType As Type) As MarshalByRefObject
            Return DirectCast(New EngineProxy().GetTransparentProxy(), MarshalByRefObject)
        End Function
    End Class

    Public Class EngineProxy
        Inherits RealProxy
        Implements System.Runtime.Remoting.IRemotingTypeInfo

        Private ReadOnly Target As New Engine()

        Public Sub New()
            MyBase.New(GetType(WebBrowser))
        End Sub

        ' Calls the Engine's member of the same name; an event that it doesn't raise, or a call that needs
        ' nothing, does nothing
        Public Overrides Function Invoke(message As IMessage) As IMessage
            If TypeOf message Is IConstructionCallMessage Then
                Return EnterpriseServicesHelper.CreateConstructionReturnMessage(DirectCast(message, IConstructionCallMessage), DirectCast(GetTransparentProxy(), MarshalByRefObject))
            End If
            Dim asked As IMethodCallMessage = DirectCast(message, IMethodCallMessage)
            Dim member As MethodInfo = GetType(Engine).GetMethod(asked.MethodName, DirectCast(asked.MethodSignature, Type()))
            Try
                If member IsNot Nothing Then Return New ReturnMessage(member.Invoke(Target, asked.Args), Nothing, 0, Nothing, asked)
                If DirectCast(asked.MethodBase, MethodInfo).ReturnType IsNot GetType(Void) Then Throw New NotSupportedException()
                Return New ReturnMessage(Nothing, Nothing, 0, Nothing, asked)
            Catch ex As TargetInvocationException
                Return New ReturnMessage(ex.InnerException, asked)
            Catch ex As NotSupportedException
                Return New ReturnMessage(ex, asked)
            End Try
        End Function

        Public Function CanCastTo(fromType As Type, o As Object) As Boolean Implements System.Runtime.Remoting.IRemotingTypeInfo.CanCastTo
            Return fromType.IsAssignableFrom(GetType(IWebBrowser)) OrElse fromType.IsAssignableFrom(GetType(WebBrowser))
        End Function

        Public Property TypeName As String Implements System.Runtime.Remoting.IRemotingTypeInfo.TypeName
    End Class

    ' What a WebBrowser does, under the names of IWebBrowser's members
    Public Class Engine
        Implements INavigation

        Private Shared ReadOnly ExternalCall As New Regex("window\.external\.(\w+)\(((?:'(?:\\.|[^'\\])*'|""(?:\\.|[^""\\])*""|[^'"")])*)\)")
        Private Shared ReadOnly Argument As New Regex("'((?:\\.|[^'\\])*)'|""((?:\\.|[^""\\])*)""|([^,\s][^,]*)")
        Private Shared ReadOnly Escape As New Regex("\\(u[0-9a-fA-F]{4}|.)")

        Private Host As System.Windows.Forms.WebBrowser
        Private ReadOnly LinkList As New ListBox With {.Dock = DockStyle.Fill}
        Private ReadOnly LinkAddresses As New List(Of String)
        Private ReadOnly Watch As New Timer With {.Interval = 200}
        Private Shown As Integer = -1
        Private ReadOnly History As New List(Of String)
        Private Position As Integer = -1
        Private Page As Node

        Public Function Load(handle As IntPtr, width As Integer, height As Integer) As Boolean
            Host = DirectCast(Control.FromHandle(handle), System.Windows.Forms.WebBrowser)
            Host.Controls.Add(LinkList)
            AddHandler LinkList.Click, Sub() If LinkList.SelectedIndex >= 0 Then Go(LinkAddresses(LinkList.SelectedIndex))
            AddHandler Watch.Tick, AddressOf ShowLinks
            Watch.Start()
            Return True
        End Function

        ' Lists every link of the page, and lists them again whenever a tree has changed
        Private Sub ShowLinks(sender As Object, e As EventArgs)
            If Page Is Nothing OrElse Shown = Node.Changes Then Return
            SyncLock Node.Gate
                Shown = Node.Changes
                LinkList.BeginUpdate()
                LinkList.Items.Clear()
                LinkAddresses.Clear()
                For Each link As Node In Page.GetElementsByTagName("a")
                    Dim href As String = link.GetAttribute("href")
                    If href = "" Then Continue For
                    LinkList.Items.Add(link.InnerText.Trim() & "  <" & href & ">")
                    LinkAddresses.Add(href)
                Next
                LinkList.EndUpdate()
            End SyncLock
        End Sub

        Public Sub Go(url As String) Implements INavigation.Go
            If url.StartsWith("javascript:", StringComparison.OrdinalIgnoreCase) Then
                RunExternalCalls(url)
            Else
                Open(url, -1)
            End If
        End Sub

        ' Fetches and reads a page away from the window's thread, then shows it on that thread; a new page
        ' (place -1) ends the history after the current one
        Private Sub Open(url As String, place As Integer)
            Threading.ThreadPool.QueueUserWorkItem(
                Sub()
                    Dim address As String = url
                    Dim html As String
                    Try
                        Using answer As WebResponse = WebRequest.Create(url).GetResponse(), reader As New StreamReader(answer.GetResponseStream())
                            address = answer.ResponseUri.AbsoluteUri
                            html = reader.ReadToEnd()
                        End Using
                    Catch ex As System.Exception
                        If Not Uri.IsWellFormedUriString(url, UriKind.Absolute) Then address = "about:blank"
                        html = "<html><head></head><body>" & WebUtility.HtmlEncode(ex.Message) & "</body></html>"
                    End Try
                    Dim loaded As Node = Node.Parse(html, address)
                    Host.BeginInvoke(New MethodInvoker(Sub() Show(loaded, place)))
                End Sub)
        End Sub

        ' A fault of the program's handlers goes where the window's own faults go, as it would from a real engine
        Private Sub Show(loaded As Node, place As Integer)
            Try
                If place < 0 Then
                    History.RemoveRange(Position + 1, History.Count - Position - 1)
                    History.Add(loaded.Address)
                    place = History.Count - 1
                End If
                Position = place
                Page = loaded
                Shown = -1
                RaiseEvent LoadStarted(Me, New LoadStartedEventArgs(loaded.Address, Nothing))
                RaiseEvent LoadCommited(Me, New LoadCommitedEventArgs(loaded.Address))
                RaiseEvent LoadFinished(Me, New LoadFinishedEventArgs(loaded.Address))
            Catch ex As System.Exception
                Application.OnThreadException(ex)
            End Try
        End Sub

        ' Runs each window.external.Name(arguments) call of the address; the page's own functions are left out
        Private Sub RunExternalCalls(script As String)
            ' WebBrowser.Navigate marks the page unready before it calls Go, but a javascript: address keeps the page
            GetType(WebBrowserBase).GetField("documentReady", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Host, True)
            For Each found As Match In ExternalCall.Matches(script)
                Dim args As New List(Of Object)
                For Each arg As Match In Argument.Matches(found.Groups(2).Value)
                    args.Add(Escape.Replace(arg.Groups(1).Value & arg.Groups(2).Value & arg.Groups(3).Value.Trim(), AddressOf Unescape))
                Next
                CallByName(Host.ObjectForScripting, found.Groups(1).Value, CallType.Method, args.ToArray())
            Next
        End Sub

        Private Shared Function Unescape(escaped As Match) As String
            Dim code As String = escaped.Groups(1).Value
            Return If(code.Length = 5, ChrW(Convert.ToInt32(code.Substring(1), 16)).ToString(), code)
        End Function

        Public Function Back() As Boolean Implements INavigation.Back
            If Not CanGoBack Then Return False
            Open(History(Position - 1), Position - 1)
            Return True
        End Function

        Public Function Forward() As Boolean Implements INavigation.Forward
            If Not CanGoForward Then Return False
            Open(History(Position + 1), Position + 1)
            Return True
        End Function

        Public ReadOnly Property CanGoBack As Boolean Implements INavigation.CanGoBack
            Get
                Return Position > 0
            End Get
        End Property

        Public ReadOnly Property CanGoForward As Boolean Implements INavigation.CanGoForward
            Get
                Return Position < History.Count - 1
            End Get
        End Property

        Public ReadOnly Property HistoryCount As Integer Implements INavigation.HistoryCount
            Get
                Return History.Count
            End Get
        End Property

        Public ReadOnly Property Document As IDocument
            Get
                Return Page
            End Get
        End Property

        Public ReadOnly Property Navigation As INavigation
            Get
                Return Me
            End Get
        End Property

        ' The members that nothing calls

        Public Sub Go(index As Integer) Implements INavigation.Go
            Throw New NotSupportedException()
        End Sub
        Public Sub Go(index As Integer, relative As Boolean) Implements INavigation.Go
            Throw New NotSupportedException()
        End Sub
        Public Sub Go(url As String, flags As LoadFlags) Implements INavigation.Go
            Throw New NotSupportedException()
        End Sub
        Public Sub Home() Implements INavigation.Home
            Throw New NotSupportedException()
        End Sub
        Public Sub Reload() Implements INavigation.Reload
            Throw New NotSupportedException()
        End Sub
        Public Sub Reload(option1 As ReloadOption) Implements INavigation.Reload
            Throw New NotSupportedException()
        End Sub
        Public Sub [Stop]() Implements INavigation.Stop
            Throw New NotSupportedException()
        End Sub

        Public Event LoadStarted As LoadStartedEventHandler
        Public Event LoadCommited As LoadCommitedEventHandler
        Public Event LoadFinished As LoadFinishedEventHandler
    End Class

End Namespace
