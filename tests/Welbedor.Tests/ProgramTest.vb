Imports System.Reflection
Imports Microsoft.Data.Sqlite
Imports Microsoft.Web.WebView2.Core

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Base of the tests: xunit makes one instance per test, so each test gets a fresh data folder
''' (LocalApplicationData, ApplicationData and the registry under Home) and, once started, a UI
''' thread of its own whose message loop is the program's.
''' </summary>
Public MustInherit Class ProgramTest
    Implements IDisposable
    ''' <summary>This test's folder: share/ is LocalApplicationData, config/ ApplicationData, registry/ the registry.</summary>
    Protected ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "welbedor-test-" & Guid.NewGuid().ToString("N"))
    Private marshal As Control
    Private ui As Thread

    Shared Sub New()
        ' An error that escapes a form (an Async Sub that goes on after its test) is printed; it
        ' must not end the UI thread of the test that runs then.
        AddHandler Application.ThreadException, Sub(sender, e) Console.WriteLine("[ui] " & e.Exception.ToString())
    End Sub

    Protected Sub New()
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Home, "share"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Home, "config"))
        ' Mono keeps the registry's folder and open keys for the whole process.
        Dim keys = GetType(Microsoft.Win32.Registry).Assembly.GetType("Microsoft.Win32.KeyHandler")
        keys.GetField("user_store", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, Path.Combine(Home, "registry"))
        For Each cache In {"key_to_handler", "dir_to_handler"}
            CType(keys.GetField(cache, BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing), Collections.Hashtable).Clear()
        Next
        CoreWebView2.Output.Clear()
    End Sub

    ''' <summary>
    ''' Ends this test's UI thread, so that no form or timer of it runs beside the next test's.
    ''' Its forms are disposed, not closed (the dashboard's Closed handler runs End), the login form
    ''' last, as its going ends the thread's message loop.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If ui Is Nothing OrElse Not ui.IsAlive Then Return
        ' Not Invoke: a thread whose login the test closed may be ending, and would never answer.
        Dim done = marshal.BeginInvoke(Sub()
                                           For Each form In Application.OpenForms.Cast(Of Form)().Where(Function(f) Not f.InvokeRequired).OrderBy(Function(f) TypeOf f Is login_email).ToList()
                                               form.Dispose()
                                           Next
                                           Application.ExitThread()
                                       End Sub)
        done.AsyncWaitHandle.WaitOne(10000)
    End Sub

    ''' <summary>The database file of the stand-in SQL Server.</summary>
    Protected ReadOnly Property Database As String
        Get
            Return Path.Combine(Home, "share", "Welbedor pro", "SqlServer", "Welbedor_pro.db")
        End Get
    End Property

    ''' <summary>Runs SQL on the program's database and returns the rows of every statement, columns joined by "|".</summary>
    Protected Function Sql(text As String) As List(Of String)
        Dim rows As New List(Of String)
        Using db As New SqliteConnection("Data Source=" & Database & ";Pooling=False")
            db.Open()
            Using cmd As New SqliteCommand(text, db), r = cmd.ExecuteReader()
                Do
                    While r.Read()
                        rows.Add(String.Join("|", Enumerable.Range(0, r.FieldCount).Select(Function(i) Convert.ToString(r.GetValue(i), Globalization.CultureInfo.InvariantCulture))))
                    End While
                Loop While r.NextResult()
            End Using
        End Using
        Return rows
    End Function

    ''' <summary>Starts the program as its users do, PackagedStartup.Main, on a new STA thread.</summary>
    Protected Sub StartProgram()
        StartUi(Sub() PackagedStartup.Main({}))
    End Sub

    ''' <summary>Starts a new STA thread whose message loop is main's (Application.Run when none).</summary>
    Protected Sub StartUi(Optional main As Action = Nothing)
        Dim ready As New ManualResetEventSlim()
        ui = New Thread(Sub()
                                 marshal = New Control()
                                 marshal.CreateControl()
                                 ' Mono's WindowsFormsSynchronizationContext sends every Await's
                                 ' continuation to one shared control: this thread's, as the program's
                                 ' one UI thread would be, and not an earlier test's.
                                 Dim context = GetType(WindowsFormsSynchronizationContext)
                                 Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(context.TypeHandle)
                                 context.GetField("invoke_control", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, marshal)
                                 ready.Set()
                                 If main Is Nothing Then Application.Run() Else main()
                             End Sub) With {.IsBackground = True}
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ready.Wait()
    End Sub

    ''' <summary>The machine's regional culture: the program's threads, this test's and the page's messages (which carry the sender's) take it.</summary>
    Protected Sub UseCulture(name As String)
        Dim culture As New Globalization.CultureInfo(name)
        Globalization.CultureInfo.DefaultThreadCurrentCulture = culture
        Thread.CurrentThread.CurrentCulture = culture
        OnUi(Sub() Thread.CurrentThread.CurrentCulture = culture)
    End Sub

    ''' <summary>Runs f on the UI thread and waits for its result.</summary>
    Protected Function OnUi(Of T)(f As Func(Of T)) As T
        Return CType(marshal.Invoke(f), T)
    End Function

    Protected Sub OnUi(a As Action)
        marshal.Invoke(a)
    End Sub

    ''' <summary>Waits until the condition, checked on the UI thread, holds.</summary>
    Protected Sub WaitFor(condition As Func(Of Boolean), what As String, Optional seconds As Integer = 60)
        Dim limit = DateTime.Now.AddSeconds(seconds)
        Do Until OnUi(condition)
            If DateTime.Now > limit Then Throw New TimeoutException("Waited in vain for " & what)
            Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>Waits for a visible open form of type T and returns the newest.</summary>
    Protected Function OpenForm(Of T As Form)() As T
        Dim found As T = Nothing
        WaitFor(Function()
                    found = Application.OpenForms.OfType(Of T)().LastOrDefault(Function(f) f.Visible)
                    Return found IsNot Nothing
                End Function, GetType(T).Name)
        Return found
    End Function

    ''' <summary>Every line the WebView2 stand-in printed so far.</summary>
    Protected Function Printed() As String()
        Return OnUi(Function() CoreWebView2.Output.ToArray())
    End Function

    ''' <summary>Waits for a printed line that starts with start and returns it.</summary>
    Protected Function WaitForLine(start As String) As String
        WaitFor(Function() Printed().Any(Function(l) l.StartsWith(start)), start)
        Return Printed().Last(Function(l) l.StartsWith(start))
    End Function

    ''' <summary>
    ''' The page posts line, as a line on standard input would; it runs apart from the test so a
    ''' message box it shows can be answered with AnswerMessageBox.
    ''' </summary>
    Protected Function Send(line As String) As Task
        Return Task.Run(Sub() CoreWebView2.Deliver(line))
    End Function

    ''' <summary>Waits for the message box the program shows (Mono's is a Form), clicks the button with that text ("OK", "Yes", "No", "Cancel") and returns the box's caption and text as "caption: text".</summary>
    Protected Function AnswerMessageBox(Optional button As String = "OK") As String
        Dim box As Form = Nothing
        WaitFor(Function()
                    box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible)
                    Return box IsNot Nothing
                End Function, "a message box")
        Return OnUi(Function()
                        Dim text = box.Text & ": " & CStr(box.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(box))
                        box.Controls.OfType(Of Button)().First(Function(b) b.Text = button).PerformClick()
                        Return text
                    End Function)
    End Function
End Class
