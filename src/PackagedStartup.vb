Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

''' <summary>
''' غلاف التشغيل: يجهّز بيئة التشغيل المدمجة (WebView2) من الملفات المضغوطة
''' في موارد البرنامج ثم يشغّل البرنامج.
''' </summary>
Friend Module PackagedStartup

    ' تخزين مؤقت: لكل مكتبة تُحمَّل من الذاكرة مرة واحدة
    Private ReadOnly Loaded As New Dictionary(Of String, Assembly)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Windows Forms and WebView2 both need the main thread in a single-threaded apartment.
    ''' </summary>
    <STAThread>
    Public Sub Main(ByVal args As String())
        Try
            Prepare()
        Catch ex As Exception
            MsgBox("تعذر تجهيز ملفات تشغيل البرنامج:" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Welbedor pro")
            ' If preparation fails, the program is never started.
            Return
        End Try
        RunProgram(args)
    End Sub

    ' نسجّل محمّل المكتبات ونضبط متغيرات البيئة قبل تشغيل البرنامج.
    Friend Sub Prepare()
        ' The resolver has to be registered before any type from a packed library is touched,
        ' which is why the program itself runs only afterwards through RunProgram.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf FromInside

        Dim dataFolder = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Welbedor pro")
        ' WebView2 reads this variable when an environment is created, so browser data goes under
        ' LocalApplicationData\Welbedor pro\WebView2.
        Environment.SetEnvironmentVariable("WEBVIEW2_USER_DATA_FOLDER", IO.Path.Combine(dataFolder, "WebView2"))
        ' Selenium يقرأ مسار مديره من هذا المتغير.
        Environment.SetEnvironmentVariable("SE_MANAGER_PATH", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "selenium-manager", "windows", "selenium-manager.exe"))
        PrepareWebView(dataFolder)
    End Sub

    ' تُبقى الإحالة إلى البرنامج في دالة منفصلة، فلا يُحمَّل إلا بعد التجهيز.
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub RunProgram(ByVal args As String())
        My.MyApplication.Main(args)
    End Sub

    ' يكتب مكتبة WebView2Loader المُدمجة المناسبة لبنية المعالج في مجلد البيانات
    ' ثم يحدد مسارها عبر SetLoaderDllFolderPath.
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub PrepareWebView(ByVal dataFolder As String)
        ' For example, X64 becomes "x64", so the resource looked up is
        ' "pack/x64.WebView2Loader.dll".
        Dim arch = RuntimeInformation.ProcessArchitecture.ToString().ToLowerInvariant()
        Dim loader = Packed(arch & ".WebView2Loader.dll")
        If loader Is Nothing Then
            Throw New FileNotFoundException("WebView2Loader.dll (" & arch & ")")
        End If

        Dim version = GetType(Microsoft.Web.WebView2.Core.CoreWebView2Environment).Assembly.GetName().Version.ToString()
        ' Keying the folder by the WebView2 assembly version and architecture means a package
        ' upgrade or a change of bitness writes to a new folder instead of reusing an old loader.
        Dim folder = IO.Path.Combine(dataFolder, "native", version, arch)
        Dim target = IO.Path.Combine(folder, "WebView2Loader.dll")

        ' نستخرج من جديد عند غياب الملف أو اختلاف حجمه.
        Dim existing As New IO.FileInfo(target)
        If Not existing.Exists OrElse existing.Length <> loader.Length Then
            IO.Directory.CreateDirectory(folder)
            IO.File.WriteAllBytes(target, loader)
        End If

        ' This must happen before the loader library is first used, that is, before any
        ' CoreWebView2Environment is created.
        Microsoft.Web.WebView2.Core.CoreWebView2Environment.SetLoaderDllFolderPath(folder)
    End Sub

    ' تُجيب عن طلب المكتبة مباشرة من الموارد المضمنة في البرنامج.
    Private Function FromInside(ByVal sender As Object, ByVal e As ResolveEventArgs) As Assembly
        ' Only the simple name is kept, so a request for any version or culture of a name gets the
        ' same packed library.
        Dim name As String = New AssemblyName(e.Name).Name

        ' AssemblyResolve can fire on several threads; the lock keeps each name loaded once.
        SyncLock Loaded
            Dim cached As Assembly = Nothing
            If Loaded.TryGetValue(name, cached) Then Return cached

            Dim bytes = Packed(name & ".dll")
            ' Returning Nothing leaves names that are not packed to the runtime's normal failure.
            If bytes Is Nothing Then Return Nothing

            cached = Assembly.Load(bytes)
            Loaded(name) = cached
            Return cached
        End SyncLock
    End Function

    Private Function Packed(ByVal fileName As String) As Byte()
        ' Resources are named "pack/" plus the file name and are gzip-compressed; a missing
        ' resource yields Nothing, not an exception.
        Using stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("pack/" & fileName)
            If stream Is Nothing Then Return Nothing
            Using gz As New GZipStream(stream, CompressionMode.Decompress)
                Using ms As New MemoryStream()
                    gz.CopyTo(ms)
                    Return ms.ToArray()
                End Using
            End Using
        End Using
    End Function
End Module
