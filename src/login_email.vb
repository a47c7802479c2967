Imports System.Globalization
Imports System.Management
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

''' <summary>
''' Login form that hosts a WebView2 control showing an HTML page built in code. The page posts JSON
''' strings back to the form, and WebView2_MessageReceived sends each one down the login path or the
''' trial path. Both paths end by filling UserSession, sending a heartbeat, hiding this form and
''' showing frmDashboard. Any failure is reported by calling the page's showError function through
''' ExecuteScriptAsync.
''' </summary>
Public Class login_email

    ''' <summary>
    ''' Endpoint that PerformLogin posts the signed JSON body to.
    ''' </summary>
    Friend Const API_URL As String = "https://login.example/api/login.php"
    ''' <summary>
    ''' Used twice: as the X-Api-Key header value and as the HMAC key that signs the request body.
    ''' The server must hold the same value to reproduce the signature.
    ''' </summary>
    Friend Const API_KEY As String = "YOUR_API_KEY"

    ''' <summary> لو الاشتراك انتهى يرجّع تاريخ الانتهاء، غير كده يرجّع Nothing (الدخول مسموح) </summary>
    Private Shared Function SubscriptionExpiredOn(data As JsonElement) As Date?
        ' One JsonElement is reused for both lookups. Each TryGetProperty call overwrites it.
        Dim prop As JsonElement = Nothing

        ' The admin role is checked before endDate, so an admin account is never blocked however
        ' old its end date. The match ignores case, so "Admin" and "ADMIN" qualify too.
        If data.TryGetProperty("role", prop) AndAlso String.Equals(prop.ToString(), "admin", StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If

        ' A missing endDate, or one that is JSON null or a number, returns Nothing, and the login
        ' goes ahead.
        If Not data.TryGetProperty("endDate", prop) OrElse prop.ValueKind <> JsonValueKind.String Then
            Return Nothing
        End If

        Dim endDt As Date
        ' Parsed with invariant culture, so the result does not depend on the machine's regional
        ' settings. A string that cannot be parsed also falls through to Nothing.
        If Date.TryParse(prop.GetString(), CultureInfo.InvariantCulture, DateTimeStyles.None, endDt) Then
            ' Only the date parts are compared, and the comparison is strict. An end date of
            ' yesterday at any hour returns that value. An end date of today, even one already
            ' past its time, still allows login.
            If endDt.Date < Date.Today Then
                Return endDt
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Yields one of three shapes. It returns the first non-empty ProcessorId from WMI. If the WMI
    ''' query throws, it returns machine name + "_" + user name. If the query succeeds but no
    ''' processor reports an id, it returns the bare machine name.
    ''' </summary>
    Friend Shared Function GetDeviceId() As String
        Try
            Dim searcher As New ManagementObjectSearcher("SELECT ProcessorId FROM Win32_Processor")
            For Each mo As ManagementObject In searcher.Get()
                Dim id = mo("ProcessorId")?.ToString()
                ' The null-conditional call turns a missing ProcessorId into Nothing, so such rows
                ' are skipped rather than throwing.
                If Not String.IsNullOrEmpty(id) Then Return id
            Next
        Catch ex As Exception
            Return Environment.MachineName & "_" & Environment.UserName
        End Try
        Return Environment.MachineName
    End Function

    ''' <summary>
    ''' Key and data are both encoded as UTF-8 before hashing. The 32-byte HMAC-SHA256 result comes
    ''' back as a 64-character lowercase hex string.
    ''' </summary>
    Friend Shared Function CalculateHmac(data As String, key As String) As String
        Dim keyBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(key)
        Dim dataBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(data)

        Using hmac As New System.Security.Cryptography.HMACSHA256(keyBytes)
            Dim hashBytes() As Byte = hmac.ComputeHash(dataBytes)
            ' BitConverter writes bytes as dash-separated uppercase pairs. For bytes AB and 01 it
            ' gives "AB-01", which becomes "ab01" after the dash is removed and the text is
            ' lowercased.
            Return BitConverter.ToString(hashBytes).Replace("-", "").ToLower()
        End Using
    End Function

    ''' <summary>
    ''' The element ids email, password and rememberMe, and the showError function, are targeted by
    ''' scripts injected from login_email_Load and the message/login handlers. Renaming any of them
    ''' here breaks those calls without an error at build time.
    ''' </summary>
    Private Function GetLoginHtml() As String
        Dim html As New System.Text.StringBuilder()
        html.AppendLine("<!DOCTYPE html>")
        ' The page is right-to-left because the interface text is Arabic.
        html.AppendLine("<html lang=""ar"" dir=""rtl"">")
        html.AppendLine("<head>")
        html.AppendLine("    <meta charset=""UTF-8"">")
        html.AppendLine("    <meta name=""viewport"" content=""width=device-width, initial-scale=1.0"">")
        html.AppendLine("    <title>تسجيل الدخول</title>")
        html.AppendLine("    <style>")
        html.AppendLine("        * { margin: 0; padding: 0; box-sizing: border-box; }")
        html.AppendLine("        body { font-family: Segoe UI, Tahoma, Geneva, Verdana, sans-serif; background: linear-gradient(135deg, #667eea 0%, #764ba2 100%); min-height: 100vh; display: flex; justify-content: center; align-items: center; padding: 20px; }")
        html.AppendLine("        .login-container { background: white; border-radius: 20px; box-shadow: 0 20px 60px rgba(0,0,0,0.3); padding: 40px; width: 100%; max-width: 400px; animation: slideUp 0.5s ease; }")
        html.AppendLine("        @keyframes slideUp { from { opacity: 0; transform: translateY(30px); } to { opacity: 1; transform: translateY(0); } }")
        html.AppendLine("        .logo { text-align: center; margin-bottom: 30px; }")
        html.AppendLine("        .logo h1 { color: #667eea; font-size: 28px; margin-bottom: 10px; }")
        html.AppendLine("        .logo p { color: #718096; font-size: 14px; }")
        html.AppendLine("        .form-group { margin-bottom: 20px; }")
        html.AppendLine("        label { display: block; color: #4a5568; font-size: 14px; font-weight: 600; margin-bottom: 8px; }")
        html.AppendLine("        input { width: 100%; padding: 12px 16px; border: 2px solid #e2e8f0; border-radius: 10px; font-size: 15px; transition: all 0.3s ease; outline: none; }")
        html.AppendLine("        input:focus { border-color: #667eea; box-shadow: 0 0 0 3px rgba(102,126,234,0.1); }")
        html.AppendLine("        .btn-login { width: 100%; padding: 14px; background: linear-gradient(135deg, #667eea 0%, #764ba2 100%); color: white; border: none; border-radius: 10px; font-size: 16px; font-weight: 600; cursor: pointer; transition: all 0.3s ease; margin-top: 10px; }")
        html.AppendLine("        .btn-login:hover { transform: translateY(-2px); box-shadow: 0 10px 20px rgba(102,126,234,0.3); }")
        html.AppendLine("        .btn-login:active { transform: translateY(0); }")
        html.AppendLine("        .btn-login:disabled { background: #cbd5e0; cursor: not-allowed; transform: none; }")
        html.AppendLine("        .btn-trial { width: 100%; padding: 14px; background: transparent; color: #667eea; border: 2px solid #667eea; border-radius: 10px; font-size: 16px; font-weight: 600; cursor: pointer; transition: all 0.3s ease; margin-top: 10px; }")
        html.AppendLine("        .btn-trial:hover { background: #667eea; color: white; transform: translateY(-2px); }")
        ' The error box starts hidden. Only showError makes it visible.
        html.AppendLine("        .error-message { background: #fed7d7; color: #c53030; padding: 12px; border-radius: 8px; margin-bottom: 20px; font-size: 14px; display: none; }")
        html.AppendLine("        .loading { display: inline-block; width: 16px; height: 16px; border: 3px solid rgba(255,255,255,0.3); border-radius: 50%; border-top-color: white; animation: spin 0.8s linear infinite; margin-left: 8px; }")
        html.AppendLine("        @keyframes spin { to { transform: rotate(360deg); } }")
        html.AppendLine("        .remember-me { display: flex; align-items: center; gap: 8px; margin-bottom: 10px; font-size: 14px; color: #4a5568; }")
        html.AppendLine("        .remember-me input[type=""checkbox""] { width: auto; cursor: pointer; }")
        html.AppendLine("    </style>")
        html.AppendLine("</head>")
        html.AppendLine("<body>")
        html.AppendLine("    <div class=""login-container"">")
        html.AppendLine("        <div class=""logo"">")
        html.AppendLine("            <h1>أقساطي</h1>")
        html.AppendLine("            <p>تسجيل الدخول إلى حسابك</p>")
        html.AppendLine("        </div>")
        html.AppendLine("        <div id=""errorMessage"" class=""error-message""></div>")
        html.AppendLine("        <form id=""loginForm"">")
        html.AppendLine("            <div class=""form-group"">")
        html.AppendLine("                <label for=""email"">البريد الإلكتروني</label>")
        html.AppendLine("                <input type=""email"" id=""email"" name=""email"" required placeholder=""example@email.com"" autocomplete=""email"">")
        html.AppendLine("            </div>")
        html.AppendLine("            <div class=""form-group"">")
        html.AppendLine("                <label for=""password"">كلمة المرور</label>")
        html.AppendLine("                <input type=""password"" id=""password"" name=""password"" required placeholder=""••••••••"" autocomplete=""current-password"">")
        html.AppendLine("            </div>")
        html.AppendLine("            <div class=""remember-me"">")
        html.AppendLine("                <input type=""checkbox"" id=""rememberMe"" name=""rememberMe"">")
        html.AppendLine("                <label for=""rememberMe"" style=""cursor: pointer; font-weight: normal; margin: 0;"">تذكرني</label>")
        html.AppendLine("            </div>")
        html.AppendLine("            <button type=""submit"" class=""btn-login"" id=""loginBtn"">تسجيل الدخول</button>")
        html.AppendLine("            <button type=""button"" class=""btn-trial"" id=""trialBtn"">تجربة مجانية (أسبوع)</button>")
        html.AppendLine("        </form>")
        html.AppendLine("    </div>")
        html.AppendLine("    <script>")
        html.AppendLine("        const loginForm = document.getElementById('loginForm');")
        html.AppendLine("        const loginBtn = document.getElementById('loginBtn');")
        html.AppendLine("        const trialBtn = document.getElementById('trialBtn');")
        html.AppendLine("        const errorMessage = document.getElementById('errorMessage');")
        html.AppendLine("        const emailInput = document.getElementById('email');")
        html.AppendLine("        const passwordInput = document.getElementById('password');")
        html.AppendLine("        const rememberMeCheckbox = document.getElementById('rememberMe');")
        html.AppendLine("        ")
        html.AppendLine("        let errorTimer = null;")
        ' Besides showing the text, showError re-enables the login button and restores its label.
        ' That is how a failure reported from the .NET side unlocks the form again.
        html.AppendLine("        function showError(message) {")
        html.AppendLine("            errorMessage.textContent = message;")
        html.AppendLine("            errorMessage.style.display = 'block';")
        html.AppendLine("             loginBtn.disabled = false; loginBtn.innerHTML = 'تسجيل الدخول';")
        ' Clearing the previous timer gives each new error a full five seconds. Without it, an
        ' older timer could hide a newer message early.
        html.AppendLine("            clearTimeout(errorTimer);")
        html.AppendLine("            errorTimer = setTimeout(() => { errorMessage.style.display = 'none'; }, 5000);")
        html.AppendLine("        }")
        html.AppendLine("        ")
        ' The trial button has type=button, so it never submits the form. It posts only an action
        ' field.
        html.AppendLine("        trialBtn.addEventListener('click', () => {")
        html.AppendLine("             window.chrome.webview.postMessage(JSON.stringify({ action: 'trial' }));")
        html.AppendLine("        });")
        html.AppendLine("        ")
        ' preventDefault stops the browser from navigating away. The form data reaches .NET only
        ' through postMessage.
        html.AppendLine("        loginForm.addEventListener('submit', (e) => {")
        html.AppendLine("            e.preventDefault();")
        ' The email is trimmed but the password is sent exactly as typed.
        html.AppendLine("            const email = emailInput.value.trim();")
        html.AppendLine("            const password = passwordInput.value;")
        html.AppendLine("            if (!email || !password) { showError('الرجاء إدخال البريد الإلكتروني وكلمة المرور'); return; }")
        html.AppendLine("            ")
        ' The button stays disabled until showError runs. On success it is never re-enabled,
        ' because the whole form is hidden.
        html.AppendLine("            loginBtn.disabled = true;")
        html.AppendLine("            loginBtn.innerHTML = 'جاري تسجيل الدخول... <span class=""loading""></span>';")
        html.AppendLine("            ")
        html.AppendLine("            // Send data to VB.NET")
        html.AppendLine("            const data = {")
        html.AppendLine("                action: 'login',")
        html.AppendLine("                email: email,")
        html.AppendLine("                password: password,")
        html.AppendLine("                rememberMe: rememberMeCheckbox.checked")
        html.AppendLine("            };")
        ' The object is sent as a JSON string, which matches the TryGetWebMessageAsString call on
        ' the receiving side.
        html.AppendLine("            window.chrome.webview.postMessage(JSON.stringify(data));")
        html.AppendLine("        });")
        html.AppendLine("    </script>")
        html.AppendLine("</body>")
        html.AppendLine("</html>")
        Return html.ToString()
    End Function

    ''' <summary>
    ''' If the database check reports failure, the application exits before WebView2 is initialized.
    ''' </summary>
    Private Async Sub login_email_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not CreateWelbedorDatabase.CreateDatabaseIfNotExists() Then
            Application.Exit()
            Exit Sub
        End If

        Try
            ' CoreWebView2 is Nothing until this completes. Passing Nothing uses the default
            ' environment.
            Await WebView21.EnsureCoreWebView2Async(Nothing)

            ' The message handler is attached before any page loads, so no posted message can
            ' arrive unhandled.
            AddHandler WebView21.CoreWebView2.WebMessageReceived, AddressOf WebView2_MessageReceived

            ' The saved login is filled in once the page has loaded, however long that takes.
            Dim loaded As New TaskCompletionSource(Of Boolean)
            ' The completion handler is attached before navigation starts so the first event is
            ' not missed. TrySetResult ignores later NavigationCompleted events instead of
            ' throwing.
            AddHandler WebView21.CoreWebView2.NavigationCompleted, Sub() loaded.TrySetResult(True)
            WebView21.NavigateToString(GetLoginHtml())

            ' Injecting the saved credentials must wait until the page's DOM exists. Otherwise
            ' getElementById would return null in the script.
            Await loaded.Task

            If My.Settings.RememberMe Then
                Dim savedEmail As String = My.Settings.SavedEmail
                ' The stored value is passed through Unprotect whether or not it was protected
                ' when saved.
                Dim savedPassword As String = PasswordSecurity.Unprotect(My.Settings.SavedPassword)

                ' A non-empty result from a stored value that IsProtected rejects is rewritten in
                ' protected form. Later loads then find it protected.
                If savedPassword <> "" AndAlso Not PasswordSecurity.IsProtected(My.Settings.SavedPassword) Then
                    My.Settings.SavedPassword = PasswordSecurity.Protect(savedPassword)
                    My.Settings.Save()
                End If

                ' Fields are filled only when both email and password are present. A half-saved
                ' pair leaves the form empty.
                If Not String.IsNullOrEmpty(savedEmail) AndAlso Not String.IsNullOrEmpty(savedPassword) Then
                    ' JsonSerializer.Serialize emits each value as a quoted, escaped JavaScript
                    ' string literal, so quotes or backslashes in the saved text cannot break the
                    ' script.
                    Await WebView21.CoreWebView2.ExecuteScriptAsync($"
                        document.getElementById('email').value = {JsonSerializer.Serialize(savedEmail)};
                        document.getElementById('password').value = {JsonSerializer.Serialize(savedPassword)};
                        document.getElementById('rememberMe').checked = true;
                    ")
                End If
            End If

        Catch ex As Exception
            ' Covers initialization, navigation and injection failures alike. The form stays open
            ' without a working page.
            MessageBox.Show("فشل في تحميل صفحة تسجيل الدخول: " & ex.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' This is an Async Sub event handler, so its exceptions surface only through the catch below.
    ''' </summary>
    Private Async Sub WebView2_MessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        Try
            Dim message As String = e.TryGetWebMessageAsString()

            Dim jsonDoc As JsonDocument = Nothing
            ' A message that is not valid JSON leaves jsonDoc as Nothing and is ignored without
            ' feedback.
            Try
                jsonDoc = JsonDocument.Parse(message)
            Catch
            End Try

            If jsonDoc IsNot Nothing Then
                ' Passing Nothing as the out argument turns TryGetProperty into a plain existence
                ' check. Messages without an action are ignored, as are actions other than login
                ' and trial.
                If jsonDoc.RootElement.TryGetProperty("action", Nothing) Then
                    Dim action = jsonDoc.RootElement.GetProperty("action").GetString()

                    If action = "login" Then
                        ' GetProperty throws when a field is missing or of the wrong type. That
                        ' lands in the outer catch and shows a message box, not showError.
                        Dim email As String = jsonDoc.RootElement.GetProperty("email").GetString()
                        Dim password As String = jsonDoc.RootElement.GetProperty("password").GetString()
                        Dim rememberMe As Boolean = jsonDoc.RootElement.GetProperty("rememberMe").GetBoolean()

                        Await PerformLogin(email, password, rememberMe)
                    ElseIf action = "trial" Then
                        ' A trial that has not started is started here. Only a successful start is
                        ' treated as Valid.
                        Dim ts As TrialManager.TrialStatus = TrialManager.CheckTrialStatus()
                        If ts = TrialManager.TrialStatus.NotStarted AndAlso TrialManager.StartTrial() Then
                            ts = TrialManager.TrialStatus.Valid
                        End If
                        If ts <> TrialManager.TrialStatus.Valid Then
                            ' Expired gets one message. Any other non-valid status, including a
                            ' failed start, gets the message about tampering with time or data.
                            Dim msg = If(ts = TrialManager.TrialStatus.Expired, "عذراً، لقد انتهت الفترة التجريبية المجانية.", "لا يمكن بدء الفترة التجريبية (تلاعب في الوقت أو البيانات).")
                            Await WebView21.CoreWebView2.ExecuteScriptAsync($"showError({Json.JsonSerializer.Serialize(msg)});")
                        Else
                            ' Trial sessions use a fixed local identity instead of server data.
                            ' The end date comes from TrialManager.
                            UserSession.CurrentUserEmail = "trial@local"
                            UserSession.CurrentUserId = "TRIAL_USER"
                            UserSession.CurrentUserRole = "Trial"
                            UserSession.CurrentUserEndDate = TrialManager.TrialEndsAt()
                            Await HeartbeatModule.SendAppHeartbeat("trial@local")
                            ' BeginInvoke queues the form switch on this form's UI thread after
                            ' the awaited heartbeat. This form is hidden, not closed, so it stays
                            ' alive behind the dashboard.
                            BeginInvoke(Sub()
                                            Dim frm As New frmDashboard()
                                            Me.Hide()
                                            frm.Show()
                                        End Sub)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            MessageBox.Show("خطأ في معالجة الرسالة: " & ex.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Signs and posts the credentials, then reads the JSON reply. A success reply passes through
    ''' the expiry check before any session state or remembered credentials are written. Every other
    ''' outcome ends in showError.
    ''' </summary>
    Private Async Function PerformLogin(email As String, password As String, rememberMe As Boolean) As Task
        Try
            ' A fixed suffix is appended to the hardware-derived id before it is sent.
            Dim deviceId As String = GetDeviceId() & " - Welbedor pro"

            Dim requestData As New Dictionary(Of String, String) From {
                {"email", email},
                {"password", password},
                {"deviceId", deviceId}
            }

            ' This exact string is both signed and sent as the body. The signature therefore
            ' matches the bytes the server receives, and serializing twice could break that match.
            Dim jsonFields As String = JsonSerializer.Serialize(requestData)
            Dim signature As String = CalculateHmac(jsonFields, API_KEY)

            Using client As New HttpClient()
                client.DefaultRequestHeaders.Accept.Clear()
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                client.DefaultRequestHeaders.Add("X-Api-Key", API_KEY)
                client.DefaultRequestHeaders.Add("X-Api-Signature", signature)

                Dim content As New StringContent(jsonFields, System.Text.Encoding.UTF8, "application/json")
                ' The HTTP status code is not inspected. The body is parsed whatever the status,
                ' so a non-JSON error page throws into the catch below.
                Dim response As HttpResponseMessage = Await client.PostAsync(API_URL, content)
                Dim responseString As String = Await response.Content.ReadAsStringAsync()

                Dim responseDoc As JsonDocument = JsonDocument.Parse(responseString)
                ' The reply must contain a boolean success field. If it is missing or not a
                ' boolean, an exception is thrown and reported as a connection failure.
                Dim isSuccess As Boolean = responseDoc.RootElement.GetProperty("success").GetBoolean()

                If isSuccess Then
                    Dim data = responseDoc.RootElement.GetProperty("data")
                    ' An expired subscription shows the end date formatted as yyyy-MM-dd.
                    ' UserSession and the remembered credentials are left untouched.
                    Dim expiredOn = SubscriptionExpiredOn(data)
                    If expiredOn IsNot Nothing Then
                        Dim endMsg = $"انتهى اشتراكك بتاريخ {expiredOn.Value:yyyy-MM-dd}. جدد الاشتراك ثم سجل الدخول."
                        Await WebView21.CoreWebView2.ExecuteScriptAsync($"showError({JsonSerializer.Serialize(endMsg)});")
                    Else
                        UserSession.CurrentUserEmail = data.GetProperty("email").GetString()

                        Dim idProp As Text.Json.JsonElement
                        Dim userId As String = ""
                        ' The id may arrive as a JSON number or a string, and both become text. A
                        ' number outside the Int32 range makes GetInt32 throw. A missing id leaves
                        ' an empty string.
                        If data.TryGetProperty("id", idProp) Then
                            If idProp.ValueKind = JsonValueKind.Number Then
                                Dim numId As Integer = data.GetProperty("id").GetInt32()
                                userId = numId.ToString()
                            Else
                                userId = data.GetProperty("id").GetString()
                            End If
                        End If
                        UserSession.CurrentUserId = userId
                        ' Role is required here. If it is absent, GetProperty throws into the
                        ' catch.
                        UserSession.CurrentUserRole = data.GetProperty("role").GetString()

                        Dim endDateProp As Text.Json.JsonElement
                        If data.TryGetProperty("endDate", endDateProp) Then
                            Dim parsedEndDate As Date
                            ' Unlike SubscriptionExpiredOn, this parse uses the current culture.
                            ' If the value is null or unparseable, CurrentUserEndDate keeps
                            ' whatever it held before.
                            If DateTime.TryParse(data.GetProperty("endDate").GetString(), parsedEndDate) Then
                                UserSession.CurrentUserEndDate = parsedEndDate
                            End If
                        End If

                        ' Logging in with the box unticked wipes any previously saved credentials,
                        ' so unticking also acts as "forget me".
                        If rememberMe Then
                            My.Settings.RememberMe = True
                            My.Settings.SavedEmail = email
                            My.Settings.SavedPassword = PasswordSecurity.Protect(password)
                            My.Settings.Save()
                        Else
                            My.Settings.RememberMe = False
                            My.Settings.SavedEmail = ""
                            My.Settings.SavedPassword = ""
                            My.Settings.Save()
                        End If

                        ' The heartbeat is awaited before the dashboard opens. If it throws, the
                        ' user sees the connection message and stays on this form.
                        Await HeartbeatModule.SendAppHeartbeat(email)

                        BeginInvoke(Sub()
                                        Dim frm As New frmDashboard()
                                        Me.Hide()
                                        frm.Show()
                                    End Sub)
                    End If

                Else
                    Dim errMsg As String = "فشل تسجيل الدخول"
                    ' The server's message replaces the generic text only when it is present and
                    ' not blank.
                    If responseDoc.RootElement.TryGetProperty("message", Nothing) Then
                        Dim serverMsg = responseDoc.RootElement.GetProperty("message").GetString()
                        If Not String.IsNullOrWhiteSpace(serverMsg) Then errMsg = serverMsg
                    End If
                    Await WebView21.CoreWebView2.ExecuteScriptAsync($"showError({Json.JsonSerializer.Serialize(errMsg)});")
                End If
            End Using

        Catch ex As Exception
            ' Network errors, malformed replies and missing required fields all end up in this
            ' single connection message.
            Dim connectionMsg As String = JsonSerializer.Serialize("تعذر الاتصال بخادم التفعيل. تأكد من الإنترنت وحاول مرة ثانية.")
            ' Marshalled through BeginInvoke onto the UI thread. The script call is started there
            ' without being awaited.
            BeginInvoke(Sub()
                            WebView21.CoreWebView2.ExecuteScriptAsync($"showError({connectionMsg});")
                        End Sub)
        End Try
    End Function

End Class
