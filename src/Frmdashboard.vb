' Hosts a WebView2 page that acts as the main menu and dashboard of an instalment-sales
' application, and also runs the form's startup, heartbeat and shutdown work. GetHtmlContent
' builds the page around the statistics and cards that GetDashboardHtml queries. The page talks
' back only through postMessage strings, which WebView2_WebMessageReceived turns into child forms.
' The one child form held in currentForm rebuilds the page through ReloadDashboard when it closes,
' and UpdateSubscriptionDisplay then injects the sign-in/out item and the subscription badge. On
' close, the database is backed up and sent to Telegram before the process exits; KEYS holds a
' separate run-count check.
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports Microsoft.Web.WebView2.Core
Imports System.Security.Cryptography
Imports System.IO
Imports System.Diagnostics
Imports System.Net
Imports System.Text
Imports System.Security.Permissions
Imports System.ComponentModel
Imports System.Security.Claims
Imports System.Net.Http
Imports System.Threading.Tasks
Imports System.Management
Imports DevExpress.Utils.Drawing


Public Class frmDashboard
    ''' <summary>
    ''' Only one child form is tracked at a time: each menu message closes the previous one before
    ''' assigning a new one, and FormClosing closes it along with the dashboard.
    ''' </summary>
    Private currentForm As Form = Nothing ' متغير لتتبع النافذة الحالية
    ''' <summary>
    ''' Declared WithEvents and handled through its Tick event, so heartbeatTimer_Tick runs on the
    ''' UI thread; it is started in frmDashboard_Load only after the first heartbeat has been sent.
    ''' </summary>
    Private WithEvents heartbeatTimer As New Timer()
    ''' <summary>
    ''' The local default SQL Server instance with Windows authentication.
    ''' </summary>
    Private connectionString As String = "Server=.;Database=Welbedor_pro;Integrated Security=True;"


    ''' <summary>
    ''' Decides whether another unactivated run is allowed. A registry LoginKey matching the
    ''' encrypted board serial skips all counting. Otherwise a run counter kept both in an encrypted
    ''' AppData file and in the registry is compared and reconciled, then either incremented or, at
    ''' ten or more, answered with the modal ActivationForm2.
    ''' </summary>
    Public Sub KEYS()
        ' On Error Resume Next skips any failing statement and carries on, so a missing,
        ' unreadable or non-numeric counter file leaves fileRunCount at zero instead of stopping
        ' the method.
        On Error Resume Next
        ' The same text keys both the activation comparison and the counter file, so changing it
        ' breaks the match with stored LoginKey values and makes existing counter files
        ' unreadable.
        Dim EncryptionKey As String = "IRAQ_FOR_EVER"
        Dim filePath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "MyAppRunCountzbb2.dat")
        Dim registryPath As String = "SOFTWARE\MyAppzbb2"

        Dim regKey As RegistryKey = Registry.CurrentUser.OpenSubKey(registryPath, True)
        If regKey IsNot Nothing Then
            Dim storedPassword As Object = regKey.GetValue("LoginKey")

            If storedPassword IsNot Nothing Then
                ' The stored LoginKey is compared with Func.EncryptString applied to the current
                ' board serial; only an exact string match ends the method before any counting.
                Dim hashedStoredPassword As String = Func.EncryptString(SystemSerialNumber(), EncryptionKey)
                If hashedStoredPassword = storedPassword.ToString() Then
                    Exit Sub
                End If
            End If
        End If
        Dim fileRunCount As Integer = 0
        If File.Exists(filePath) Then
            Dim encryptedData As String = File.ReadAllText(filePath)
            Dim decryptedData As String = DecryptData(encryptedData, EncryptionKey)
            fileRunCount = Convert.ToInt32(decryptedData)
        End If
        Dim registryRunCount As Integer = 0
        Dim subKey As RegistryKey = Registry.CurrentUser.OpenSubKey(registryPath & "\Demozbb2", True)
        If subKey IsNot Nothing Then
            Dim storedCount As Object = subKey.GetValue("RunCount")
            If storedCount IsNot Nothing Then
                registryRunCount = Convert.ToInt32(storedCount)
            End If
        Else
            ' A missing subkey is created and seeded from the file count, so a machine with
            ' neither store starts both at zero.
            subKey = Registry.CurrentUser.CreateSubKey(registryPath & "\Demozbb2")
            subKey.SetValue("RunCount", fileRunCount)
            registryRunCount = fileRunCount
        End If
        ' The file count wins any disagreement: with 4 in the file and 7 in the registry, the
        ' registry is reset to 4 and this run then stores 5 in both places.
        If registryRunCount <> fileRunCount Then
            subKey.SetValue("RunCount", fileRunCount)
            registryRunCount = fileRunCount
        End If
        ' Counts 0 through 9 are each incremented, giving ten counted runs; once the stored count
        ' reaches 10 the activation dialog is shown modally and the count is left unchanged.
        If registryRunCount >= 10 Then
            Dim kf As New ActivationForm2()
            kf.ShowDialog()
        Else
            registryRunCount += 1
            subKey.SetValue("RunCount", registryRunCount)
            ' The file receives the same incremented value in encrypted form, so the next call's
            ' comparison finds the two stores equal.
            Dim encryptedNewCount As String = EncryptData(registryRunCount.ToString(), EncryptionKey)
            File.WriteAllText(filePath, encryptedNewCount)

            If subKey IsNot Nothing Then subKey.Close()
            If regKey IsNot Nothing Then regKey.Close()
        End If

    End Sub
    ''' <summary>
    ''' AES encryption with a 32-byte key and a fixed IV, returned as Base64; DecryptData uses the
    ''' identical key derivation and IV, which is what lets it reverse this output.
    ''' </summary>
    Private Function EncryptData(ByVal input As String, ByVal key As String) As String
        Dim aes As New AesCryptoServiceProvider()
        ' The key text is padded with spaces and cut to 32 characters, so a 13-character key gains
        ' 19 spaces; ASCII text then gives 32 UTF-8 bytes, an AES-256 key, while non-ASCII
        ' characters would give more bytes than AES accepts.
        Dim keyBytes As Byte() = Encoding.UTF8.GetBytes(key.PadRight(32).Substring(0, 32))
        aes.Key = keyBytes
        aes.IV = New Byte(15) {}

        Using memoryStream As New MemoryStream()
            ' The CryptoStream is disposed before memoryStream.ToArray so its final padded block
            ' is flushed into the buffer; reading inside the inner Using would lose the last
            ' block.
            Using crypto As New CryptoStream(memoryStream, aes.CreateEncryptor(), CryptoStreamMode.Write)
                Dim buffer As Byte() = Encoding.UTF8.GetBytes(input)
                crypto.Write(buffer, 0, buffer.Length)
            End Using
            Return Convert.ToBase64String(memoryStream.ToArray())
        End Using
    End Function

    ''' <summary>
    ''' Reverses EncryptData by writing the Base64-decoded ciphertext through a decryptor into
    ''' memory. Invalid Base64 throws in FromBase64String, and a wrong key or damaged data throws
    ''' when the CryptoStream is disposed and checks the padding.
    ''' </summary>
    Private Function DecryptData(ByVal input As String, ByVal key As String) As String
        Dim aes As New AesCryptoServiceProvider()
        Dim keyBytes As Byte() = Encoding.UTF8.GetBytes(key.PadRight(32).Substring(0, 32))
        aes.Key = keyBytes
        aes.IV = New Byte(15) {}
        Dim decryptor As ICryptoTransform = aes.CreateDecryptor()
        Using memoryStream As New MemoryStream()
            Using crypto As New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Write)
                Dim buffer As Byte() = Convert.FromBase64String(input)
                crypto.Write(buffer, 0, buffer.Length)
            End Using
            ' The plaintext is decoded as UTF-8, the same encoding EncryptData used on its input.
            Return Encoding.UTF8.GetString(memoryStream.ToArray())
        End Using
    End Function
    ''' <summary>
    ''' Reads SerialNumber from the first Win32_BaseBoard instance through WMI and drops its first
    ''' two characters, so ABC123 becomes C123; with no instances it returns an empty string.
    ''' </summary>
    Private Function SystemSerialNumber() As String
        Dim Sn As String = ""
        Dim Mc As ManagementClass = New ManagementClass("Win32_BaseBoard")
        Dim moc As ManagementObjectCollection = Mc.GetInstances()
        If moc.Count > 0 Then
            For Each mo As ManagementObject In moc
                Sn = mo.Properties("SerialNumber").Value.ToString()
                If Sn.Length > 0 Then
                    Sn = Sn.Substring(2)
                End If
                Exit For
            Next
        End If
        SystemSerialNumber = Sn
    End Function


    ''' <summary>
    ''' Runs every dashboard query on one open connection, then renders the fragment that
    ''' GetHtmlContent places in the main content area. The fragment holds three stat cards, up to
    ''' three recent-activity cards, and the overdue and due-today sections; each section is left
    ''' out when it has no rows.
    ''' </summary>
    Private Function GetDashboardHtml() As String
        Dim totalLoans As Integer = 0
        Dim totalPaid As Decimal = 0
        Dim unpaidCount As Integer = 0

        Dim lastActivities As New List(Of String)          ' لآخر 3 عمليات
        Dim lateInstallments As New List(Of String)        ' لتكوين جدول الاقساط المتاخرة
        Dim todayInstallments As New List(Of String)       ' لتكوين جدول اقساط اليوم

        ' Each reader is closed before the next command runs, because a plain SqlConnection allows
        ' only one open reader at a time and the next ExecuteReader or ExecuteScalar would
        ' otherwise throw.
        Using conn As New SqlConnection(connectionString)
            conn.Open()

            ' إجمالي الاقساط
            Using cmd As New SqlCommand("SELECT COUNT(*) FROM Loans", conn)
                totalLoans = Convert.ToInt32(cmd.ExecuteScalar())
            End Using

            ' إجمالي الدفعات
            Using cmd As New SqlCommand("SELECT SUM(PaidAmount) FROM Installments", conn)
                ' SUM over no rows, or over only NULL PaidAmount values, comes back as DBNull,
                ' which is shown as 0 instead of failing in Convert.ToDecimal.
                totalPaid = If(IsDBNull(cmd.ExecuteScalar()), 0, Convert.ToDecimal(cmd.ExecuteScalar()))
            End Using

            ' الاقساط اليوم
            Using cmd As New SqlCommand("SELECT COUNT(*) FROM Installments WHERE DueDate = CAST(GETDATE() AS DATE) AND (Status = N'غير مدفوع' OR (Status = N'جزئي' AND Amount > ISNULL(PaidAmount, 0)))", conn)
                ' Counts instalments due today that are either unpaid or partial with money still
                ' owed; a partial row whose PaidAmount has reached Amount is left out.
                unpaidCount = Convert.ToInt32(cmd.ExecuteScalar())
            End Using

            ' آخر 3 عمليات
            ' 1. آخر قسط اتباع (Loans)
            Using cmd As New SqlCommand("SELECT TOP 1 " &
        "'قسط جديد - ' + ISNULL(c.Name, 'غير معروف') + ' | ' + CONVERT(varchar, CAST(l.TotalAmount AS money), 1) + ' د.ع - ' + ISNULL(CONVERT(varchar, l.PurchaseDate, 111), '') AS Info " &
        "FROM Loans l LEFT JOIN Customers c ON l.CustomerID = c.CustomerID ORDER BY l.LoanID DESC;", conn)
                ' Each of the three recent-activity queries adds at most one string, so
                ' lastActivities never holds more than three entries and emojis(i) below stays in
                ' range.
                Dim reader = cmd.ExecuteReader()
                If reader.Read() Then lastActivities.Add(reader.GetString(0))
                reader.Close()
            End Using

            ' 2. آخر دفعة قسط (Installments)
            Using cmd As New SqlCommand("SELECT TOP 1 " &
        "'دفعة قسط - ' + ISNULL(c.Name, 'غير معروف') + ' | ' + CONVERT(varchar, CAST(p.Amount AS money), 1) + ' د.ع - ' + CONVERT(varchar, p.PaymentDate, 111) AS Info " &
        "FROM PaymentHistory p INNER JOIN Loans l ON p.LoanID = l.LoanID LEFT JOIN Customers c ON l.CustomerID = c.CustomerID ORDER BY p.PaymentDate DESC;", conn)
                Dim reader = cmd.ExecuteReader()
                If reader.Read() Then lastActivities.Add(reader.GetString(0))
                reader.Close()
            End Using

            ' 3. آخر إضافة مادة بيع نقدية add_item
            Using cmd As New SqlCommand("SELECT TOP 1 " &
        "'إضافة مادة - ' + materialName + ' | ' + CONVERT(varchar, CAST(salePrice AS money), 1) + ' د.ع - المورد: ' + ISNULL(supplier, '') AS Info " &
        "FROM add_item ORDER BY id DESC;", conn)
                Dim reader = cmd.ExecuteReader()
                If reader.Read() Then lastActivities.Add(reader.GetString(0))
                reader.Close()
            End Using


            ' جلب الاقساط اليوم
            Using cmd As New SqlCommand("
    SELECT c.Name AS Customer, g.Name AS Guarantor, i.Amount - ISNULL(i.PaidAmount, 0) AS Amount 
    FROM Installments i 
    JOIN Loans l ON i.LoanID = l.LoanID 
    JOIN Customers c ON l.CustomerID = c.CustomerID 
    LEFT JOIN Guarantors g ON l.GuarantorID = g.GuarantorID 
    WHERE (Status = N'غير مدفوع' OR (Status = N'جزئي' AND Amount > ISNULL(PaidAmount, 0))) AND i.DueDate = CAST(GETDATE() AS DATE)
    ORDER BY i.DueDate ASC;", conn)

                Dim reader As SqlDataReader = cmd.ExecuteReader()
                While reader.Read()
                    ' HtmlEncode leaves the pipe character alone, so it is replaced with its
                    ' entity here; a name containing a pipe therefore cannot add fields when the
                    ' row is split on pipes during rendering.
                    Dim customer As String = WebUtility.HtmlEncode(reader("Customer").ToString()).Replace("|", "&#124;")
                    Dim guarantor As String = WebUtility.HtmlEncode(reader("Guarantor").ToString()).Replace("|", "&#124;")
                    ' The remaining balance is formatted with grouping and at most two decimals,
                    ' for example 1250000.5 as 1,250,000.5 under a culture that groups with
                    ' commas; whole amounts show no decimal point.
                    Dim amount As String = Convert.ToDecimal(reader("Amount")).ToString("#,0.##")

                    ' Rows are stored as Customer|Guarantor|Amount, and the due-today rendering
                    ' loop reads parts 0 to 2 by position.
                    todayInstallments.Add(String.Format("{0}|{1}|{2}", customer, guarantor, amount))
                End While
                reader.Close()
            End Using

            ' 🚨 جلب الاقساط المتأخرة (غير مدفوعة وانتهى موعدها)
            Using cmd As New SqlCommand("SELECT TOP 20 c.Name AS Customer, g.Name AS Guarantor, i.Amount - ISNULL(i.PaidAmount, 0) AS Amount, DATEDIFF(DAY, i.DueDate, GETDATE()) AS DaysLate FROM Installments i JOIN Loans l ON i.LoanID = l.LoanID JOIN Customers c ON l.CustomerID = c.CustomerID LEFT JOIN Guarantors g ON l.GuarantorID = g.GuarantorID WHERE (Status = N'غير مدفوع' OR (Status = N'جزئي' AND Amount > ISNULL(PaidAmount, 0))) AND i.DueDate < CAST(GETDATE() AS DATE) ORDER BY i.DueDate ASC;", conn)
                ' Only the 20 oldest overdue rows are fetched, in DueDate order. DaysLate counts
                ' whole days since the due date, so an instalment due three days ago shows 3; the
                ' section's button opens the full list.
                Dim reader As SqlDataReader = cmd.ExecuteReader()
                While reader.Read()
                    Dim customer As String = WebUtility.HtmlEncode(reader("Customer").ToString()).Replace("|", "&#124;")
                    Dim guarantor As String = WebUtility.HtmlEncode(reader("Guarantor").ToString()).Replace("|", "&#124;")
                    Dim amount As String = Convert.ToDecimal(reader("Amount")).ToString("#,0.##")
                    Dim daysLate As String = reader("DaysLate").ToString()
                    ' Rows are stored as Customer|Guarantor|Amount|DaysLate, the four positions
                    ' that the overdue rendering loop reads back.
                    lateInstallments.Add($"{customer}|{guarantor}|{amount}|{daysLate}")
                End While
                reader.Close()
            End Using
        End Using

        Dim statsHtml As New StringBuilder()
        ' The stat cards use fa-* classes that the page stylesheet maps onto Segoe MDL2 Assets
        ' glyphs; the values are numbers, so they are inserted without encoding.
        statsHtml.AppendLine("<div class='stats-container'>")
        statsHtml.AppendLine($"  <div class='stat-card'><div class='stat-title'><i class='fas fa-file-invoice-dollar'></i> إجمالي الاقساط</div>" &
                        $"<div class='stat-value'>{totalLoans}</div>" &
                        "<div class='stat-change positive'><i class='fas fa-arrow-up'></i> مباشر</div></div>")
        statsHtml.AppendLine($"  <div class='stat-card'><div class='stat-title'><i class='fas fa-money-bill-wave'></i> تسديد قسط</div>" &
                        $"<div class='stat-value'>{totalPaid:#,0.##} د.ع</div>" &
                        "<div class='stat-change positive'><i class='fas fa-arrow-up'></i> مباشر</div></div>")
        statsHtml.AppendLine($"  <div class='stat-card'><div class='stat-title'><i class='fas fa-calendar-day'></i> المستحق اليوم</div>" &
                        $"<div class='stat-value'>{unpaidCount}</div>" &
                        "<div class='stat-change negative'><i class='fas fa-arrow-down'></i> راقب</div></div>")
        statsHtml.AppendLine("</div>") ' end stats-container

        ' قسم النشاط الأخير (3 عمليات كروت)
        statsHtml.AppendLine("<div class='activity-section'><div class='section-header'><h2 class='section-title'>📌 النشاط الأخير</h2></div>")
        statsHtml.AppendLine("<div class='activity-cards'>")
        Dim emojis() As String = {"💰", "💸", "📦"}
        ' Activity strings are built in SQL from raw names, so they are HTML-encoded here at
        ' render time; the due and overdue rows were encoded when read and go in as they are.
        For i As Integer = 0 To lastActivities.Count - 1
            statsHtml.AppendLine("<div class='activity-card'>")
            statsHtml.AppendLine($"  <div class='activity-emoji'>{emojis(i)}</div>")
            statsHtml.AppendLine($"  <div class='activity-text'>{WebUtility.HtmlEncode(lastActivities(i))}</div>")
            statsHtml.AppendLine("</div>")
        Next
        statsHtml.AppendLine("</div></div>") ' end activity-cards & section

        ' قسم الدفعات المتأخرة كجدول (مع زر عرض الجميع)
        If lateInstallments.Count > 0 Then
            ' Rendered only when at least one overdue row exists; the button posts overdue-loans,
            ' which WebView2_WebMessageReceived maps to frmOverdueLoans.
            statsHtml.AppendLine("<div class='activity-section'><div class='section-header'><h2 class='section-title'>💢 الدفعات المتأخرة</h2></div>")
            statsHtml.AppendLine("<div class='activity-cards'>")
            For Each item In lateInstallments
                ' Split gives exactly four parts, because the pipes inside names were replaced
                ' with entities when the row was built.
                Dim parts = item.Split("|"c)
                statsHtml.AppendLine("<div class='activity-card' style='background:#ffffff;color:#1e293b;'>")
                statsHtml.AppendLine("  <div class='activity-emoji'>⏰</div>")
                statsHtml.AppendLine("  <div class='activity-text'>")
                statsHtml.AppendLine($"    <div><strong>الزبون:</strong> {parts(0).Trim()}</div>")
                statsHtml.AppendLine($"    <div><strong>الكفيل:</strong> {parts(1).Trim()}</div>")
                statsHtml.AppendLine($"    <div><strong>المبلغ:</strong> {parts(2).Trim()} د.ع</div>")
                statsHtml.AppendLine($"    <div><strong>التأخير:</strong> {parts(3).Trim()} يوم</div>")
                statsHtml.AppendLine("  </div>")
                statsHtml.AppendLine("</div>")
            Next

            statsHtml.AppendLine("</div>")
            statsHtml.AppendLine("<div style='text-align:center;padding-top:10px;'>")
            statsHtml.AppendLine("<button onclick=""window.chrome.webview.postMessage('overdue-loans')"" style=""padding:8px 20px;background-color:#6366f1;color:white;border:none;border-radius:8px;cursor:pointer;"">عرض الجميع</button>")
            statsHtml.AppendLine("</div></div>")
        End If

        ' قسم استحقاقات اليوم كجدول
        If todayInstallments.Count > 0 Then
            ' Same card layout as the overdue section but without the delay line; its button posts
            ' unpaid-loans, which opens frmUnpaidLoans.
            statsHtml.AppendLine("<div class='activity-section'><div class='section-header'><h2 class='section-title'>📆 استحقاقات اليوم</h2></div>")
            statsHtml.AppendLine("<div class='activity-cards'>")
            For Each item In todayInstallments
                Dim parts = item.Split("|"c)
                statsHtml.AppendLine("<div class='activity-card' style='background:#ffffff;color:#1e293b;'>")
                statsHtml.AppendLine("  <div class='activity-emoji'>📅</div>")
                statsHtml.AppendLine("  <div class='activity-text'>")
                statsHtml.AppendLine($"    <div><strong>الزبون:</strong> {parts(0).Trim()}</div>")
                statsHtml.AppendLine($"    <div><strong>الكفيل:</strong> {parts(1).Trim()}</div>")
                statsHtml.AppendLine($"    <div><strong>المبلغ:</strong> {parts(2).Trim()} د.ع</div>")
                statsHtml.AppendLine("  </div>")
                statsHtml.AppendLine("</div>")
            Next
            statsHtml.AppendLine("</div>")
            statsHtml.AppendLine("<div style='text-align:center;padding-top:10px;'>")
            statsHtml.AppendLine("<button onclick=""window.chrome.webview.postMessage('unpaid-loans')"" style=""padding:8px 20px;background-color:#10b981;color:white;border:none;border-radius:8px;cursor:pointer;"">عرض الجميع</button>")
            statsHtml.AppendLine("</div></div>")
        End If

        Return statsHtml.ToString()
    End Function

    ''' <summary>
    ''' Receives every postMessage string from the page: sidebar items, the two section buttons and
    ''' the injected sign-in/out item. Messages that match no case, home among them, only close the
    ''' current child form.
    ''' </summary>
    Private Sub WebView2_WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        Dim message As String = e.TryGetWebMessageAsString()


        ' إغلاق النافذة الحالية إذا كانت مفتوحة
        If currentForm IsNot Nothing Then
            ' Closing the previous form raises its FormClosed handler, so ReloadDashboard runs and
            ' the page is rebuilt even when this message goes on to open another form.
            currentForm.Close()
            currentForm = Nothing
        End If
        ' معالجة طلب تسجيل الخروج أو الدخول (تسجيل الدخول للتجريبي، وخروج للبقية)
        If message = "logout" OrElse message = "login_req" Then
            If message = "logout" Then
                My.Settings.RememberMe = False ' تعطيل الدخول التلقائي
                My.Settings.SavedEmail = ""
                My.Settings.SavedPassword = ""
                My.Settings.Save()
            End If

            Application.Restart()

            Return
        End If
        ' Each case string equals an element id in GetHtmlContent's sidebar, because navigateTo
        ' posts that id; renaming one side without the other leaves the menu item only closing the
        ' current form.
        Select Case message
            Case "home"

            Case "accounts-guide"
                currentForm = New Accounts_Guide()
                ' Every form opened here gets ReloadDashboard on FormClosed, so the dashboard
                ' figures are queried again after whatever was changed in that form.
                AddHandler currentForm.FormClosed, AddressOf ReloadDashboard
                currentForm.Show()

            Case "add-item"
                currentForm = New frm_add_item()
                AddHandler currentForm.FormClosed, AddressOf ReloadDashboard
                currentForm.Show()

            Case "materials"
                currentForm = New frm_materials()
                AddHandler currentForm.FormClosed, AddressOf ReloadDashboard
                currentForm.Show()

            Case "backup"
                currentForm = New frmBackupManager()
                AddHandler currentForm.FormClosed, AddressOf ReloadDashboard
                currentForm.Show()

            Case "add-loan"
                ' add-loan passes 0, while print-loan passes an id that GetLoanIdFromUser has
                ' confirmed exists in Loans.
                currentForm = New frmLoanEntry(0)
                AddHandler currentForm.FormClosed, AddressOf ReloadDashboard
                currentForm.Show()

            Case "payments"
                currentForm = New frmPayment()
                AddHandler currentForm.FormClosed, AddressOf ReloadDashboard
                currentForm.Show()

            Case "print-loan"
                Dim loanId As Integer = GetLoanIdFromUser()

                ' GetLoanIdFromUser returns 0 for a blank, non-numeric or unknown id, so no form
                ' opens in those cases.
                If loanId > 0 Then
                    currentForm = New frmLoanEntry(loanId)
                    AddHandler currentForm.FormClosed, AddressOf ReloadDashboard
                    currentForm.Show()
                End If
            Case "sale-entry"
                currentForm = New frmSaleEntry()
                AddHandler currentForm.FormClosed, AddressOf ReloadDashboard
                currentForm.Show()
            Case "print-sale"
                currentForm = New frmSalesView()
                AddHandler currentForm.FormClosed, AddressOf ReloadDashboard
                currentForm.Show()


            Case "reports"
                currentForm = New frmReports()
                AddHandler currentForm.FormClosed, AddressOf ReloadDashboard
                currentForm.Show()

            Case "settings"
                currentForm = New frmSettings()
                AddHandler currentForm.FormClosed, AddressOf ReloadDashboard
                currentForm.Show()

            Case "unpaid-loans"
                currentForm = New frmUnpaidLoans()
                AddHandler currentForm.FormClosed, AddressOf ReloadDashboard
                currentForm.Show()

            Case "user-register"
                currentForm = New frmUserRegister()
                AddHandler currentForm.FormClosed, AddressOf ReloadDashboard
                currentForm.Show()

            Case "whatsapp"
                currentForm = New frmWhatsappView()
                AddHandler currentForm.FormClosed, AddressOf ReloadDashboard
                currentForm.Show()
            Case "overdue-loans"
                currentForm = New frmOverdueLoans()
                AddHandler currentForm.FormClosed, AddressOf ReloadDashboard
                currentForm.Show()


        End Select

    End Sub
    ''' <summary>
    ''' Runs after any tracked child form closes. It covers the current page with a translucent
    ''' updating overlay, replaces the document with freshly queried HTML, waits, and injects the
    ''' subscription elements again.
    ''' </summary>
    Private Async Sub ReloadDashboard(sender As Object, e As FormClosedEventArgs)
        ' This script call is not awaited, so navigation starts at once; the overlay belongs to
        ' the old document and goes away when NavigateToString replaces it.
        WebView21.CoreWebView2.ExecuteScriptAsync("
        let overlay = document.createElement('div');
        overlay.id = 'update-overlay';
        overlay.style.position = 'fixed';
        overlay.style.top = 0;
        overlay.style.left = 0;
        overlay.style.width = '100%';
        overlay.style.height = '100%';
        overlay.style.backgroundColor = 'rgba(255,255,255,0.7)';
        overlay.style.display = 'flex';
        overlay.style.justifyContent = 'center';
        overlay.style.alignItems = 'center';
        overlay.style.zIndex = 9999;
        overlay.innerHTML = '<div style=""font-size:1.5rem;color:#4f46e5;font-weight:bold;"">🔄 جاري التحديث...</div>';
        document.body.appendChild(overlay);
    ")

        ' GetHtmlContent calls GetDashboardHtml, so every reload queries the database again.
        ' Script-added elements such as the auth button are not part of this HTML, so they are
        ' added again after the page loads, as on the first load.
        WebView21.NavigateToString(GetHtmlContent())
        ' The 500 ms pause gives the new document time to load before UpdateSubscriptionDisplay
        ' looks for .nav-menu and .header; if they are not there yet, its scripts add nothing.
        Await Task.Delay(500)
        Await UpdateSubscriptionDisplay()

    End Sub

#Region "قسم خاص بصفحة بيع الاقساط"
    ''' <summary>
    ''' Asks for a loan id in an InputBox and returns it only when it parses as an Integer and a
    ''' Loans row with that id exists. Other outcomes return 0: a blank entry or Cancel does so
    ''' silently, the rest after a warning.
    ''' </summary>
    Private Function GetLoanIdFromUser() As Integer
        Dim input As String = InputBox("الرجاء إدخال معرف القسط:", "تعديل فاتورة قسط", "")
        If String.IsNullOrWhiteSpace(input) Then
            Return 0 ' لم يتم إدخال شيء
        End If
        Dim loanId As Integer
        If Not Integer.TryParse(input, loanId) Then
            MessageBox.Show("معرف القسط يجب أن يكون رقماً صحيحاً", "خطأ في الإدخال", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return 0
        End If
        Using conn As New SqlConnection(connectionString)
            conn.Open()
            ' The id is sent as a parameter rather than joined into the SQL text.
            Using cmd As New SqlCommand("SELECT COUNT(*) FROM Loans WHERE LoanID = @LoanID", conn)
                cmd.Parameters.AddWithValue("@LoanID", loanId)
                Dim result As Integer = Convert.ToInt32(cmd.ExecuteScalar())
                If result = 0 Then
                    MessageBox.Show("لا يوجد قسط بهذا الرقم.", "تحذير", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return 0
                End If
            End Using
        End Using
        Return loanId
    End Function

#End Region

    ''' <summary>
    ''' Returns the complete page as one string, with GetDashboardHtml spliced into the main
    ''' content, so each call queries the database. Inside this VB literal a doubled quote emits one
    ''' quote, which is how the onclick handlers receive navigateTo with a quoted id. The sidebar
    ''' ids are the message strings that WebView2_WebMessageReceived switches on.
    ''' </summary>
    Private Function GetHtmlContent() As String
        Return "
<!DOCTYPE html>
<html lang='ar' dir='rtl'>
<head>
  <meta charset='UTF-8'>
  <meta name='viewport' content='width=device-width, initial-scale=1.0'>
  <title>لوحة التحكم | اقساطي برو</title>
  <style>
    :root {
      --primary: #4f46e5;
      --secondary: #6366f1;
      --accent: #8b5cf6;
      --dark: #1e1b4b;
      --light: #f8fafc;
      --success: #10b981;
      --warning: #f59e0b;
      --danger: #ef4444;
      --gray: #64748b;
    }
    
    * {
      box-sizing: border-box;
      margin: 0;
      padding: 0;
      font-family: system-ui, -apple-system, 'Segoe UI', Roboto, 'Helvetica Neue', Arial, sans-serif;
    }
    
    body {
      background-color: #f1f5f9;
      color: var(--dark);
      min-height: 100vh;
    }
    
    .dashboard-container {
      display: grid;
      grid-template-columns: 260px 1fr;
      min-height: 100vh;
    }
    .fa-cash-register:before { content: '\EC4E'; } /* رمز مناسب لـ cash-register */
.fa-file-invoice:before { content: '\F571'; } /* رمز مناسب لفاتورة */

    /* تصميم الشريط الجانبي */
    .sidebar {
      background: linear-gradient(180deg, var(--dark) 0%, #312e81 100%);
      color: white;
      padding: 1.5rem 0;
      box-shadow: 4px 0 10px rgba(0,0,0,0.1);
    }
    
    .sidebar-header {
      padding: 0 1.5rem 1.5rem;
      border-bottom: 1px solid rgba(255,255,255,0.1);
      margin-bottom: 1rem;
    }
    
    .sidebar-header h1 {
      color: white;
      font-size: 1.5rem;
      display: flex;
      align-items: center;
      gap: 0.5rem;
    }
    
    .sidebar-header h1 i {
      color: var(--accent);
    }
    
    .nav-menu {
      padding: 0 1rem;
    }
    
    .nav-item {
      display: flex;
      align-items: center;
      padding: 0.8rem 1rem;
      margin-bottom: 0.5rem;
      border-radius: 8px;
      cursor: pointer;
      transition: all 0.3s ease;
      color: rgba(255,255,255,0.8);
    }
    
    .nav-item:hover {
      background: rgba(255,255,255,0.1);
      color: white;
    }
    
    .nav-item.active {
      background: rgba(79, 70, 229, 0.2);
      color: white;
    }
    
    .nav-item i {
      margin-left: 0.8rem;
      font-size: 1.1rem;
      width: 24px;
      text-align: center;
    }
    
    .nav-text {
      font-size: 0.95rem;
      font-weight: 500;
    }
    
    /* المحتوى الرئيسي */
    .main-content {
      padding: 2rem;
      overflow-y: auto;
    }
    
    .header {
      display: flex;
      justify-content: space-between;
      align-items: center;
      margin-bottom: 2rem;
    }
    
    .page-title {
      font-size: 1.8rem;
      font-weight: 700;
      color: var(--dark);
    }
    
    /* بطاقات الإحصائيات */
    .stats-container {
      display: grid;
      grid-template-columns: repeat(auto-fit, minmax(280px, 1fr));
      gap: 1.5rem;
      margin-bottom: 2.5rem;
    }
    
    .stat-card {
      background: white;
      border-radius: 12px;
      padding: 1.5rem;
      box-shadow: 0 4px 6px rgba(0,0,0,0.05);
      border: 1px solid #e2e8f0;
      transition: transform 0.3s ease, box-shadow 0.3s ease;
    }
    
    .stat-card:hover {
      transform: translateY(-3px);
      box-shadow: 0 10px 15px rgba(0,0,0,0.1);
    }
    
    .stat-title {
      font-size: 0.95rem;
      color: var(--gray);
      margin-bottom: 0.5rem;
      display: flex;
      align-items: center;
      gap: 0.5rem;
    }
    
    .stat-value {
      font-size: 2rem;
      font-weight: 700;
      color: var(--dark);
      margin-bottom: 0.5rem;
    }
    
    .stat-change {
      font-size: 0.85rem;
      display: flex;
      align-items: center;
      gap: 0.3rem;
    }
    
    .stat-change.positive {
      color: var(--success);
    }
    
    .stat-change.negative {
      color: var(--danger);
    }
    
    /* النشاط الأخير */
    .activity-section {
      background: white;
      border-radius: 12px;
      padding: 1.5rem;
      box-shadow: 0 4px 6px rgba(0,0,0,0.05);
      border: 1px solid #e2e8f0;
    }
    
    .section-header {
      display: flex;
      justify-content: space-between;
      align-items: center;
      margin-bottom: 1.5rem;
    }
    
    .section-title {
      font-size: 1.3rem;
      font-weight: 700;
      color: var(--dark);
    }
    
    /* أيقونات Font Awesome البديلة */
    .fas {
      font-family: 'Segoe MDL2 Assets', 'Arial Unicode MS';
    }
    .fa-home:before { content: '\E80F'; }
    .fa-book:before { content: '\E82C'; }
    .fa-plus-circle:before { content: '\E109'; }
    .fa-boxes:before { content: '\F468'; }
    .fa-database:before { content: '\EFC8'; }
    .fa-file-invoice-dollar:before { content: '\F571'; }
    .fa-money-bill-wave:before { content: '\F53A'; }
    .fa-print:before { content: '\E749'; }
    .fa-chart-pie:before { content: '\F200'; }
    .fa-cog:before { content: '\E713'; }
    .fa-exclamation-triangle:before { content: '\E814'; }
    .fa-user-plus:before { content: '\E8EE'; }
    .fa-comment-dots:before { content: '\F4AC'; }
    .fa-hand-holding-usd:before { content: '\F4C0'; }
    .fa-calendar-day:before { content: '\F133'; }
    .fa-arrow-up:before { content: '\E96D'; }
    .fa-arrow-down:before { content: '\E96E'; }
    
    /* تصميم متجاوب */
    @media (max-width: 992px) {
      .dashboard-container {
        grid-template-columns: 80px 1fr;
      }
      
      .sidebar-header h1 span,
      .nav-text {
        display: none;
      }
      
      .sidebar-header {
        padding: 0 0.5rem 1rem;
      }
      
      .nav-item {
        justify-content: center;
        padding: 0.8rem 0.5rem;
      }
      
      .nav-item i {
        margin-left: 0;
      }
    }
    
    @media (max-width: 768px) {
      .dashboard-container {
        grid-template-columns: 1fr;
      }
      
      .sidebar {
        display: none;
      }
      
      .stats-container {
        grid-template-columns: 1fr;
      }
    }


.activity-cards {
  display: flex;
  flex-wrap: wrap;
  gap: 1rem;
}

.activity-card {
  background: #f9fafb;
  border: 1px solid #e2e8f0;
  padding: 1rem;
  border-radius: 12px;
  box-shadow: 0 2px 5px rgba(0,0,0,0.05);
  width: 100%;
  max-width: 400px;
  display: flex;
  gap: 1rem;
  align-items: center;
  transition: 0.3s ease all;
}

.activity-card:hover {
  transform: translateY(-3px);
  box-shadow: 0 8px 16px rgba(0,0,0,0.08);
}

.activity-emoji {
  font-size: 1.8rem;
}

.activity-text {
  font-size: 1.05rem;
  font-weight: 500;
  color: #1e293b;
}
.fa-key:before { content: '\E192'; } /* رمز المفتاح من Segoe MDL2 Assets */
table {
  margin-top: 1rem;
  background: #fff;
  border: 1px solid #e2e8f0;
  border-radius: 12px;
  overflow: hidden;
}

table th, table td {
  padding: 12px;
  border-bottom: 1px solid #e2e8f0;
  font-size: 0.95rem;
}

table tr:last-child td {
  border-bottom: none;
}

  </style>
  <script>
    function navigateTo(page) {
      // إزالة الفئة النشطة من جميع العناصر
      document.querySelectorAll('.nav-item').forEach(item => {
        item.classList.remove('active');
      });
      
      // إضافة الفئة النشطة للعنصر المحدد
      document.getElementById(page).classList.add('active');
      
      // إرسال الرسالة إلى التطبيق المضيف
      window.chrome.webview.postMessage(page);
    }
  </script>
</head>
<body>
  <div class='dashboard-container'>
    <!-- الشريط الجانبي -->
    <div class='sidebar'>
      <div class='sidebar-header'>
        <h1><i class='fas fa-hand-holding-usd'></i> <span>اقساطي برو</span></h1>
      </div>
      
      <div class='nav-menu'>
        <div class='nav-item active' id='home' onclick='navigateTo(""home"")'>
          <i class='fas fa-home'></i>
          <span class='nav-text'>الرئيسية</span>
        </div>
        
        <div class='nav-item' id='accounts-guide' onclick='navigateTo(""accounts-guide"")'>
          <i class='fas fa-book'></i>
          <span class='nav-text'>كشف حساب (اقساط)</span>
        </div>
        
        <div class='nav-item' id='add-item' onclick='navigateTo(""add-item"")'>
          <i class='fas fa-plus-circle'></i>
          <span class='nav-text'>إضافة مادة</span>
        </div>
        
        <div class='nav-item' id='materials' onclick='navigateTo(""materials"")'>
          <i class='fas fa-boxes'></i>
          <span class='nav-text'>المواد</span>
        </div>
        
        <div class='nav-item' id='backup' onclick='navigateTo(""backup"")'>
          <i class='fas fa-database'></i>
          <span class='nav-text'>نسخ احتياطي</span>
        </div>
        
        <div class='nav-item' id='add-loan' onclick='navigateTo(""add-loan"")'>
          <i class='fas fa-file-invoice-dollar'></i>
          <span class='nav-text'>شاشة بيع الاقساط</span>
        </div>

        <div class='nav-item' id='payments' onclick='navigateTo(""payments"")'>
          <i class='fas fa-money-bill-wave'></i>
          <span class='nav-text'>تسديد قسط</span>
        </div>
        
        <div class='nav-item' id='print-loan' onclick='navigateTo(""print-loan"")'>
          <i class='fas fa-print'></i>
          <span class='nav-text'>تعديل فاتورة قسط</span>
        </div>
        
<div class='nav-item' id='sale-entry' onclick='navigateTo(""sale-entry"")'>
  <i class='fas fa-cash-register'></i>
  <span class='nav-text'>شاشة البيع النقدي</span>
</div>

<div class='nav-item' id='print-sale' onclick='navigateTo(""print-sale"")'>
  <i class='fas fa-file-invoice'></i>
  <span class='nav-text'>فواتير البيع النقدي</span>
</div>

<div class='nav-item' id='user-register' onclick='navigateTo(""user-register"")'>
  <i class='fas fa-user-plus'></i>
  <span class='nav-text'>إدارة المستخدمين</span>
</div>


        <div class='nav-item' id='reports' onclick='navigateTo(""reports"")'>
          <i class='fas fa-chart-pie'></i>
          <span class='nav-text'>التقارير</span>
        </div>
        
        <div class='nav-item' id='settings' onclick='navigateTo(""settings"")'>
          <i class='fas fa-cog'></i>
          <span class='nav-text'>الإعدادات</span>
        </div>
        
        <div class='nav-item' id='unpaid-loans' onclick='navigateTo(""unpaid-loans"")'>
          <i class='fas fa-exclamation-triangle'></i>
          <span class='nav-text'>اقساط اليوم</span>
        </div>
        <div class='nav-item' id='overdue-loans' onclick='navigateTo(""overdue-loans"")'>
  <i class='fas fa-calendar-day'></i>
  <span class='nav-text'>الدفعات المتأخرة</span>
</div>

        <div class='nav-item' id='whatsapp' onclick='navigateTo(""whatsapp"")'>
          <i class='fas fa-comment-dots'></i>
          <span class='nav-text'>واتساب</span>
        </div>

      </div>
    </div>
    
    <!-- المحتوى الرئيسي -->
    <div class='main-content'>
      <!-- العنوان -->
      <div class='header'>
        <h1 class='page-title'>لوحة التحكم</h1>
      </div>
      
      
      
      <!-- النشاط الأخير -->
     " & GetDashboardHtml() & "
    </div>
  </div>
 <script>
    window.addEventListener('DOMContentLoaded', () => {
      let overlay = document.getElementById('update-overlay');
      if (overlay) overlay.remove();
    });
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
  </script>

</body>
</html>"
    End Function

    ''' <summary>
    ''' Closes the tracked child form together with the dashboard.
    ''' </summary>
    Private Sub frmDashboard_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If currentForm IsNot Nothing Then
            currentForm.Close()
        End If
    End Sub
    ''' <summary>
    ''' End stops the whole process once the dashboard has closed, taking any other open forms with
    ''' it.
    ''' </summary>
    Private Sub frmDashboard_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        End
    End Sub
    ''' <summary>
    ''' EnsureCoreWebView2Async must finish before CoreWebView2 exists, so the message handler is
    ''' attached after it and before the first navigation. Any exception, including one from the
    ''' first heartbeat, skips the remaining steps and is reported in a message box.
    ''' </summary>
    Private Async Sub frmDashboard_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' The progress bar stays hidden until BackupAndSendToTelegram shows it during
            ' shutdown.
            MarqueeProgressBarControl1.Visible = False
            Await HeartbeatModule.SendAppHeartbeat(UserSession.CurrentUserEmail)
            heartbeatTimer.Interval = 300000 ' كل 5 دقائق
            heartbeatTimer.Start()

            Await WebView21.EnsureCoreWebView2Async()
            AddHandler WebView21.CoreWebView2.WebMessageReceived, AddressOf WebView2_WebMessageReceived

            WebView21.NavigateToString(GetHtmlContent())

            ' انتظر قليلاً قبل إضافة زر الاشتراك
            Await Task.Delay(500)
            Await UpdateSubscriptionDisplay()

        Catch ex As Exception
            MessageBox.Show("حدث خطأ في تحميل الصفحة الرئيسية: " & ex.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' For trial users, TrialManager is checked first. Anything other than Valid stops the timer,
    ''' says whether the trial expired or was locked, and restarts the application without a
    ''' heartbeat. Every other case ends by sending a heartbeat.
    ''' </summary>
    Private Async Sub heartbeatTimer_Tick(sender As Object, e As EventArgs) Handles heartbeatTimer.Tick
        If UserSession.CurrentUserRole = "Trial" Then
            Dim trialStatus = TrialManager.CheckTrialStatus()
            If trialStatus <> TrialManager.TrialStatus.Valid Then
                heartbeatTimer.Stop()
                Dim msg As String = If(trialStatus = TrialManager.TrialStatus.Expired,
                "انتهت الفترة التجريبية (أسبوع).",
                "تم اكتشاف تلاعب في الوقت أو بيانات الترخيص. تم قفل الفترة التجريبية.")
                MessageBox.Show(msg, "نهاية الفترة التجريبية", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Application.Restart()
                Return
            End If
        End If

        Await HeartbeatModule.SendAppHeartbeat(UserSession.CurrentUserEmail)
    End Sub


    ''' <summary>
    ''' Injects the role-dependent sign-in or sign-out item into the sidebar, then a header badge: a
    ''' fixed one for admins, otherwise one based on the end date. Each script checks its element id
    ''' first, so repeated calls add no duplicates. Any exception is swallowed, leaving the page
    ''' without these elements.
    ''' </summary>
    Private Async Function UpdateSubscriptionDisplay() As Task
        Try
            ' Trial users get a sign-in item that posts login_req, and everyone else a sign-out
            ' item that posts logout; WebView2_WebMessageReceived restarts the application for
            ' both.
            Dim isTrial As Boolean = UserSession.CurrentUserRole.ToLower() = "trial"
            Dim btnText As String = If(isTrial, "تسجيل الدخول", "تسجيل الخروج")
            Dim btnMsg As String = If(isTrial, "login_req", "logout")
            Dim btnIcon As String = If(isTrial, "&#xE192;", "&#xE711;")

            ' إضافة زر الاشتراك
            Await WebView21.CoreWebView2.ExecuteScriptAsync($"
                const sidebarMenu = document.querySelector('.nav-menu');
                const whatsappBtn = document.getElementById('whatsapp');
                
                if (sidebarMenu && whatsappBtn && !document.getElementById('auth-btn')) {{
                    const btn = document.createElement('div');
                    btn.id = 'auth-btn';
                    btn.className = 'nav-item';
                    btn.onclick = () => window.chrome.webview.postMessage('{btnMsg}');
                    
                    // إضافة الأيقونة والنص
                    btn.innerHTML = `
                        <i class='fas' style='font-family: \""Segoe MDL2 Assets\""; font-style: normal;'>{btnIcon}</i>
                        <span class='nav-text'>{btnText}</span>
                    `;
                    
                    // إدراج بعد زر الواتساب
                    if (whatsappBtn.nextSibling) {{
                        sidebarMenu.insertBefore(btn, whatsappBtn.nextSibling);
                    }} else {{
                        sidebarMenu.appendChild(btn);
                    }}
                }}
            ")
            ' إضافة معلومات الاشتراك
            If UserSession.CurrentUserRole.ToLower() = "admin" Then
                ' 🔹 ميزة الحساب الخاص بالمدير
                Await WebView21.CoreWebView2.ExecuteScriptAsync("
                    const header = document.querySelector('.header');
                    if (header && !document.getElementById('subscription-info')) {
                        const subDiv = document.createElement('div');
                        subDiv.id = 'subscription-info';
                        subDiv.style.cssText = 'background: linear-gradient(135deg, #10b981, #059669); color: white; padding: 12px 20px; border-radius: 12px; font-weight: 600; box-shadow: 0 4px 12px rgba(16,185,129,0.3); margin-top: 10px; display: inline-block;';
                        subDiv.innerHTML = '👑 حساب مدير - بدون حدود';
                        header.appendChild(subDiv);
                    }
                ")
            ElseIf UserSession.CurrentUserEndDate.HasValue Then
                ' An end date more than 3650 days away, about ten years, is shown as a lifetime
                ' subscription instead of a day count.
                Dim remainingDays As Integer = UserSession.GetRemainingDays()
                If remainingDays > 3650 Then
                    ' 🔹 ميزة الاشتراك مدى الحياة
                    Await WebView21.CoreWebView2.ExecuteScriptAsync("
                        const header = document.querySelector('.header');
                        if (header && !document.getElementById('subscription-info')) {
                            const subDiv = document.createElement('div');
                            subDiv.id = 'subscription-info';
                            subDiv.style.cssText = 'background: linear-gradient(135deg, #667eea 0%, #764ba2 100%); color: white; padding: 12px 24px; border-radius: 12px; font-weight: 600; font-size: 1rem; box-shadow: 0 4px 16px rgba(102,126,234,0.3); border: 1px solid rgba(255,255,255,0.2); animation: pulse 2s ease-in-out infinite; margin-top: 10px; display: inline-block;';
                            subDiv.innerHTML = '♾️ اشتراك مدى الحياة';
                            header.appendChild(subDiv);
                            
                            const style = document.createElement('style');
                            style.textContent = `
                                @keyframes pulse {
                                    0% { box-shadow: 0 0 0 0 rgba(102, 126, 234, 0.4); }
                                    70% { box-shadow: 0 0 0 10px rgba(102, 126, 234, 0); }
                                    100% { box-shadow: 0 0 0 0 rgba(102, 126, 234, 0); }
                                }
                            `;
                            document.head.appendChild(style);
                        }
                    ")

                Else
                    ' 🔹 عرض عدد الأيام (حساب حسب ترقيم العشرات والأحاد)
                    Dim daysText As String

                    ' Picks the Arabic counted form: 2 and 1 have their own words, counts above 10
                    ' take one plural form (15 gives 15 يوماً), and everything else, 3 to 10 but
                    ' also 0 or negative values, takes the other (5 gives 5 أيام).
                    Select Case remainingDays
                        Case 2
                            daysText = "يومان"
                        Case 1
                            daysText = "يوم واحد"
                        Case Else
                            If remainingDays > 10 Then
                                daysText = remainingDays & " يوماً"
                            Else
                                daysText = remainingDays & " أيام"
                            End If
                    End Select

                    ' Fewer than 7 days left turns the badge red, otherwise it is green; exactly 7
                    ' is green.
                    Dim timeColor As String = If(remainingDays < 7, "#ef4444", "#10b981")

                    Await WebView21.CoreWebView2.ExecuteScriptAsync($"
                        const header = document.querySelector('.header');
                        if (header && !document.getElementById('subscription-info')) {{
                            const subDiv = document.createElement('div');
                            subDiv.id = 'subscription-info';
                            subDiv.style.cssText = 'background: {timeColor}; color: white; padding: 12px 20px; border-radius: 12px; font-weight: 600; box-shadow: 0 4px 12px rgba(0,0,0,0.1); margin-top: 10px; display: inline-block;';
                            subDiv.innerHTML = '📅 باقي {daysText}';
                            header.appendChild(subDiv);
                        }}
                    ")

                End If
            End If


        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Cancel is set before the first Await because the caller reads the event args as soon as the
    ''' handler yields, so the window stays open while the backup runs. Afterwards Application.Exit
    ''' closes the forms again, and with closingHandled now True this handler goes straight to End,
    ''' which ends the process.
    ''' </summary>
    Private Async Sub frmDashboard_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' حماية من التداخل (اختياري)
        If Not closingHandled Then
            e.Cancel = True
            closingHandled = True

            ' قم بعمل النسخة والانتظار
            Await BackupAndSendToTelegram()

            Application.Exit()
        End If
        End
    End Sub

    ''' <summary>
    ''' Set on the first Closing so that the backup runs once and the following close passes
    ''' straight through.
    ''' </summary>
    Private closingHandled As Boolean = False

    ''' <summary>
    ''' Writes a SQL Server backup of Welbedor_pro to a timestamped .bak file and uploads it to the
    ''' Telegram chat stored in StoreSettings. Without a stored chat id it returns before creating
    ''' anything, so closing is not delayed.
    ''' </summary>
    Private Async Function BackupAndSendToTelegram() As Task
        Dim backupFolder As String = "C:\backup"
        Dim botToken As String = "YOUR_TELEGRAM_BOT_TOKEN"
        Dim chatId As String = Await GetTelegramChatIdFromDatabase()
        If String.IsNullOrWhiteSpace(chatId) Then Return

        ' Any error, including a failed backup, an upload failure or an oversized file, is shown
        ' to the user.
        Try
            If Not Directory.Exists(backupFolder) Then Directory.CreateDirectory(backupFolder)
            Dim now As DateTime = DateTime.Now
            ' The timestamp has one-second resolution, giving each close its own file name so
            ' earlier backups in the folder are kept.
            Dim formattedDate As String = now.ToString("yyyyMMdd_HHmmss")
            Dim backupFileName As String = $"Welbedor_pro_{formattedDate}.bak"
            Dim backupPath As String = Path.Combine(backupFolder, backupFileName)

            ' Centres the marquee in the client area using integer division: a 1000-pixel-wide
            ' client and a 300-pixel bar give Left = 350.
            MarqueeProgressBarControl1.Left = (Me.ClientSize.Width - MarqueeProgressBarControl1.Width) \ 2
            MarqueeProgressBarControl1.Top = (Me.ClientSize.Height - MarqueeProgressBarControl1.Height) \ 2

            MarqueeProgressBarControl1.BringToFront()
            MarqueeProgressBarControl1.Visible = True
            MarqueeProgressBarControl1.Properties.ProgressAnimationMode = DevExpress.Utils.Drawing.ProgressAnimationMode.Cycle

            ' The BACKUP statement runs on a pool thread so the UI thread stays free and the
            ' marquee keeps animating; the path is sent as a parameter, and WITH FORMAT writes a
            ' new media header, replacing any backup set already in that file.
            Await Task.Run(Sub()
                               Using connection As New SqlConnection(connectionString)
                                   connection.Open()
                                   Dim backupQuery As String = "BACKUP DATABASE Welbedor_pro TO DISK = @BackupPath WITH FORMAT, MEDIANAME = 'SQLServerBackups', NAME = 'Auto Backup'"
                                   Using command As New SqlCommand(backupQuery, connection)
                                       command.Parameters.AddWithValue("@BackupPath", backupPath)
                                       command.ExecuteNonQuery()
                                   End Using
                               End Using
                           End Sub)

            ' The upload only follows a completed backup; an exception from either step skips the
            ' success message and goes to the Catch.
            Await SendBackupToTelegramAsync(botToken, chatId, backupPath)
            MessageBox.Show("تم النسخ الاحتياطي والإرسال إلى تيليجرام عند إغلاق البرنامج.", "نجاح", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("خطأ أثناء النسخ الاحتياطي (الإغلاق): " & ex.Message, "إشعار", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' The marquee is hidden whether the backup and upload succeeded or failed.
            MarqueeProgressBarControl1.Visible = False
        End Try

    End Function
    ''' <summary>
    ''' Returns the first non-empty TelegramID from StoreSettings, trimmed. No row, where
    ''' ExecuteScalar gives Nothing, or any database error yields an empty string, which
    ''' BackupAndSendToTelegram treats as nothing to send.
    ''' </summary>
    Private Async Function GetTelegramChatIdFromDatabase() As Task(Of String)
        Try
            Using connection As New SqlConnection(connectionString)
                Await connection.OpenAsync()
                Dim query As String = "SELECT TOP 1 TelegramID FROM StoreSettings WHERE TelegramID IS NOT NULL AND TelegramID <> ''"

                Using command As New SqlCommand(query, connection)
                    Dim result = Await command.ExecuteScalarAsync()
                    If result IsNot Nothing Then Return result.ToString().Trim()
                End Using
            End Using
        Catch ex As Exception
            ' تجاهل الخطأ
            Return ""
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Posts the file to the Telegram Bot API sendDocument method as multipart form data with
    ''' chat_id and document fields; each failure is raised as an exception for the caller to
    ''' report.
    ''' </summary>
    Private Async Function SendBackupToTelegramAsync(botToken As String, chatId As String, filePath As String) As Task
        Using httpClient As New HttpClient()
            Using formData As New MultipartFormDataContent()
                formData.Add(New StringContent(chatId), "chat_id")

                Dim fileInfo As New FileInfo(filePath)
                ' The limit is 20 × 1024 × 1024 = 20,971,520 bytes; a larger backup throws before
                ' the file is read into memory.
                If fileInfo.Length > 20 * 1024 * 1024 Then
                    Throw New Exception("حجم الملف أكبر من 20MB، لا يمكن رفعه إلى تيليجرام.")
                End If

                ' The whole file is loaded into memory at once, which the size check above keeps
                ' to about 20 MB.
                Dim fileBytes() As Byte = File.ReadAllBytes(filePath)
                Dim fileContent As New ByteArrayContent(fileBytes)
                fileContent.Headers.ContentType = Headers.MediaTypeHeaderValue.Parse("application/octet-stream")

                ' GetFileName already drops the folder; spaces, colons and backslashes are then
                ' turned into underscores in the uploaded name.
                Dim safeFileName As String = Path.GetFileName(filePath).Replace(" ", "_").Replace(":", "_").Replace("\", "_")
                formData.Add(fileContent, "document", safeFileName)

                Dim httpResponse = Await httpClient.PostAsync($"https://api.telegram.org/bot{botToken}/sendDocument", formData)
                Dim responseText = Await httpResponse.Content.ReadAsStringAsync()

                ' A non-success status throws with Telegram's response body in the message, which
                ' BackupAndSendToTelegram then shows to the user.
                If Not httpResponse.IsSuccessStatusCode Then
                    Throw New Exception("فشل إرسال الملف: " & responseText)
                End If
            End Using
        End Using
    End Function
End Class
