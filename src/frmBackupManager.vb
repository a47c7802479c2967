' Shows a WebView2 page listing SQL Server backups of the application database, and runs backup,
' restore and delete when the page posts messages back. On load the form makes sure the backup
' folder exists, waits for the WebView2 core, attaches the message handler and renders the page
' from the .bak files in that folder. Each page button posts a JSON object with an action field,
' and sometimes a file name, which WebView2_WebMessageReceived dispatches. After each change the
' page is rebuilt through GetHtml, so the cards match the folder again. Before a restore, other
' sessions on the database are ended, and afterwards the client connection pools are cleared.
Imports System.IO
Imports Microsoft.Web.WebView2.Core
Imports System.Text.Json
Imports System.Data.SqlClient

Public Class frmBackupManager
    Private connectionString As String = "Server=.;Database=Welbedor_pro;Integrated Security=True;"

    ''' <summary>
    ''' Shared by every operation: backups are written here, GetHtml lists its .bak files, and file
    ''' names sent by the page are combined with it for delete and restore.
    ''' </summary>
    Private backupFolder As String = "C:\backup\"

    ''' <summary>
    ''' The handler can be attached only after EnsureCoreWebView2Async completes, because
    ''' CoreWebView2 is null until then. If any step fails, a single message box is shown and
    ''' navigation is skipped.
    ''' </summary>
    Private Async Sub BackupManager_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            If Not Directory.Exists(backupFolder) Then Directory.CreateDirectory(backupFolder)
            Await WebView21.EnsureCoreWebView2Async()
            AddHandler WebView21.CoreWebView2.WebMessageReceived, AddressOf WebView2_WebMessageReceived
            WebView21.NavigateToString(GetHtml())
        Catch ex As Exception
            MessageBox.Show("فشل التحميل: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' fileName comes from a page message and is joined to backupFolder. A name that no longer
    ''' exists is ignored without a message, and only errors raised by the delete itself are
    ''' reported.
    ''' </summary>
    Private Sub DeleteBackup(fileName As String)
        Try
            Dim backupPath = Path.Combine(backupFolder, fileName)
            If File.Exists(backupPath) Then File.Delete(backupPath)
        Catch ex As Exception
            MessageBox.Show("فشل في حذف النسخة: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Called after each restore. ClearAllPools drops pooled connections that the KILL step cut off
    ''' on the server, which would otherwise fail the next time they were reused. Only then is
    ''' CreateWelbedorDatabase.CreateDatabaseIfNotExists called.
    ''' </summary>
    Private Sub UpdateRestoredDatabase()
        SqlConnection.ClearAllPools() ' 🔥 مهم جداً

        CreateWelbedorDatabase.CreateDatabaseIfNotExists()
    End Sub

    ''' <summary>
    ''' Builds one card per .bak file in backupFolder, in the order Directory.GetFiles returns them.
    ''' With no files, the cards grid is empty but the header buttons remain. The title is
    ''' HTML-encoded. The file name is JSON-serialized so it becomes a double-quoted JavaScript
    ''' string inside the single-quoted onclick attribute; for example, a.bak is passed as "a.bak".
    ''' </summary>
    Private Function GetHtml() As String
        Dim sb As New System.Text.StringBuilder()
        For Each backupFile In Directory.GetFiles(backupFolder, "*.bak")
            Dim fi As New FileInfo(backupFile)
            ' Uses the file's creation time rather than the timestamp in its name, so a .bak
            ' copied into the folder shows when the copy was made.
            Dim dateText As String = fi.CreationTime.ToString("yyyy-MM-dd HH:mm")
            Dim fName As String = Path.GetFileName(backupFile)
            Dim title As String = Path.GetFileNameWithoutExtension(fi.Name)
            sb.AppendLine($"
            <div class='card'>
              <h3>{Net.WebUtility.HtmlEncode(title)}</h3>
              <p>التاريخ: {dateText}</p>
              <div class='buttons'>
                <button onclick='restoreBackup({JsonSerializer.Serialize(fName)})'>استعادة</button>
                <button onclick='deleteBackup({JsonSerializer.Serialize(fName)})' style='background-color:#dc3545'>حذف</button>
              </div>
            </div>")
        Next

        ' Every CSS and JavaScript brace is doubled because the whole page is a VB interpolated
        ' string, where a single brace opens an interpolation hole. The action values posted by
        ' the script must match the Case labels in WebView2_WebMessageReceived.
        Return $"
<!DOCTYPE html>
<html lang='ar' dir='rtl'>
<head>
  <meta charset='UTF-8'>
  <title>إدارة النسخ الاحتياطي</title>
  <style>
    body {{
      font-family: 'Segoe UI', Tahoma, Geneva, Verdana, sans-serif;
      background-color: #f0f0ff;
      margin: 0;
      padding: 20px;
    }}
    .header {{
      display: flex;
      justify-content: center;
      gap: 20px;
      margin-bottom: 30px;
    }}
    .header button {{
      background-color: #6C63FF;
      color: white;
      border: none;
      padding: 12px 24px;
      border-radius: 8px;
      font-size: 16px;
      cursor: pointer;
    }}
    .cards {{
      display: grid;
      grid-template-columns: repeat(auto-fit, minmax(250px, 1fr));
      gap: 20px;
    }}
    .card {{
      background-color: white;
      border-radius: 10px;
      padding: 20px;
      box-shadow: 0 4px 12px rgba(0,0,0,0.1);
    }}
    .card h3 {{ margin: 0 0 10px 0; color: #333; }}
    .card p {{ margin: 0 0 20px 0; color: #666; }}
    .card .buttons {{
      display: flex;
      gap: 10px;
    }}
    .card button {{
      padding: 8px 16px;
      border-radius: 6px;
      cursor: pointer;
      border: none;
      color: white;
      background-color: #6C63FF;
    }}
.warning-note {{
  color: red;
  text-align: center;
  font-size: 16px;
  margin-bottom: 30px;
  font-weight: bold;
}}

  </style>
  <script>
    function createBackup() {{
      window.chrome.webview.postMessage({{ action: 'backup' }});
    }}

    function deleteBackup(fileName) {{
      if (confirm('⚠️ هل أنت متأكد من حذف هذه النسخة؟')) {{
        window.chrome.webview.postMessage({{ action: 'delete', file: fileName }});
      }}
    }}

    function restoreBackup(fileName) {{
      if (confirm('هل تريد فعلاً استعادة هذه النسخة؟ سيتم استبدال البيانات الحالية.')) {{
        window.chrome.webview.postMessage({{ action: 'restore', file: fileName }});
      }}
    }}

    function openBackupFolder() {{
      window.chrome.webview.postMessage({{ action: 'open_folder' }});
    }}

    function restoreFromFile() {{
      window.chrome.webview.postMessage({{ action: 'restore_from_file' }});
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
</head>
<body>
  <div class='header'>
    <button onclick='createBackup()'>نسخ احتياطي</button>
    <button onclick='openBackupFolder()'>فتح مجلد النسخ</button>
    <button onclick='restoreFromFile()'>استعادة النسخة من ملف</button>
  </div>
<p class='warning-note'>
    ⚠️ عند استعادة النسخة الاحتياطية، سيتم حذف جميع البيانات الحالية واستبدالها بمحتوى النسخة المحددة.
</p>

  <div class='cards'>
    {sb.ToString()}
  </div>
</body>
</html>"
    End Function

    ''' <summary>
    ''' e.WebMessageAsJson holds the object posted by the page script. An unrecognised action falls
    ''' through the Select and does nothing. A missing action or file property makes GetProperty
    ''' throw, which is caught by the single catch below.
    ''' </summary>
    Private Async Sub WebView2_WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        Try
            Dim doc = JsonDocument.Parse(e.WebMessageAsJson)
            Dim action = doc.RootElement.GetProperty("action").GetString()

            Select Case action
                Case "backup"
                    Await CreateBackup()

                Case "delete"
                    Dim fName = doc.RootElement.GetProperty("file").GetString()
                    DeleteBackup(fName)
                    ' The page is rebuilt after this wait whether or not DeleteBackup succeeded.
                    Await Task.Delay(500)
                    WebView21.CoreWebView2.NavigateToString(GetHtml())

                Case "open_folder"
                    ' Explorer receives the folder path as its argument and opens it; the page is
                    ' not reloaded.
                    Process.Start("explorer.exe", backupFolder)

                Case "restore"
                    Dim fName = doc.RootElement.GetProperty("file").GetString()
                    Await RestoreBackup(fName)


                Case "restore_from_file"
                    Await RestoreFromFile()
            End Select
        Catch ex As Exception
            MessageBox.Show("حدث خطأ أثناء معالجة الرسالة: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The file name carries a timestamp to the second; for example, a backup started at 14:05:09
    ''' ends in _140509.bak. ExecuteNonQuery runs synchronously on the UI thread, so the form is
    ''' unresponsive until SQL Server finishes writing. Only after that are the alert shown and the
    ''' page rebuilt.
    ''' </summary>
    Private Async Function CreateBackup() As Task
        Try
            Dim timeStamp = DateTime.Now.ToString("yyyyMMdd_HHmmss")
            Dim backupPath = Path.Combine(backupFolder, $"backup_{timeStamp}.bak")
            ' No database is set on this connection because the BACKUP statement names Welbedor_pro
            ' itself.
            Using con As New SqlConnection("Server=.;Integrated Security=True;")
                con.Open()
                ' Server=. is the local instance, so the file is written by the SQL Server service
                ' itself, and that service's account needs write access to backupFolder.
                Dim cmd As New SqlCommand($"BACKUP DATABASE [Welbedor_pro] TO DISK='{backupPath}'", con)
                cmd.ExecuteNonQuery()
            End Using
            Await WebView21.CoreWebView2.ExecuteScriptAsync("alert('✅ تم حفظ النسخة الاحتياطية بنجاح!');")
            Await Task.Delay(500)
            WebView21.CoreWebView2.NavigateToString(GetHtml())

        Catch ex As Exception
            MessageBox.Show("فشل في إنشاء النسخة: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' fileName is one of the names GetHtml placed in the page, combined with backupFolder. The
    ''' connection uses master because a database cannot be restored while the restoring session is
    ''' using it, and being in master also keeps this session out of the KILL list built below. The
    ''' steps run in a fixed order: end sessions, restore, clear pools via UpdateRestoredDatabase,
    ''' then alert and rebuild. A failure at any step skips the rest and shows a message.
    ''' </summary>
    Private Async Function RestoreBackup(fileName As String) As Task
        Try
            Dim backupPath = Path.Combine(backupFolder, fileName)

            Using con As New SqlConnection("Server=.;Database=master;Integrated Security=True;")
                con.Open()

                ' 💣 قتل كل الاتصالات المفتوحة بقاعدة البيانات
                Dim killConnections As New SqlCommand("
                    DECLARE @sql NVARCHAR(MAX) = N'';
                    SELECT @sql += N'KILL ' + CAST(session_id AS NVARCHAR) + ';'
                    FROM sys.dm_exec_sessions
                    WHERE database_id = DB_ID('Welbedor_pro');
                    EXEC sp_executesql @sql;", con)
                ' Builds one KILL per session attached to Welbedor_pro, so RESTORE can take
                ' exclusive access. If no session is attached, @sql stays empty and EXEC runs
                ' nothing.
                killConnections.ExecuteNonQuery()

                ' 💾 استعادة النسخة
                Dim restoreCmd As New SqlCommand("
                    RESTORE DATABASE [Welbedor_pro]
                    FROM DISK = @path
                    WITH REPLACE;", con)
                ' WITH REPLACE overwrites the existing Welbedor_pro. Because Server=. is used, the
                ' path is read by the local SQL Server service, so that service's account needs
                ' read access to the file.
                restoreCmd.Parameters.AddWithValue("@path", backupPath)
                restoreCmd.ExecuteNonQuery()
            End Using

            ' التحقق من صحة الجداول والأعمدة بعد استعادة النسخة
            UpdateRestoredDatabase()

            ' ExecuteScriptAsync resolves only after the alert is dismissed, because alert blocks
            ' the page script; the rebuild therefore follows the user's acknowledgement.
            Await WebView21.CoreWebView2.ExecuteScriptAsync("alert('🟢 تم استعادة النسخة الاحتياطية بنجاح!');")
            Await Task.Delay(500)
            WebView21.CoreWebView2.NavigateToString(GetHtml())
        Catch ex As Exception
            MessageBox.Show("فشل في استعادة النسخة: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Follows the same sequence as RestoreBackup, but the path comes from a modal file dialog and
    ''' may lie outside backupFolder. Cancelling the dialog ends the method with nothing changed.
    ''' The chosen file is not copied into backupFolder, so it does not appear as a card after the
    ''' reload.
    ''' </summary>
    Private Async Function RestoreFromFile() As Task
        Try
            Using openDialog As New OpenFileDialog()
                openDialog.Filter = "Backup Files (*.bak)|*.bak"
                openDialog.Title = "اختر ملف النسخة الاحتياطية"

                If openDialog.ShowDialog() = DialogResult.OK Then
                    Dim filePath As String = openDialog.FileName

                    Using con As New SqlConnection("Server=.;Database=master;Integrated Security=True;")
                        con.Open()

                        ' قتل الاتصالات المفتوحة
                        Dim killConnections As New SqlCommand("
                            DECLARE @sql NVARCHAR(MAX) = N'';
                            SELECT @sql += N'KILL ' + CAST(session_id AS NVARCHAR) + ';'
                            FROM sys.dm_exec_sessions
                            WHERE database_id = DB_ID('Welbedor_pro');
                            EXEC sp_executesql @sql;", con)
                        killConnections.ExecuteNonQuery()


                        ' استعادة النسخة
                        Dim restoreCmd As New SqlCommand("
                            RESTORE DATABASE [Welbedor_pro]
                            FROM DISK = @path
                            WITH REPLACE;", con)
                        ' filePath is sent as a parameter value rather than placed in the SQL
                        ' text. It is read by the local SQL Server service, not by this process.
                        restoreCmd.Parameters.AddWithValue("@path", filePath)
                        restoreCmd.ExecuteNonQuery()
                    End Using

                    ' التحقق من صحة الجداول والأعمدة بعد استعادة النسخة
                    UpdateRestoredDatabase()

                    ' إعلام المستخدم بنجاح الاستعادة وإعادة تحميل الصفحة
                    Await WebView21.CoreWebView2.ExecuteScriptAsync("alert('🟢 تم استعادة النسخة من الملف بنجاح!');")
                    Await Task.Delay(500)
                    WebView21.CoreWebView2.NavigateToString(GetHtml())

                End If
            End Using
        Catch ex As Exception
            ' Both dialog errors and SQL errors end up here. If the restore succeeded but the
            ' later steps threw, the database has already been replaced.
            MessageBox.Show("فشل في الاستعادة من الملف: " & ex.Message)
        End Try
    End Function
End Class
