' Shows a login page inside a WebView2 control and checks the entered credentials against the
' Users table of the local SQL Server database. On load the form asks CreateWelbedorDatabase to
' make sure the database exists, then initialises WebView2, attaches the message handler and loads
' the page built by GetHtml. The page talks back only through string messages. "check-register"
' opens the registration form while no user exists yet. "login:user:password" opens the dashboard
' and hides this form once the password verifies.
Imports System.Data.SqlClient

Public Class frmLogin

    ''' <summary>
    ''' Integrated Security connects as the Windows account running the program. frmOverdueLoans
    ''' keeps the same string in its own field.
    ''' </summary>
    Private connectionString As String = "Server=.;Database=Welbedor_pro;Integrated Security=True;"

    ' ============================
    ' دالة تهيئة WebMessageReceived
    ' ============================
    Private Sub WebView2_WebMessageReceived(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2WebMessageReceivedEventArgs)
        ' TryGetWebMessageAsString returns the text the page passed to postMessage. The two
        ' message shapes handled below are the ones the script in GetHtml sends.
        Dim message As String = e.TryGetWebMessageAsString()
        If message = "check-register" Then
            Using connection As New SqlConnection(connectionString)
                connection.Open()
                ' التحقق من وجود أي مستخدم
                Dim userCount As Integer = Convert.ToInt32(New SqlCommand("SELECT COUNT(*) FROM Users", connection).ExecuteScalar())
                ' Registration is open only while the table is empty, so a count of 1 or more
                ' takes the refusal branch.
                If userCount > 0 Then
                    ' المستخدم موجود، لا يمكن التسجيل
                    WebView21.CoreWebView2.ExecuteScriptAsync("alert('🚫 لا يمكن تسجيل عضوية جديدة، النظام يحتوي على مستخدم مسجل بالفعل.');")
                Else
                    ' لا يوجد مستخدم، يمكن التسجيل
                    WebView21.CoreWebView2.ExecuteScriptAsync("alert('✅ لا يوجد مستخدم حاليًا، يمكنك إنشاء الحساب الآن.');")
                    ' The register form is shown modeless, so this login page stays open behind
                    ' it.
                    Dim registerForm As New frmUserRegister()
                    registerForm.Show()
                End If
            End Using

        ElseIf message.StartsWith("login:") Then
            ' تسجيل الدخول - هنا يتم التحقق من الاسم وكلمة المرور
            Dim parts = message.Split(New Char() {":"c}, 3)
            ' Splitting into at most three parts keeps colons inside the password: "login:ali:a:b"
            ' gives username "ali" and password "a:b". Both values are trimmed again, matching the
            ' trim the page does before sending.
            Dim username As String = parts(1).Trim()
            Dim password As String = parts(2).Trim()

            Using connection As New SqlConnection(connectionString)
                connection.Open()
                ' The username is bound as a parameter, and only the stored password column is
                ' fetched. ExecuteScalar returns Nothing when no row matches.
                Dim command = New SqlCommand("SELECT Password FROM Users WHERE Username = @u", connection)
                command.Parameters.AddWithValue("@u", username)
                Dim result = command.ExecuteScalar()

                ' An unknown username stops at the IsNot Nothing test and never reaches
                ' PasswordSecurity.Verify, which gets the typed password and the stored value as
                ' text. Both failures end in the same alert, so the page does not show which part
                ' was wrong.
                If result IsNot Nothing AndAlso PasswordSecurity.Verify(password, result.ToString()) Then
                    ' The switch runs through Invoke, so the dashboard is created and this form
                    ' hidden on the form's own UI thread. The login form is hidden, not closed.
                    Me.Invoke(Sub()
                                  Dim dashboardForm As New frmDashboard()
                                  dashboardForm.Show()
                                  Me.Hide()
                              End Sub)

                Else
                    ' ExecuteScriptAsync is not awaited, so the handler returns while the page is
                    ' still running the alert.
                    WebView21.CoreWebView2.ExecuteScriptAsync("alert('❌ اسم المستخدم أو كلمة المرور غير صحيحة.');")
                End If
            End Using

        End If
    End Sub

    ' ======================
    ' HTML فقط لصفحة التسجيل
    ' ======================
    Private Function GetHtml() As String
        ' This is a plain string, not an interpolated one, so CSS and script braces are written
        ' single, unlike the $-string template in frmOverdueLoans. The script posts
        ' "check-register" from the register link and "login:<user>:<password>" after rejecting
        ' empty fields.
        Return "
