' Stand-in for Microsoft Edge WebView2 (Microsoft.Web.WebView2.WinForms and .Core), which needs Edge
' on Windows. No page is rendered and no JavaScript runs: navigating writes the page to
' <temp>/welbedor-pages/<form Name>.html and prints it, scripts and messages sent to the page are
' printed and kept in CoreWebView2.Output, and the page's own messages come in as lines on standard
' input (or through CoreWebView2.Deliver): "<form Name> <message>" for a named open form, else the
' page that navigated last and is still open. A JSON line is that JSON value, any other line a string.
Imports System.ComponentModel
Imports System.IO
Imports System.Text.Json
Imports System.Threading

Namespace Global.Microsoft.Web.WebView2.WinForms

    Public Class WebView2
        Inherits Control
        Implements ISupportInitialize

        Public Property AllowExternalDrop As Boolean
        Public Property CreationProperties As Object
        Public Property DefaultBackgroundColor As Color
        Public Property ZoomFactor As Double = 1.0R
        Public ReadOnly Property CoreWebView2 As Core.CoreWebView2

        Public Event NavigationCompleted As EventHandler(Of Core.CoreWebView2NavigationCompletedEventArgs)
        Public Event WebMessageReceived As EventHandler(Of Core.CoreWebView2WebMessageReceivedEventArgs)

        Public Function EnsureCoreWebView2Async(Optional environment As Core.CoreWebView2Environment = Nothing, Optional controllerOptions As Object = Nothing) As Task
            If _CoreWebView2 Is Nothing Then _CoreWebView2 = New Core.CoreWebView2(Me, If(environment, New Core.CoreWebView2Environment()))
            ' The task is already complete when it is returned, and controllerOptions is ignored.
            ' Real WebView2 finishes this call only after the browser process has started.
            Return Task.CompletedTask
        End Function

        Public Sub NavigateToString(htmlContent As String)
            CoreWebView2.NavigateToString(htmlContent)
        End Sub

        Public Function ExecuteScriptAsync(script As String) As Task(Of String)
            Return CoreWebView2.ExecuteScriptAsync(script)
        End Function

        Friend Sub RaiseNavigationCompleted(e As Core.CoreWebView2NavigationCompletedEventArgs)
            RaiseEvent NavigationCompleted(Me, e)
        End Sub

        Friend Sub RaiseWebMessageReceived(e As Core.CoreWebView2WebMessageReceivedEventArgs)
            RaiseEvent WebMessageReceived(Me, e)
        End Sub

        ''' <summary>
        ''' BeginInit and EndInit do nothing here, unlike the WinForms WebView2 control, which
        ''' defers creating the browser until EndInit.
        ''' </summary>
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace

