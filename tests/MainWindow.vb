Imports System.Threading

' The window tests share the program's globals and a display, so they run one at a time
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the program's own Main window as a user does: it shows the window, types addresses, presses the
''' toolbar's buttons, and pumps the window's messages until the page or the fetch is done. It runs under Xvfb
''' with the stand-in browser engine and the stub sites (stubs/start test).
''' </summary>
Friend Class MainWindow
    Implements IDisposable

    Friend ReadOnly Form As New Main()
    Private Loads As Integer
    Private Failure As Exception

    Friend Sub New()
        AddHandler Application.ThreadException, AddressOf Failed
        AddHandler Form.WebBrowser1.DocumentCompleted, Sub() Loads += 1
        Form.Show()
        ' Each test starts with no stored data and no cached posts, before the home page opens
        For Each stored As String In Directory.GetFiles(XMLPath)
            File.Delete(stored)
        Next
        CLPostObjsList = Nothing
        WaitFor(Function() Loads = 1)
    End Sub

    Private Sub Failed(sender As Object, e As ThreadExceptionEventArgs)
        Failure = e.Exception
    End Sub

    ' Pumps the window's messages until the condition holds; a fault of the program fails the test
    Friend Sub WaitFor(done As Func(Of Boolean))
        Dim limit As Date = Now.AddSeconds(30)
        Do
            Application.DoEvents()
            If Failure IsNot Nothing Then Throw New InvalidOperationException("The program failed", Failure)
            If done() Then Return
            If Now > limit Then Throw New TimeoutException()
            Thread.Sleep(10)
        Loop
    End Sub

    ' Presses a toolbar button and waits for the page that it opens
    Friend Sub Press(button As ToolStripButton)
        Dim before As Integer = Loads
        button.PerformClick()
        WaitFor(Function() Loads > before)
    End Sub

    Friend Sub Go(address As String)
        Form.AddressBar.Text = address
        Press(Form.btnGo)
    End Sub

    ' Opens a category or search page and waits until its pictures are in
    Friend Sub OpenCategory(address As String)
        Go(address)
        WaitFor(Function() Form.lblStatus.Text.Contains("pictures was injected by cache"))
    End Sub

    ' Follows a javascript: link as the page calls it: the address sent with Go runs at once, in the same page
    Friend Sub Run(link As String)
        Assert.StartsWith("javascript:window.external.", link)
        Form.AddressBar.Text = link
        Form.btnGo.PerformClick()
        WaitFor(Function() True)
    End Sub

    Friend Function Element(id As String) As String
        Return Form.WebBrowser1.Document.GetElementById(id).InnerHtml
    End Function

    Friend Function Link(id As String) As String
        Return Form.WebBrowser1.Document.GetElementById(id).GetAttribute("href")
    End Function

    Friend Function LinkNamed(text As String) As String
        For Each anchor As HtmlElement In Form.WebBrowser1.Document.GetElementsByTagName("a")
            If anchor.InnerText = text Then Return anchor.GetAttribute("href")
        Next
        Throw New InvalidOperationException("No link " & text)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler Application.ThreadException, AddressOf Failed
        Form.Close()
        Form.Dispose()
    End Sub
End Class