<!DOCTYPE html>
<html lang='ar' dir='rtl'>
<head>
  <meta charset='UTF-8'>
  <meta name='viewport' content='width=device-width, initial-scale=1.0'>
  <title>نظام التسجيل</title>
  <style>
    :root {
        --primary: #4f46e5;
        --light: #f9fafb;
        --dark: #1f2937;
        --gray: #e5e7eb;
    }
    * {
        margin: 0;
        padding: 0;
        box-sizing: border-box;
        font-family: 'Segoe UI', Tahoma, Geneva, Verdana, sans-serif;
    }
    body {
        background-color: var(--light);
        display: flex;
        justify-content: center;
        align-items: center;
        min-height: 100vh;
        padding: 20px;
    }
    .auth-container {
        background: white;
        border-radius: 12px;
        width: 100%;
        max-width: 400px;
        padding: 40px;
        box-shadow: 0 10px 25px rgba(0, 0, 0, 0.1);
        transition: all 0.3s ease;
    }
    .auth-header {
        text-align: center;
        margin-bottom: 30px;
    }
    .auth-header h1 {
        color: var(--dark);
        font-size: 24px;
        margin-bottom: 10px;
    }
    .auth-header p {
        color: #6b7280;
        font-size: 14px;
    }
    .form-group {
        margin-bottom: 20px;
    }
    .form-group label {
        display: block;
        margin-bottom: 8px;
        color: #374151;
        font-weight: 500;
        font-size: 14px;
    }
    .form-group input {
        width: 100%;
        padding: 12px 16px;
        border: 1px solid var(--gray);
        border-radius: 8px;
        font-size: 15px;
        transition: all 0.3s;
    }
    .form-group input:focus {
        border-color: var(--primary);
        outline: none;
        box-shadow: 0 0 0 3px rgba(79, 70, 229, 0.1);
    }
    .auth-btn {
        width: 100%;
        padding: 12px;
        background-color: var(--primary);
        color: white;
        border: none;
        border-radius: 8px;
        font-size: 16px;
        font-weight: 600;
        cursor: pointer;
        transition: all 0.3s;
        margin-top: 10px;
    }
    .auth-btn:hover {
        background-color: #4338ca;
    }
    .auth-footer {
        text-align: center;
        margin-top: 20px;
        font-size: 14px;
        color: #6b7280;
    }
    .auth-footer a {
        color: var(--primary);
        text-decoration: none;
        font-weight: 600;
        cursor: pointer;
    }
  </style>
</head>
<body>
  <div class='auth-container'>
    <div id='login-form'>
      <div class='auth-header'>
        <h1>تسجيل الدخول</h1>
        <p>الرجاء إدخال بياناتك للوصول إلى حسابك</p>
      </div>
      <form onsubmit='submitLogin(event)'>
        <div class='form-group'>
          <label for='login-username'>اسم المستخدم</label>
          <input type='text' id='login-username' placeholder='أدخل اسم المستخدم'>
        </div>
        <div class='form-group'>
          <label for='login-password'>كلمة المرور</label>
          <input type='password' id='login-password' placeholder='أدخل كلمة المرور'>
        </div>
        <button type='submit' class='auth-btn'>تسجيل الدخول</button>
        <div class='auth-footer'>
          ليس لديك حساب؟ <a id='show-register'>سجل الآن</a>
        </div>
      </form>
    </div>
  </div>
  <script>
 // تعطيل زر الماوس الأيمن
  document.addEventListener('contextmenu', function (e) {
    e.preventDefault();
  });

  // تعطيل اختصارات لوحة المفاتيح
  document.addEventListener('keydown', function (e) {
    // قائمة الأزرار الممنوعة
    if (
      e.key === 'F12' ||                               // أدوات المطور
      (e.ctrlKey && e.shiftKey && e.key === 'I') ||   // Ctrl+Shift+I
      (e.ctrlKey && e.shiftKey && e.key === 'J') ||   // Ctrl+Shift+J
      (e.ctrlKey && e.key === 'U') ||                 // Ctrl+U
      (e.ctrlKey && e.key === 'S') ||                 // Ctrl+S
      (e.ctrlKey && e.key === 'P')                    // Ctrl+P
    ) {
      e.preventDefault();
    }
  });
    document.getElementById('show-register').addEventListener('click', function(e) {
      e.preventDefault();
      window.chrome.webview.postMessage('check-register');
    });

    function submitLogin(e) {
      e.preventDefault();
      const username = document.getElementById('login-username').value.trim();
      const password = document.getElementById('login-password').value.trim();
      if (!username || !password) {
        alert('يرجى إدخال اسم المستخدم وكلمة المرور');
        return;
      }
      window.chrome.webview.postMessage(`login:${username}:${password}`);
    }
  </script>
</body>
</html>
"
    End Function

    ' ===============
    ' Form Load Event
    ' ===============
    Private Async Sub frmLogin_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The database check runs before any WebView2 work. On failure the application is asked to
        ' exit, and Return stops this handler, because Application.Exit does not end the method by
        ' itself.
        If Not CreateWelbedorDatabase.CreateDatabaseIfNotExists() Then
            Application.Exit()
            Return
        End If

        ' CoreWebView2 is Nothing until this initialisation completes, so the handler can only be
        ' attached after the Await.
        Await WebView21.EnsureCoreWebView2Async(Nothing, Nothing)
        AddHandler WebView21.CoreWebView2.WebMessageReceived, AddressOf WebView2_WebMessageReceived
        ' The page is loaded only once the handler is attached, so its messages are received.
        WebView21.NavigateToString(GetHtml())
    End Sub

End Class