Namespace Global.Microsoft.Web.WebView2.Core

    Public Enum CoreWebView2HostResourceAccessKind
        Allow = 1
    End Enum

    Public Enum CoreWebView2PrintOrientation
        Portrait = 0
    End Enum

    Public Class CoreWebView2PrintSettings
        Public Property ShouldPrintBackgrounds As Boolean
        Public Property ShouldPrintHeaderAndFooter As Boolean
        Public Property Orientation As CoreWebView2PrintOrientation
    End Class

    Public Class CoreWebView2Environment
        Public Shared ReadOnly Property LoaderDllFolderPath As String

        Public Shared Sub SetLoaderDllFolderPath(folderPath As String)
            _LoaderDllFolderPath = folderPath
        End Sub

        Public Shared Function CreateAsync(Optional browserExecutableFolder As String = Nothing, Optional userDataFolder As String = Nothing, Optional options As Object = Nothing) As Task(Of CoreWebView2Environment)
            ' The folder arguments and options are ignored. No browser runtime is located or
            ' started, unlike the real CreateAsync.
            Return Task.FromResult(New CoreWebView2Environment())
        End Function

        Public Function CreatePrintSettings() As CoreWebView2PrintSettings
            Return New CoreWebView2PrintSettings()
        End Function
    End Class

    Public Class CoreWebView2NavigationCompletedEventArgs
        Inherits EventArgs
        ''' <summary>
        ''' Every navigation reports success, because no page is actually loaded.
        ''' </summary>
        Public ReadOnly Property IsSuccess As Boolean = True
    End Class

    Public Class CoreWebView2WebMessageReceivedEventArgs
        Inherits EventArgs

        Private ReadOnly text As String
        Public ReadOnly Property WebMessageAsJson As String

        Friend Sub New(text As String, json As String)
            Me.text = text
            _WebMessageAsJson = json
        End Sub

        Public Function TryGetWebMessageAsString() As String
            If text Is Nothing Then Throw New ArgumentException("The message posted is not a string.")
            Return text
        End Function
    End Class

    Public Class CoreWebView2

        ''' <summary>Every line printed for the pages: "[form] page: …", "[form] script: …", "[form] message: …".</summary>
        Public Shared ReadOnly Output As New List(Of String)
        Private Shared ReadOnly Pages As New List(Of CoreWebView2)
        Private Shared lastOutput As DateTime = DateTime.Now
        Private Shared reader As Thread

        Private ReadOnly view As WinForms.WebView2
        Private ReadOnly folders As New Dictionary(Of String, String)
        Private html As String = ""
        Public ReadOnly Property Environment As CoreWebView2Environment

        Public Event NavigationCompleted As EventHandler(Of CoreWebView2NavigationCompletedEventArgs)
        Public Event WebMessageReceived As EventHandler(Of CoreWebView2WebMessageReceivedEventArgs)

        Friend Sub New(view As WinForms.WebView2, environment As CoreWebView2Environment)
            Me.view = view
            _Environment = environment
            SyncLock Pages
                If reader Is Nothing Then
                    reader = New Thread(AddressOf ReadStandardInput) With {.IsBackground = True}
                    reader.Start()
                End If
            End SyncLock
        End Sub

        Private ReadOnly Property FormName As String
            Get
                Return If(view.FindForm()?.Name, "")
            End Get
        End Property

        Private Sub Print(kind As String, text As String)
            Dim line = $"[{FormName}] {kind}: {text}"
            SyncLock Pages
                Output.Add(line)
                lastOutput = DateTime.Now
            End SyncLock
            Console.WriteLine(line)
        End Sub

        Public Sub NavigateToString(htmlContent As String)
            html = htmlContent
            Dim folder = Path.Combine(Path.GetTempPath(), "welbedor-pages")
            Directory.CreateDirectory(folder)
            Dim file = Path.Combine(folder, If(FormName = "", "page", FormName) & ".html")
            IO.File.WriteAllText(file, htmlContent)
            Dim title = Text.RegularExpressions.Regex.Match(htmlContent, "<title>(.*?)</title>", Text.RegularExpressions.RegexOptions.Singleline Or Text.RegularExpressions.RegexOptions.IgnoreCase).Groups(1).Value.Trim()
            SyncLock Pages
                Pages.Remove(Me)
                Pages.Add(Me)
            End SyncLock
            Print("page", title & " " & file)
            ' As in WebView2, NavigationCompleted comes later, on the UI thread.
            Dim context = If(SynchronizationContext.Current, New WindowsFormsSynchronizationContext())
            context.Post(Sub()
                             Dim e As New CoreWebView2NavigationCompletedEventArgs()
                             RaiseEvent NavigationCompleted(Me, e)
                             view.RaiseNavigationCompleted(e)
                         End Sub, Nothing)
        End Sub

        Public Function ExecuteScriptAsync(javaScript As String) As Task(Of String)
            Print("script", javaScript)
            ' The script never runs, and the result is always the JSON text "null". Real WebView2
            ' returns the script's result as JSON.
            Return Task.FromResult("null")
        End Function

        Public Sub PostWebMessageAsString(webMessageAsString As String)
            Print("message", webMessageAsString)
        End Sub

        Public Sub SetVirtualHostNameToFolderMapping(hostName As String, folderPath As String, accessKind As CoreWebView2HostResourceAccessKind)
            folders(hostName) = folderPath
        End Sub

        ''' <summary>Debian's chromium prints the page; True when the PDF was written.</summary>
        Public Function PrintToPdfAsync(resultFilePath As String, printSettings As CoreWebView2PrintSettings) As Task(Of Boolean)
            Dim page = html
            For Each host In folders
                page = page.Replace("https://" & host.Key & "/", New Uri(host.Value & "/").AbsoluteUri)
            Next
            Dim pdf = Path.GetFullPath(resultFilePath)
            Return Task.Run(Function()
                                Dim work = Path.Combine(Path.GetTempPath(), "welbedor-pdf-" & Guid.NewGuid().ToString("N"))
                                Directory.CreateDirectory(work)
                                Dim source = Path.Combine(work, "page.html")
                                File.WriteAllText(source, page)
                                ' printSettings is ignored. The page layout comes from headless
                                ' chromium's defaults and the flags here, not from the settings
                                ' object as in WebView2.
                                Dim args = $"--headless --no-sandbox --disable-gpu --disable-quic --no-first-run --disable-background-networking --disable-component-update --disable-sync --user-data-dir=""{work}"" --no-pdf-header-footer --print-to-pdf=""{pdf}"" ""{New Uri(source).AbsoluteUri}"""
                                Using chromium = Process.Start(New ProcessStartInfo("chromium", args) With {.UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
                                    chromium.StandardError.ReadToEndAsync()
                                    chromium.StandardOutput.ReadToEndAsync()
                                    chromium.WaitForExit(120000)
                                End Using
                                Return File.Exists(pdf)
                            End Function)
        End Function

        ''' <summary>Hands one message from the page to its form, as a line on standard input does.</summary>
        Public Shared Sub Deliver(line As String)
            Dim target As CoreWebView2 = Nothing
            Dim message = line
            SyncLock Pages
                Pages.RemoveAll(Function(p) p.view.IsDisposed OrElse p.view.FindForm() Is Nothing OrElse p.view.FindForm().IsDisposed)
                Dim open = Pages.Where(Function(p) p.view.FindForm().Visible).ToList()
                target = open.LastOrDefault(Function(p) p.FormName <> "" AndAlso line.StartsWith(p.FormName & " "))
                If target IsNot Nothing Then
                    message = line.Substring(target.FormName.Length + 1)
                Else
                    target = open.LastOrDefault()
                End If
            End SyncLock
            If target Is Nothing Then Throw New InvalidOperationException("No page is open.")

            Dim text As String = Nothing
            Dim json As String
            Try
                Using doc = JsonDocument.Parse(message)
                    If doc.RootElement.ValueKind = JsonValueKind.String Then text = doc.RootElement.GetString()
                    json = doc.RootElement.GetRawText()
                End Using
            Catch ex As JsonException
                text = message
                json = JsonSerializer.Serialize(message)
            End Try
            Dim e As New CoreWebView2WebMessageReceivedEventArgs(text, json)
            target.view.Invoke(Sub() target.RaiseWebMessageReceived(e))
        End Sub

        Private Sub RaiseWebMessageReceived(e As CoreWebView2WebMessageReceivedEventArgs)
            RaiseEvent WebMessageReceived(Me, e)
            view.RaiseWebMessageReceived(e)
        End Sub

        ' Each line waits until a page is open and the pages have been quiet for a second, so that
        ' lines piped in at once follow the pages they were meant for.
        Private Shared Sub ReadStandardInput()
            Do
                Dim line = Console.In.ReadLine()
                If line Is Nothing Then Return
                If line.Trim() = "" Then Continue Do
                Do
                    Thread.Sleep(200)
                    SyncLock Pages
                        If Pages.Count > 0 AndAlso (DateTime.Now - lastOutput).TotalSeconds >= 1 Then Exit Do
                    End SyncLock
                Loop
                Try
                    Deliver(line)
                Catch ex As Exception
                    Console.WriteLine("[stdin] " & ex.Message)
                End Try
            Loop
        End Sub
    End Class
End Namespace
