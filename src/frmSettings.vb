' Provides a store-settings form that is drawn as an HTML page inside a WebView2 control and saved
' to the StoreSettings table in SQL Server. On load, the form first makes sure the TelegramID
' column exists, then starts WebView2 and subscribes to page messages, then reads the stored row
' and renders the page. The page's script posts a JSON payload with action "save".
' WebView2_WebMessageReceived sends it to SaveToDatabase, which runs ReplaceSettings inside a
' transaction and reports the result in a message box. Every method opens its own connection from
' the shared connectionString.
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.Data.SqlClient
Imports System.Text.Json

Public Class frmSettings

    ''' <summary>
    ''' Shared by every database method here; each method opens and disposes its own connection with
    ''' this string.
    ''' </summary>
    Private connectionString As String = "Server=.;Database=Welbedor_pro;Integrated Security=True;"
    ' دالة لضمان وجود العمود TelegramID داخل جدول StoreSettings
    Private Sub EnsureTelegramIDColumnExists()
        ' Errors are shown and then swallowed, so frmSettings_Load still goes on to start WebView2
        ' even if the column check fails.
        Try
            Using conn As New SqlConnection(connectionString)
                conn.Open()

                ' التحقق من وجود العمود
                Dim checkSql As String = "
                SELECT 1
                FROM INFORMATION_SCHEMA.COLUMNS
                WHERE TABLE_SCHEMA = 'dbo'
                  AND TABLE_NAME = 'StoreSettings'
                  AND COLUMN_NAME = 'TelegramID'
            "
                Using checkCmd As New SqlCommand(checkSql, conn)
                    ' ExecuteScalar returns Nothing when the INFORMATION_SCHEMA query matches no
                    ' row, which is how a missing column is detected.
                    Dim exists = checkCmd.ExecuteScalar()

                    ' إذا العمود غير موجود، نضيفه
                    If exists Is Nothing Then
                        ' The column is added as nullable, so any rows already in the table
                        ' receive NULL and the ALTER cannot fail on existing data.
                        Dim alterSql As String = "ALTER TABLE dbo.StoreSettings ADD TelegramID NVARCHAR(50) NULL"
                        Using addCmd As New SqlCommand(alterSql, conn)
                            addCmd.ExecuteNonQuery()
                        End Using
                    End If
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("حدث خطأ أثناء التحقق/إضافة عمود TelegramID: " & ex.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    ' Handle incoming messages from WebView2
    Private Sub WebView2_WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        ' The page calls postMessage with an object, so WebMessageAsJson holds that object
        ' serialized; GetProperty throws if "action" is absent.
        Dim json As JsonElement = JsonDocument.Parse(e.WebMessageAsJson).RootElement
        Dim action As String = json.GetProperty("action").GetString()

        ' Any action other than "save" is ignored.
        If action = "save" Then
            SaveToDatabase(json)
        End If
    End Sub

    ' Save to database function
    Private Sub SaveToDatabase(json As JsonElement)
        ' Any exception from ReplaceSettings leaves its transaction uncommitted, so the table
        ' keeps its previous contents, as the warning text states.
        Try
            ReplaceSettings(json)
        Catch ex As Exception
            Dim msg As String = ex.Message
            If TypeOf ex Is SqlException Then
                Dim sqlErr As SqlException = DirectCast(ex, SqlException)
                ' SQL Server errors 8152 and 2628 mean string or binary data would be truncated,
                ' so the raw message is replaced with a note that a field is too long.
                If sqlErr.Number = 8152 OrElse sqlErr.Number = 2628 Then
                    msg = "أحد الحقول أطول من المسموح به."
                End If
            End If
            MessageBox.Show("فشل حفظ الإعدادات ولم يتغير شيء: " & msg, "تنبيه", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try

        ' Reached only when ReplaceSettings completed without throwing.
        MessageBox.Show("تم حفظ الإعدادات بنجاح.")
    End Sub

    ' استبدال الإعدادات بدلاً من التكرار
    Private Sub ReplaceSettings(json As JsonElement)
        ' Keeps StoreSettings at a single row: all existing rows are deleted and one new row is
        ' inserted, with both steps in one transaction.
        Using conn As New SqlConnection(connectionString)
            conn.Open()
            ' If any later step throws, the Using disposes the transaction without Commit, which
            ' rolls back the DELETE as well.
            Using tx As SqlTransaction = conn.BeginTransaction()
                ' 1) مسح الجدول
                Dim delCmd As New SqlCommand("DELETE FROM StoreSettings", conn, tx)
                delCmd.ExecuteNonQuery()

                ' 2) تحضير الصورة
                Dim logoStr As String = json.GetProperty("LogoPath").GetString()
                Dim imageBytes As Byte() = Nothing
                ' Only a data URL from the page is stored as bytes. For
                ' "data:image/png;base64,AAAA", everything after the first comma ("AAAA") is
                ' Base64-decoded. Any other src, such as an http URL or an empty string, stores
                ' NULL.
                If logoStr.StartsWith("data:image") Then
                    imageBytes = Convert.FromBase64String(logoStr.Substring(logoStr.IndexOf(",") + 1))
                End If

                ' 3) INSERT الجديد
                Dim insertCmd As New SqlCommand("
        INSERT INTO StoreSettings (StoreName, Address, Phone1, Phone2, FacebookPage, Notes, CreatedAt, LogoPath, TelegramID)
        VALUES (@StoreName, @Address, @Phone1, @Phone2, @FacebookPage, @Notes, GETDATE(), @LogoPath, @TelegramID)", conn, tx)

                ' 4) الباراميتر
                insertCmd.Parameters.AddWithValue("@StoreName", json.GetProperty("StoreName").GetString())
                insertCmd.Parameters.AddWithValue("@Address", json.GetProperty("Address").GetString())
                insertCmd.Parameters.AddWithValue("@Phone1", json.GetProperty("Phone1").GetString())
                insertCmd.Parameters.AddWithValue("@Phone2", json.GetProperty("Phone2").GetString())
                insertCmd.Parameters.AddWithValue("@FacebookPage", json.GetProperty("FacebookPage").GetString())
                insertCmd.Parameters.AddWithValue("@Notes", json.GetProperty("Notes").GetString())
                ' The parameter type is set explicitly because DBNull.Value alone gives
                ' AddWithValue no type to infer for the image column.
                insertCmd.Parameters.Add(New SqlParameter("@LogoPath", SqlDbType.Image) With {.Value = If(imageBytes Is Nothing, DBNull.Value, imageBytes)})
                insertCmd.Parameters.AddWithValue("@TelegramID", json.GetProperty("TelegramID").GetString())

                ' 5) تنفيذ والتأكيد
                insertCmd.ExecuteNonQuery()
                ' The DELETE and INSERT become visible together only at this commit.
                tx.Commit()
            End Using
        End Using
    End Sub


    ' HTML template
    Private Function GetHtml(storeDataJson As String) As String
        ' The HTML is an interpolated string: doubled braces produce literal CSS and JS braces,
        ' doubled quotes produce literal quotes, and storeDataJson is inserted as a JavaScript
        ' object literal assigned to data. The page's onload fills the inputs only when
        ' data.StoreName is defined. Choosing a file turns the preview src into a data URL.
        ' saveData posts every field together with the preview src as LogoPath.
        Return $"
<!DOCTYPE html>
<html lang='ar' dir='rtl'>
<head>
  <meta charset='UTF-8'>
  <title>إعدادات المتجر</title>
  <meta name='viewport' content='width=device-width, initial-scale=1.0'>
  <style>
    * {{ box-sizing: border-box; }}
    body {{
      margin: 0;
      font-family: 'Segoe UI', sans-serif;
      background-color: #eef1f5;
      display: flex;
      justify-content: center;
      align-items: flex-start;
      padding: 40px 20px;
    }}
    .card {{
      background-color: #ffffff;
      border-radius: 16px;
      padding: 30px;
      width: 100%;
      max-width: 900px;
      box-shadow: 0 10px 30px rgba(0, 0, 0, 0.08);
      display: grid;
      grid-template-columns: 1fr 2fr;
      gap: 30px;
    }}
    .card img {{
      width: 100%;
      height: auto;
      border-radius: 12px;
      object-fit: cover;
      border: 1px solid #ddd;
    }}
    .card .form-group {{ margin-bottom: 15px; }}
    label {{
      display: block;
      font-weight: bold;
      margin-bottom: 5px;
    }}
    input[type='text'] {{
      width: 100%;
      padding: 10px;
      border: 1px solid #ccc;
      border-radius: 8px;
      background-color: #f9f9f9;
      font-size: 15px;
    }}
    .actions {{
      margin-top: 20px;
      display: flex;
      gap: 10px;
    }}
    button {{
      flex: 1;
      padding: 12px;
      border: none;
      border-radius: 10px;
      font-size: 16px;
      cursor: pointer;
      transition: background 0.3s;
    }}
    .btn-save {{ background-color: #007bff; color: white; }}
    .btn-edit {{ background-color: #28a745; color: white; }}
    .btn-upload {{ background-color: #6c757d; color: white; margin-top: 10px; }}
  </style>
</head>
<body>
  <div class='card'>
    <div>
      <img id='preview' src='' alt='صورة الشعار'>
      <input type='file' id='imageInput' accept='image/*' style='display:none' onchange='previewImage(event)'>
      <button class='btn-upload' onclick='document.getElementById(""imageInput"").click()'>اختيار صورة</button>
    </div>
    <div>
      <div class='form-group'><label>اسم المحل التجاري</label><input type='text' id='StoreName'></div>
      <div class='form-group'><label>العنوان</label><input type='text' id='Address'></div>
      <div class='form-group'><label>رقم الهاتف</label><input type='text' id='Phone1'></div>
      <div class='form-group'><label>رقم الهاتف 2</label><input type='text' id='Phone2'></div>
      <div class='form-group'><label>صفحة الفيسبوك</label><input type='text' id='FacebookPage'></div>
<div class='form-group'><label>معرف تيليجرام</label><input type='text' id='TelegramID'></div>
      <div class='form-group'>
  <label>الملاحظات</label>
  <textarea id='Notes' rows='6' style='width: 100%; padding: 10px; border-radius: 8px; font-size: 15px; resize: vertical; background-color: #f9f9f9; border: 1px solid #ccc;'></textarea>
</div>
      <div class='actions'>
        <button class='btn-save' onclick='saveData()'>💾 حفظ</button>
        <button class='btn-edit'>✏️ تعديل</button>
      </div>
    </div>
  </div>

  <script>
    const data = {storeDataJson};

    window.onload = () => {{
      if(data.StoreName !== undefined) {{
        document.getElementById('StoreName').value = data.StoreName;
        document.getElementById('Address').value = data.Address;
        document.getElementById('Phone1').value = data.Phone1;
        document.getElementById('Phone2').value = data.Phone2;
        document.getElementById('FacebookPage').value = data.FacebookPage;
        document.getElementById('Notes').value = data.Notes;
        document.getElementById('preview').src = data.LogoPath;
    document.getElementById('TelegramID').value = data.TelegramID;
      }}
    }};

    function previewImage(event) {{
      const reader = new FileReader();
      reader.onload = function(){{
        document.getElementById('preview').src = reader.result;
      }};
      reader.readAsDataURL(event.target.files[0]);
    }}

    function saveData() {{
      const payload = {{
        action: 'save',
        StoreName: document.getElementById('StoreName').value,
        Address: document.getElementById('Address').value,
        Phone1: document.getElementById('Phone1').value,
        Phone2: document.getElementById('Phone2').value,
        FacebookPage: document.getElementById('FacebookPage').value,
    TelegramID: document.getElementById('TelegramID').value,
        Notes: document.getElementById('Notes').value,
        LogoPath: document.getElementById('preview').src
          }};
      window.chrome.webview.postMessage(payload);
    }}
     // تعطيل زر الماوس الأيمن
  document.addEventListener('contextmenu', function (e) {{
    e.preventDefault();
  }});

  // تعطيل اختصارات لوحة المفاتيح
  document.addEventListener('keydown', function (e) {{
    // قائمة الأزرار الممنوعة
    if (
      e.key === 'F12' ||                               // أدوات المطور
      (e.ctrlKey && e.shiftKey && e.key === 'I') ||   // Ctrl+Shift+I
      (e.ctrlKey && e.shiftKey && e.key === 'J') ||   // Ctrl+Shift+J
      (e.ctrlKey && e.key === 'U') ||                 // Ctrl+U
      (e.ctrlKey && e.key === 'S') ||                 // Ctrl+S
      (e.ctrlKey && e.key === 'P')                    // Ctrl+P
    ) {{
      e.preventDefault();
    }}
  }});
  </script>
</body>
</html>"
    End Function

    ' Handles rendering of the HTML using WebView2
    Private Async Sub LoadSettingsAndRender()
        ' When the table has no row, this "{}" reaches the page and data.StoreName is undefined,
        ' so the form stays blank.
        Dim storeData As String = "{}"
        ' The logo is set by script once the page has loaded: inlined in the page, a large one
        ' would pass the size limit of NavigateToString.
        Dim logoScript As String = ""
        Using conn As SqlConnection = New SqlConnection(connectionString)
            conn.Open()
            ' ReplaceSettings leaves exactly one row after each save, so TOP 1 picks that row.
            Dim cmd As SqlCommand = New SqlCommand("SELECT TOP 1 * FROM StoreSettings", conn)
            Dim reader As SqlDataReader = cmd.ExecuteReader()
            If reader.Read() Then
                ' A NULL column comes back from the reader as DBNull.Value, which is mapped to
                ' Nothing here.
                Dim imageBytes As Byte() = If(reader("LogoPath") Is DBNull.Value, Nothing, CType(reader("LogoPath"), Byte()))
                ' The stored bytes are always labelled image/png in the data URL, whatever format
                ' was uploaded. A row with no logo falls back to an external placeholder image.
                Dim logoString As String = If(imageBytes IsNot Nothing,
                                             $"data:image/png;base64,{Convert.ToBase64String(imageBytes)}",
                                             "https://via.placeholder.com/300x300?text=صورة+الشعار")

                ' LogoPath is sent as an empty string so the page markup stays small. The real
                ' logo is applied separately through logoScript.
                storeData = JsonSerializer.Serialize(New With {
                    .StoreName = reader("StoreName").ToString(),
                    .Address = reader("Address").ToString(),
                    .Phone1 = reader("Phone1").ToString(),
                    .Phone2 = reader("Phone2").ToString(),
                    .FacebookPage = reader("FacebookPage").ToString(),
                    .Notes = reader("Notes").ToString(),
                    .TelegramID = reader("TelegramID").ToString(),
                    .LogoPath = ""
                })
                ' Serializing logoString yields a quoted, escaped JavaScript string literal, so
                ' the data URL can be placed directly in the script.
                logoScript = $"document.getElementById('preview').src = {JsonSerializer.Serialize(logoString)};"
            End If
        End Using
        ' The script runs after each completed navigation. When no row was found, logoScript is
        ' empty and the preview keeps the empty src from the markup.
        AddHandler WebView21.NavigationCompleted, Sub() WebView21.ExecuteScriptAsync(logoScript)
        WebView21.NavigateToString(GetHtml(storeData))
    End Sub

    Private Async Sub frmSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Must run before LoadSettingsAndRender, because that method's query reads the TelegramID
        ' column.
        EnsureTelegramIDColumnExists()
        ' CoreWebView2 is Nothing until this await finishes, so the handler subscription below
        ' depends on it.
        Await WebView21.EnsureCoreWebView2Async()
        ' Subscribing before the page is rendered means a save click on the rendered page always
        ' has a listener.
        AddHandler WebView21.CoreWebView2.WebMessageReceived, AddressOf WebView2_WebMessageReceived
        LoadSettingsAndRender()
    End Sub
End Class
