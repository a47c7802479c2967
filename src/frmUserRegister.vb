' Manages the rows of a Users table through a page shown in a WebView2 control. The form loads the
' page's markup, and the page then posts JSON messages that WebMessageReceived routes by their
' action field to SQL commands. Results go back to the page by running its functions through
' ExecuteScriptAsync: ShowAlert shows messages, LoadUsers redraws the list, and setEditMode and
' resetForm switch the form's state. Editing takes two messages: editUser records the old username
' in currentEditUsername, and a later updateUser applies the change to that row.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Text
Imports System.Text.Json

Public Class frmUserRegister
    ''' <summary>
    ''' Uses Windows integrated authentication against the local default SQL Server instance. Every
    ''' handler opens and disposes its own connection with this string instead of keeping one open.
    ''' </summary>
    Dim connectionString As String = "Server=.;Database=Welbedor_pro;Integrated Security=True;"
    ''' <summary>
    ''' Holds the row key between an editUser message and the updateUser that follows it. It stays
    ''' Nothing until an edit starts and is reset after a successful update, which is what makes
    ''' updateUser act on the right row.
    ''' </summary>
    Private currentEditUsername As String = Nothing

    ''' <summary>
    ''' Runs for each message the page posts. The payload is JSON built by the page script, so every
    ''' field read here matches a key that script sends for that action.
    ''' </summary>
    Private Sub WebMessageReceived(sender As Object, args As Microsoft.Web.WebView2.Core.CoreWebView2WebMessageReceivedEventArgs)
        ' GetProperty throws when a key is absent. Each action therefore depends on the page
        ' sending exactly the fields it reads.
        Dim root = JsonDocument.Parse(args.WebMessageAsJson).RootElement
        ' An action string that matches no Case below falls through the Select and is ignored.
        Dim action = root.GetProperty("action").GetString()

        Select Case action
            Case "save"
                ' Trimming here as well as in the page means " bob " is stored as "bob". A value
                ' made only of spaces becomes empty and fails the check below.
                Dim username = root.GetProperty("username").GetString().Trim()
                Dim password = root.GetProperty("password").GetString().Trim()

                If username = "" OrElse password = "" Then
                    ShowAlert("يرجى تعبئة جميع الحقول", "error")
                    Return
                End If

                ' The existence check and the insert share one connection, and both run before the
                ' success alert.
                Using conn As New SqlConnection(connectionString)
                    conn.Open()
                    ' A non-zero count means the name is already taken. Returning from inside
                    ' Using still disposes the connection, but it also skips the LoadUsers call
                    ' after End Using.
                    Dim checkCmd As New SqlCommand("SELECT COUNT(*) FROM Users WHERE Username = @Username", conn)
                    checkCmd.Parameters.AddWithValue("@Username", username)
                    Dim exists As Integer = Convert.ToInt32(checkCmd.ExecuteScalar())

                    If exists > 0 Then
                        ShowAlert("اسم المستخدم موجود مسبقاً", "error")
                        Return
                    End If

                    Dim insertCmd As New SqlCommand("INSERT INTO Users (Username, Password) VALUES (@Username, @Password)", conn)
                    insertCmd.Parameters.AddWithValue("@Username", username)
                    ' Only the result of PasswordSecurity.Hash is written to the Password column,
                    ' never the typed text.
                    insertCmd.Parameters.AddWithValue("@Password",
                        PasswordSecurity.Hash(password))
                    insertCmd.ExecuteNonQuery()
                    ShowAlert("تم الحفظ بنجاح", "success")
                End Using

                ' Redraws the list after a successful insert so the new card appears without a
                ' separate loadUsers message.
                LoadUsers()

            Case "loadUsers"
                LoadUsers()

            ' Deletes by username with no count check, so a name that no longer exists affects
            ' zero rows and the list is still redrawn.
            Case "deleteUser"
                Dim username = root.GetProperty("username").GetString()
                Using conn As New SqlConnection(connectionString)
                    conn.Open()
                    Dim delCmd As New SqlCommand("DELETE FROM Users WHERE Username = @Username", conn)
                    delCmd.Parameters.AddWithValue("@Username", username)
                    delCmd.ExecuteNonQuery()
                End Using
                LoadUsers()

            ' No database access happens here. The old name is only remembered, and the page is
            ' switched into edit mode showing that name.
            Case "editUser"
                Dim username = root.GetProperty("username").GetString()
                ' This value becomes @OldUser in updateUser, so it must be the name as stored, not
                ' a trimmed or altered copy.
                currentEditUsername = username
                ' فقط عبّي اليوزرنيم
                WebView21.ExecuteScriptAsync($"setEditMode({JsonSerializer.Serialize(username)});")

            ' The password may be empty here. The page allows a blank password in edit mode,
            ' meaning "keep the current one".
            Case "updateUser"
                Dim newUsername = root.GetProperty("username").GetString().Trim()
                Dim newPassword = root.GetProperty("password").GetString().Trim()
                ' Without a preceding editUser there is no row to update, so the message is
                ' dropped silently.
                If String.IsNullOrWhiteSpace(currentEditUsername) Then Return

                If newUsername = "" Then
                    ShowAlert("يرجى كتابة اسم المستخدم", "error")
                    Return
                End If


                Using conn As New SqlConnection(connectionString)
                    conn.Open()
                    ' Excludes the row being edited, so keeping the same name passes. Example:
                    ' editing "ali" and leaving it "ali" counts rows where Username='ali' AND
                    ' Username<>'ali', which gives 0.
                    Dim checkUserCmd As New SqlCommand("SELECT COUNT(*) FROM Users WHERE Username = @NewUser AND Username <> @OldUser", conn)
                    checkUserCmd.Parameters.AddWithValue("@NewUser", newUsername)
                    checkUserCmd.Parameters.AddWithValue("@OldUser", currentEditUsername)

                    Dim userExists As Integer = Convert.ToInt32(checkUserCmd.ExecuteScalar())
                    ' On this early return currentEditUsername is kept, so the user can pick
                    ' another name and resubmit while staying in edit mode.
                    If userExists > 0 Then
                        ShowAlert("اسم المستخدم موجود مسبقاً", "error")
                        Return
                    End If


                    ' The CASE keeps the stored value when @NewPass is an empty string. Renaming
                    ' and changing the password happen in one statement keyed on the old name.
                    Dim updateCmd As New SqlCommand("UPDATE Users SET Username = @NewUser, Password = CASE WHEN @NewPass = N'' THEN Password ELSE @NewPass END WHERE Username = @OldUser", conn)
                    updateCmd.Parameters.AddWithValue("@NewUser", newUsername)
                    ' Sends an empty string rather than a hash for a blank password, which is what
                    ' triggers the CASE branch above. For example, a blank field leaves the
                    ' Password column unchanged.
                    updateCmd.Parameters.AddWithValue("@NewPass",
                        If(newPassword = "", "", PasswordSecurity.Hash(newPassword)))
                    updateCmd.Parameters.AddWithValue("@OldUser", currentEditUsername)
                    updateCmd.ExecuteNonQuery()
                End Using
                ' Ends the edit session before the page leaves edit mode, so a stray later
                ' updateUser is ignored by the guard above.
                currentEditUsername = Nothing
                WebView21.ExecuteScriptAsync("resetForm();")
                LoadUsers()

        End Select
    End Sub

    ''' <summary>
    ''' Rebuilds the whole user list as one HTML string and replaces the contents of the userList
    ''' element in a single script call. No password data is read. Each card shows a fixed mask.
    ''' </summary>
    Private Sub LoadUsers()
        Dim html As New StringBuilder()
        Using conn As New SqlConnection(connectionString)
            conn.Open()
            Dim cmd As New SqlCommand("SELECT Username FROM Users", conn)
            Dim reader = cmd.ExecuteReader()
            While reader.Read()
                ' HtmlEncode escapes quotes as well as angle brackets, so a name cannot break out
                ' of the double-quoted data-username attribute. The browser decodes it back when
                ' dataset.username is read.
                Dim user = WebUtility.HtmlEncode(reader("Username").ToString())
                ' The edit and delete buttons read the name from the card's data attribute rather
                ' than from inline text. The doubled quotes produce ".user-card" inside the VB
                ' string.
                html.AppendLine($"<div class='user-card' data-username=""{user}""><div class='user-info'><span class='user-icon'>👤</span><div><div class='username'>{user}</div><div class='password'>🔑 ••••••</div></div></div><div class='user-actions'><button class='edit-btn' onclick='editUser(this.closest("".user-card"").dataset.username)'><i class='fas fa-edit'></i></button><button class='delete-btn' onclick='deleteUser(this.closest("".user-card"").dataset.username)'><i class='fas fa-trash'></i></button></div></div>")
            End While
        End Using
        ' Serializing the HTML to a JSON string literal gives a valid JavaScript string however
        ' many quotes or line breaks it holds. An empty table sets innerHTML to an empty string.
        WebView21.ExecuteScriptAsync($"document.getElementById('userList').innerHTML = {JsonSerializer.Serialize(html.ToString())};")
    End Sub

    ''' <summary>
    ''' Both arguments go through JSON serialization so that quotes in message text cannot end the
    ''' script call early. The page picks the error style for any type other than "success".
    ''' </summary>
    Private Sub ShowAlert(message As String, type As String)
        WebView21.ExecuteScriptAsync($"showAlert({JsonSerializer.Serialize(message)}, {JsonSerializer.Serialize(type)});")
    End Sub

    ''' <summary>
    ''' Returns the full page: styles, the entry form and list containers, and the script whose
    ''' functions the VB side calls by name (showAlert, setEditMode, resetForm).
    ''' </summary>
    Private Function GetHtml() As String
        ' The page script's saveUser posts updateUser while isEditMode is true and save otherwise,
        ' and it allows an empty password only in edit mode. Alerts hide after 3000 ms. The
        ' context menu and the listed keyboard shortcuts are suppressed in the page.
        Return "
<!DOCTYPE html>
<html lang='ar' dir='rtl'>
<head>
  <meta charset='UTF-8'>
  <title>نظام إدارة المستخدمين</title>
  <meta name='viewport' content='width=device-width, initial-scale=1.0'>
  <link rel='stylesheet' href='https://cdnjs.cloudflare.com/ajax/libs/font-awesome/6.5.0/css/all.min.css'>
  <style>
    :root {
      --primary-color: #4361ee;
      --secondary-color: #3f37c9;
      --success-color: #4cc9f0;
      --danger-color: #f72585;
      --light-color: #f8f9fa;
      --dark-color: #212529;
      --gray-color: #6c757d;
    }
    
    * {
      box-sizing: border-box;
      margin: 0;
      padding: 0;
      font-family: 'Segoe UI', Tahoma, Geneva, Verdana, sans-serif;
    }
    
    body {
      background-color: #f5f7fa;
      color: var(--dark-color);
      line-height: 1.6;
    }
    
    .container {
      max-width: 800px;
      margin: 20px auto;
      padding: 20px;
    }
    
    .card {
      background: white;
      border-radius: 10px;
      box-shadow: 0 4px 20px rgba(0, 0, 0, 0.08);
      padding: 30px;
      margin-bottom: 30px;
    }
    
    .card-title {
      font-size: 24px;
      font-weight: 600;
      color: var(--primary-color);
      margin-bottom: 20px;
      text-align: center;
      padding-bottom: 15px;
      border-bottom: 1px solid #eee;
    }
    
    .form-group {
      margin-bottom: 20px;
    }
    
    .form-label {
      display: block;
      margin-bottom: 8px;
      font-weight: 500;
      color: var(--gray-color);
    }
    
    .form-control {
      width: 100%;
      padding: 12px 15px;
      border: 1px solid #ddd;
      border-radius: 6px;
      font-size: 16px;
      transition: border 0.3s;
    }
    
    .form-control:focus {
      outline: none;
      border-color: var(--primary-color);
      box-shadow: 0 0 0 3px rgba(67, 97, 238, 0.2);
    }
    
    .btn {
      display: inline-block;
      padding: 12px 24px;
      border: none;
      border-radius: 6px;
      font-size: 16px;
      font-weight: 500;
      cursor: pointer;
      transition: all 0.3s;
      text-align: center;
    }
    
    .btn-primary {
      background-color: var(--primary-color);
      color: white;
    }
    
    .btn-primary:hover {
      background-color: var(--secondary-color);
    }
    
    .btn-secondary {
      background-color: var(--gray-color);
      color: white;
    }
    
    .btn-secondary:hover {
      background-color: #5a6268;
    }
    
    .btn-block {
      display: block;
      width: 100%;
    }
    
    .user-card {
      display: flex;
      justify-content: space-between;
      align-items: center;
      padding: 15px;
      margin-bottom: 15px;
      background-color: white;
      border-radius: 8px;
      box-shadow: 0 2px 10px rgba(0, 0, 0, 0.05);
      transition: transform 0.3s;
    }
    
    .user-card:hover {
      transform: translateY(-3px);
    }
    
    .user-info {
      display: flex;
      align-items: center;
      gap: 15px;
    }
    
    .user-icon {
      font-size: 24px;
      color: var(--primary-color);
    }
    
    .username {
      font-weight: 600;
      color: var(--dark-color);
    }
    
    .password {
      font-size: 14px;
      color: var(--gray-color);
    }
    
    .user-actions {
      display: flex;
      gap: 10px;
    }
    
    .edit-btn, .delete-btn {
      width: 36px;
      height: 36px;
      border: none;
      border-radius: 50%;
      display: flex;
      align-items: center;
      justify-content: center;
      cursor: pointer;
      transition: all 0.3s;
    }
    
    .edit-btn {
      background-color: rgba(76, 201, 240, 0.1);
      color: var(--success-color);
    }
    
    .edit-btn:hover {
      background-color: var(--success-color);
      color: white;
    }
    
    .delete-btn {
      background-color: rgba(247, 37, 133, 0.1);
      color: var(--danger-color);
    }
    
    .delete-btn:hover {
      background-color: var(--danger-color);
      color: white;
    }
    
    .alert {
      padding: 15px;
      border-radius: 6px;
      margin-bottom: 20px;
      display: none;
    }
    
    .alert-success {
      background-color: rgba(76, 201, 240, 0.2);
      border-left: 4px solid var(--success-color);
      color: var(--dark-color);
    }
    
    .alert-error {
      background-color: rgba(247, 37, 133, 0.2);
      border-left: 4px solid var(--danger-color);
      color: var(--dark-color);
    }
    
    .action-buttons {
      display: flex;
      gap: 10px;
      margin-top: 20px;
    }
    
    @media (max-width: 768px) {
      .container {
        padding: 15px;
      }
      
      .card {
        padding: 20px;
      }
      
      .user-card {
        flex-direction: column;
        align-items: flex-start;
        gap: 15px;
      }
      
      .user-actions {
        align-self: flex-end;
      }
    }
  </style>
</head>
<body>
  <div class='container'>
    <div class='card'>
      <h2 class='card-title'>نظام إدارة المستخدمين</h2>
      
      <div id='alertBox' class='alert' style='display:none;'></div>
      
      <div class='form-group'>
        <label for='username' class='form-label'>اسم المستخدم</label>
        <input type='text' id='username' class='form-control' placeholder='أدخل اسم المستخدم'>
      </div>
      
      <div class='form-group'>
        <label for='password' class='form-label'>كلمة المرور</label>
        <input type='password' id='password' class='form-control' placeholder='أدخل كلمة المرور'>
      </div>
      
      <button id='saveBtn' class='btn btn-primary btn-block' onclick='saveUser()'>
        <i class='fas fa-save'></i> حفظ المستخدم
      </button>
      
      <div class='action-buttons'>
        <button class='btn btn-secondary btn-block' onclick='loadUsers()'>
          <i class='fas fa-users'></i> عرض المستخدمين
        </button>
      </div>
    </div>
    
    <div class='card'>
      <h2 class='card-title'>قائمة المستخدمين</h2>
      <div id='userList'></div>
    </div>
  </div>

  <script>
    let isEditMode = false;
    
    function showAlert(message, type) {
      const alertBox = document.getElementById('alertBox');
      alertBox.textContent = message;
      alertBox.className = 'alert ' + (type === 'success' ? 'alert-success' : 'alert-error');
      alertBox.style.display = 'block';
      
      setTimeout(() => {
        alertBox.style.display = 'none';
      }, 3000);
    }

    function saveUser() {
      const username = document.getElementById('username').value.trim();
      const password = document.getElementById('password').value.trim();
      
      if (!username || (!password && !isEditMode)) {
        showAlert('يرجى تعبئة جميع الحقول', 'error');
        return;
      }

      if (isEditMode) {
        chrome.webview.postMessage({ action: 'updateUser', username, password });
      } else {
        chrome.webview.postMessage({ action: 'save', username, password });
      }
    }

    function loadUsers() {
      chrome.webview.postMessage({ action: 'loadUsers' });
    }

    function deleteUser(username) {
      if (confirm(`هل أنت متأكد من حذف المستخدم '${username}'؟`)) {
        chrome.webview.postMessage({ action: 'deleteUser', username });
      }
    }

    function editUser(username) {
      chrome.webview.postMessage({ action: 'editUser', username });
    }

    function setEditMode(username) {
      document.getElementById('username').value = username;
      document.getElementById('password').value = '';
      document.getElementById('password').placeholder = 'اتركها فارغة لتبقى كلمة المرور نفسها';
      document.getElementById('saveBtn').innerHTML = '<i class=\'fas fa-edit\'></i> تحديث المستخدم';
      isEditMode = true;
      
      // Scroll to form
      document.getElementById('username').focus();
    }

    function resetForm() {
      document.getElementById('username').value = '';
      document.getElementById('password').value = '';
      document.getElementById('password').placeholder = 'أدخل كلمة المرور';
      document.getElementById('saveBtn').innerHTML = '<i class=\'fas fa-save\'></i> حفظ المستخدم';
      isEditMode = false;
    }
    
    // تعطيل زر الماوس الأيمن
    document.addEventListener('contextmenu', function (e) {
      e.preventDefault();
    });

    // تعطيل اختصارات لوحة المفاتيح
    document.addEventListener('keydown', function (e) {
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
  </script>
</body>
</html>"
    End Function

    ''' <summary>
    ''' The handler is Async Sub, so the form keeps loading while WebView2 initializes.
    ''' </summary>
    Private Async Sub frmUserRegister_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' CoreWebView2 is Nothing until this completes, so the handler cannot be attached before
        ' the await.
        Await WebView21.EnsureCoreWebView2Async()
        ' Attaching the handler before navigating ensures no message the page sends is missed.
        AddHandler WebView21.CoreWebView2.WebMessageReceived, AddressOf WebMessageReceived
        ' Loads the markup directly from the string, with no file or URL involved.
        WebView21.NavigateToString(GetHtml())
    End Sub


End Class
