Imports System.Net
Imports System.Reflection
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>J33–J37: reports, store settings, users, backups and WhatsApp reminders, each opened from the dashboard's sidebar.</summary>
Public Class AdminTests
    Inherits ProgramTest

    ''' <summary>From the login page through the free trial to the dashboard.</summary>
    Private Sub ToDashboard()
        StartProgram()
        WaitForLine("[frmLogin] page: ")
        Send("""{\""action\"":\""trial\""}""")
        OpenForm(Of frmDashboard)()
        WaitForLine("[frmDashboard] page: ")
    End Sub

    ''' <summary>The dashboard's sidebar item opens its form; waits for the form's first page.</summary>
    Private Function Sidebar(Of T As Form)(id As String) As T
        Dim before = Pages(GetType(T).Name)
        Send("frmDashboard """ & id & """")
        Dim f = OpenForm(Of T)()
        WaitForPages(f.Name, before + 1)
        Return f
    End Function

    ''' <summary>How many pages the form has shown so far.</summary>
    Private Function Pages(formName As String) As Integer
        Return Printed().Count(Function(l) l.StartsWith("[" & formName & "] page: "))
    End Function

    Private Sub WaitForPages(formName As String, count As Integer)
        WaitFor(Function() Pages(formName) >= count, count & " pages of " & formName)
    End Sub

    ''' <summary>The HTML of the form's last page, entities decoded.</summary>
    Private Function Page(formName As String) As String
        Dim line = WaitForLine("[" & formName & "] page: ")
        Return WebUtility.HtmlDecode(File.ReadAllText(line.Substring(line.LastIndexOf(" "c) + 1)))
    End Function

    ''' <summary>The table rows from the page element with this id up to the next report section, cells joined by "|", tags dropped.</summary>
    Private Function Rows(html As String, id As String) As List(Of String)
        Dim start = html.IndexOf("id='" & id & "'")
        Dim finish = html.IndexOf("class='section-content'", start + id.Length + 30)
        Dim part = html.Substring(start, If(finish < 0, html.Length, finish) - start)
        Return Regex.Matches(part, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline).Cast(Of Match)().
            Select(Function(m) String.Join("|", Regex.Matches(m.Groups(1).Value, "<t[hd][^>]*>(.*?)</t[hd]>", RegexOptions.Singleline).Cast(Of Match)().
                Select(Function(c) Regex.Replace(c.Groups(1).Value, "<[^>]+>", "").Trim()))).ToList()
    End Function

    ''' <summary>Scripts the form ran on its page.</summary>
    Private Function Scripts(formName As String) As List(Of String)
        Return Printed().Where(Function(l) l.StartsWith("[" & formName & "] script: ")).ToList()
    End Function

    ''' <summary>
    ''' The rows saveLoan and saveSale write: a fridge sold on installments in January 2020 (cost
    ''' 900, price 1200, one installment paid, one late) and two fans sold for cash in February
    ''' 2020 (cost 100, price 150) with 20 off the invoice total.
    ''' </summary>
    Private Sub SeedSales()
        Sql("INSERT INTO add_item (materialName, quantity, purchasePrice, salePrice) VALUES ('ثلاجة', 9, 900, 1200), ('مروحة', 8, 100, 150);
             INSERT INTO Customers (Name, Phone, NationalID, Address) VALUES ('أحمد', '07701234567', '1', 'بغداد');
             INSERT INTO Guarantors (Name, Phone, NationalID, Address) VALUES ('علي', '07707654321', '2', 'بغداد');
             INSERT INTO Loans (CustomerID, GuarantorID, PurchaseDate, DueDate, EndDate, DistributionType, MonthsCount, TotalAmount, ReceivedAmount, RemainingAmount)
                 VALUES (1, 1, '2020-01-15', '2020-02-15', '2020-03-15', 'شهري', 2, 1200, 600, 600);
             INSERT INTO LoanItems (LoanID, ItemID, MaterialName, Quantity, UnitPrice, PurchasePrice) VALUES (1, 1, 'ثلاجة', 1, 1200, 900);
             INSERT INTO Installments (LoanID, Amount, PayDate, DueDate, Status, PaidAmount) VALUES
                 (1, 600, '2020-02-15', '2020-02-15', 'مدفوع', 600), (1, 600, NULL, '2020-03-15', 'غير مدفوع', 0);
             INSERT INTO Sales (CustomerName, CustomerPhone, SaleDate, TotalAmount) VALUES ('سعد', '07700000000', '2020-02-10', 280);
             INSERT INTO SalesItems (SaleID, ItemID, MaterialName, Quantity, UnitPrice, PurchasePrice) VALUES (1, 2, 'مروحة', 2, 150, 100);")
    End Sub

    <Fact>
    Public Sub J33_Reports_compute_the_sections_reload_and_carry_the_customer_table_for_Excel()
        ToDashboard()
        SeedSales()
        Sidebar(Of frmReports)("reports")
        Dim html = Page("frmReports")
        Assert.DoesNotContain("{{", html)
        Assert.Equal({"2020/01|1|1,200 د.ع|0 د.ع|1,200 د.ع", "2020/02|1|0 د.ع|280 د.ع|280 د.ع"}, Rows(html, "sales").Skip(1))
        Assert.Equal({"2020/02|1|0|0", "2020/03|0|1|0"}, Rows(html, "installments").Skip(1))
        Assert.Equal({"2020/01|300 د.ع|--", "2020/02|80 د.ع|-73.33%"}, Rows(html, "profits").Skip(1))
        Assert.Equal({"2020/01|1|1|300 د.ع", "2020/02|0|0|80 د.ع"}, Rows(html, "monthlyPerformance").Skip(1))
        Assert.Equal({"أحمد|07701234567|2|1|1|❌"}, Rows(html, "topCommitted").Skip(1))
        Assert.Equal({"2020/02|1|280 د.ع|80 د.ع"}, Rows(html, "cashSales").Skip(1))
        Assert.Contains("📦 إجمالي المشتريات: 1,100 د.ع | 💰 إجمالي المبيعات: 1,480 د.ع | 📈 الربح الكلي: 380 د.ع", html)
        Assert.Equal(3, Rows(html, "combinedSales").Count - 1)
        Assert.Single(Rows(html, "lossReport"))
        Assert.Equal({"1,200 د.ع|600 د.ع|1"}, Rows(html, "loanSummary").Skip(1))
        Assert.Single(Rows(html, "todayLoanSales"))
        Assert.Single(Rows(html, "todayCashSales"))
        ' Nothing was sold this year.
        Assert.Equal({"إجمالي المبيعات|0 د.ع", "إجمالي الأقساط المدفوعة|0 د.ع", "إجمالي الأقساط غير المدفوعة|0 د.ع", "إجمالي الأرباح|0 د.ع", "نسبة النمو في الأرباح|--"}, Rows(html, "fiscal").Skip(1))
        ' Export to Excel is the page's own script: it downloads #detailedCustomerTable as it is.
        Assert.Equal({"أحمد|07701234567|1|2|1|1|600 د.ع"}, Rows(html, "detailedCustomers").Skip(1))
        Assert.Contains("<table id='detailedCustomerTable'>", html)
        Assert.Contains("document.getElementById('detailedCustomerTable').outerHTML", html)
        Assert.Contains("onclick='exportToExcel()'", html)

        ' A fan sold for cash today, then the page's reload button.
        Dim today = DateTime.Today.ToString("yyyy-MM-dd")
        Sql("INSERT INTO Sales (CustomerName, CustomerPhone, SaleDate, TotalAmount) VALUES ('كريم', '07711111111', '" & today & "', 150);
             INSERT INTO SalesItems (SaleID, ItemID, MaterialName, Quantity, UnitPrice, PurchasePrice) VALUES (2, 2, 'مروحة', 1, 150, 100);")
        Send("frmReports ""loadCustomerReport""")
        WaitForPages("frmReports", 2)
        html = Page("frmReports")
        Assert.Equal({"كريم|مروحة|100 د.ع|150 د.ع|50 د.ع"}, Rows(html, "todayCashSales").Skip(1))
        Assert.Equal({"إجمالي المبيعات|150 د.ع", "إجمالي الأقساط المدفوعة|0 د.ع", "إجمالي الأقساط غير المدفوعة|0 د.ع", "إجمالي الأرباح|50 د.ع", "نسبة النمو في الأرباح|--"}, Rows(html, "fiscal").Skip(1))
    End Sub

    <Fact>
    Public Sub Reports_growth_runs_against_the_previous_listed_month_and_invoice_differences_count_as_profit()
        ToDashboard()
        ' January 2020: a fridge sold at 1000 below its cost of 1500. March 2020 (no February): an
        ' installment sale of a fan costing 100 at 400, with the invoice total raised by 200 and
        ' a manual line of 50 that no stock item stands behind.
        Sql("INSERT INTO add_item (materialName, quantity, purchasePrice, salePrice) VALUES ('ثلاجة', 9, 1500, 1200), ('مروحة', 8, 100, 150);
             INSERT INTO Sales (CustomerName, CustomerPhone, SaleDate, TotalAmount) VALUES ('سعد', '07700000000', '2020-01-10', 500);
             INSERT INTO SalesItems (SaleID, ItemID, MaterialName, Quantity, UnitPrice, PurchasePrice) VALUES (1, 1, 'ثلاجة', 1, 500, 1500);
             INSERT INTO Customers (Name, Phone) VALUES ('أحمد', '07701234567');
             INSERT INTO Loans (CustomerID, PurchaseDate, TotalAmount, ReceivedAmount, RemainingAmount) VALUES (1, '2020-03-05', 650, 0, 650);
             INSERT INTO LoanItems (LoanID, ItemID, MaterialName, Quantity, UnitPrice, PurchasePrice) VALUES (1, 2, 'مروحة', 1, 400, 100), (1, NULL, 'تركيب', 1, 50, NULL);")
        Sidebar(Of frmReports)("reports")
        Dim html = Page("frmReports")
        ' From a loss of 1000 to a profit of 500: (500 + 1000) / 1000 = 150 %.
        Assert.Equal({"2020/01|-1,000 د.ع|--", "2020/03|500 د.ع|150%"}, Rows(html, "profits").Skip(1))
        Assert.Contains("<td style='color:green; font-weight:bold'>150%</td>", html)
        Assert.Equal({"نقدي|2020/01/10|ثلاجة|1|1,500 د.ع|500 د.ع|1,000 د.ع"}, Rows(html, "lossReport").Skip(1))
        Assert.Contains("🔻 إجمالي الخسائر: 1,000 د.ع", html)
        ' The difference of the loan's total over its lines (650 - 450) is a row of its own, all profit;
        ' the manual line counts in the sales alone.
        Dim combined = Rows(html, "combinedSales")
        Assert.Contains("أقساط|2020/03/05|فرق إجمالي الفاتورة|--|--|--|200 د.ع|200 د.ع", combined)
        Assert.Contains("أقساط|2020/03/05|مروحة|1|100 د.ع|400 د.ع|400 د.ع|300 د.ع", combined)
        Assert.Contains("أقساط|2020/03/05|تركيب|1|--|50 د.ع|50 د.ع|--", combined)
        Assert.Equal(5, combined.Count)
        Assert.Contains("📦 إجمالي المشتريات: 1,600 د.ع | 💰 إجمالي المبيعات: 1,150 د.ع | 📈 الربح الكلي: -500 د.ع", html)
        Assert.Contains("المواد اليدوية تدخل في المبيعات وحدها", html)
    End Sub

    ''' <summary>The message the settings page's save button posts.</summary>
    Private Shared Function SettingsSave(storeName As String, telegramId As String, logo As String) As String
        Return JsonSerializer.Serialize(New With {.action = "save", .StoreName = storeName, .Address = "بغداد", .Phone1 = "07701234567", .Phone2 = "",
                                                  .FacebookPage = "", .TelegramID = telegramId, .Notes = "ملاحظة", .LogoPath = logo})
    End Function

    <Fact>
    Public Sub J34_Settings_add_the_Telegram_column_load_and_save_with_and_without_a_logo()
        ToDashboard()
        Assert.DoesNotContain("TelegramID", Sql("SELECT name FROM pragma_table_info('StoreSettings')"))
        Sidebar(Of frmSettings)("settings")
        Assert.Contains("TelegramID", Sql("SELECT name FROM pragma_table_info('StoreSettings')"))
        Assert.Contains("const data = {};", Page("frmSettings"))

        Send("frmSettings " & SettingsSave("متجر النور", "123456", "data:image/png;base64,AAEC"))
        Assert.Equal(": تم حفظ الإعدادات بنجاح.", AnswerMessageBox())
        Assert.Equal({"متجر النور|123456|000102"}, Sql("SELECT StoreName, TelegramID, hex(LogoPath) FROM StoreSettings"))

        ' Opened again, the page is filled from the row; the logo, as a data URL, by a script once
        ' the page has loaded, so a large one does not pass NavigateToString's size limit.
        Sidebar(Of frmSettings)("settings")
        Dim data = JsonDocument.Parse(Regex.Match(Page("frmSettings"), "const data = (\{.*?\});").Groups(1).Value).RootElement
        Assert.Equal("متجر النور", data.GetProperty("StoreName").GetString())
        Assert.Equal("123456", data.GetProperty("TelegramID").GetString())
        Assert.Equal("", data.GetProperty("LogoPath").GetString())
        Assert.Equal("[frmSettings] script: document.getElementById('preview').src = ""data:image/png;base64,AAEC"";", WaitForLine("[frmSettings] script: "))

        ' Saved with the placeholder picture the row is replaced and keeps no logo.
        Send("frmSettings " & SettingsSave("متجر الأمل", "", "https://via.placeholder.com/300x300?text=logo"))
        Assert.Equal(": تم حفظ الإعدادات بنجاح.", AnswerMessageBox())
        Assert.Equal({"متجر الأمل||"}, Sql("SELECT StoreName, TelegramID, LogoPath FROM StoreSettings"))
    End Sub

    <Fact>
    Public Sub Settings_a_failed_save_keeps_the_old_row()
        ToDashboard()
        Sidebar(Of frmSettings)("settings")
        Send("frmSettings " & SettingsSave("متجر النور", "123456", "data:image/png;base64,AAEC"))
        AnswerMessageBox()
        Send("frmSettings " & SettingsSave("متجر الأمل", "", "data:image/png;base64,@@@"))
        Assert.StartsWith("تنبيه: فشل حفظ الإعدادات ولم يتغير شيء: ", AnswerMessageBox())
        Assert.Equal({"متجر النور|123456|000102"}, Sql("SELECT StoreName, TelegramID, hex(LogoPath) FROM StoreSettings"))
    End Sub

    ''' <summary>The names in the user list the form last put on its page.</summary>
    Private Function UserList() As String()
        Dim script = Scripts("frmUsers").Last(Function(l) l.Contains("getElementById('userList').innerHTML = "))
        Dim markup = JsonSerializer.Deserialize(Of String)(script.Substring(script.IndexOf("= ") + 2).TrimEnd(";"c))
        Return Regex.Matches(markup, "data-username=""([^""]*)""").Cast(Of Match)().Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value)).OrderBy(Function(n) n).ToArray()
    End Function

    ''' <summary>The user page posts this message; returns the first script the form answers with.</summary>
    Private Function PostUser(action As String, username As String, Optional password As String = Nothing) As String
        Dim before = Scripts("frmUsers").Count
        Send("frmUsers " & If(password Is Nothing, JsonSerializer.Serialize(New With {action, username}), JsonSerializer.Serialize(New With {action, username, password})))
        WaitFor(Function() Scripts("frmUsers").Count > before, action)
        Return Scripts("frmUsers")(before)
    End Function

    Private Function Password(username As String) As String
        Return Sql("SELECT Password FROM Users WHERE Username = '" & username & "'").Single()
    End Function

    <Fact>
    Public Sub J35_Users_are_added_listed_edited_and_deleted_with_hashed_passwords()
        ToDashboard()
        Sidebar(Of frmUserRegister)("user-register")
        Assert.Contains(JsonSerializer.Serialize("تم الحفظ بنجاح"), PostUser("save", " sara ", " pass1 "))
        Assert.True(PasswordSecurity.IsHashed(Password("sara")))
        Assert.True(PasswordSecurity.Verify("pass1", Password("sara")))
        PostUser("save", "omar", "pass2")
        Assert.Equal({"omar", "sara"}, UserList())
        PostUser("loadUsers", "")
        Assert.Equal({"omar", "sara"}, UserList())

        Assert.Equal("[frmUsers] script: setEditMode(""sara"");", PostUser("editUser", "sara"))
        ' A blank password keeps the stored hash; a new one is hashed.
        Dim hash = Password("sara")
        Assert.Equal("[frmUsers] script: resetForm();", PostUser("updateUser", "sara2", ""))
        Assert.Equal(hash, Password("sara2"))
        PostUser("editUser", "sara2")
        PostUser("updateUser", "sara2", "pass3")
        Assert.True(PasswordSecurity.Verify("pass3", Password("sara2")))
        Assert.False(PasswordSecurity.Verify("pass1", Password("sara2")))
        Assert.Equal({"omar", "sara2"}, UserList())

        PostUser("deleteUser", "omar")
        Assert.Equal({"sara2"}, UserList())
        Assert.Equal({"sara2"}, Sql("SELECT Username FROM Users"))
    End Sub

    <Fact>
    Public Sub Users_a_taken_name_is_refused_when_added_and_when_renamed()
        ToDashboard()
        Sidebar(Of frmUserRegister)("user-register")
        PostUser("save", "sara", "pass1")
        PostUser("save", "omar", "pass2")
        Dim taken = JsonSerializer.Serialize("اسم المستخدم موجود مسبقاً")
        Assert.Contains(taken, PostUser("save", "sara", "other"))
        PostUser("editUser", "omar")
        Assert.Contains(taken, PostUser("updateUser", "sara", "other"))
        Assert.Equal({"omar", "sara"}, Sql("SELECT Username FROM Users ORDER BY Username"))
        Assert.True(PasswordSecurity.Verify("pass1", Password("sara")))
        Assert.True(PasswordSecurity.Verify("pass2", Password("omar")))
        ' Still editing omar: saved under its own name it is no duplicate.
        Assert.Equal("[frmUsers] script: resetForm();", PostUser("updateUser", "omar", "pass4"))
        Assert.True(PasswordSecurity.Verify("pass4", Password("omar")))
    End Sub

    ''' <summary>Every table's rows, to compare the data before and after a restore.</summary>
    Private Function AllData() As List(Of String)
        Return Sql("SELECT name FROM sqlite_master WHERE type = 'table' ORDER BY name").
            SelectMany(Function(table) Sql("SELECT * FROM [" & table & "]").OrderBy(Function(r) r).Select(Function(r) table & ": " & r)).ToList()
    End Function

    ''' <summary>The backup page posts this message; waits for the page the form shows after it.</summary>
    Private Function PostBackup(message As Object) As String
        Dim before = Pages("frmBackupManager")
        Send("frmBackupManager " & JsonSerializer.Serialize(message))
        WaitForPages("frmBackupManager", before + 1)
        Return Page("frmBackupManager")
    End Function

    ''' <summary>Waits for the open file dialog (Mono's is a Form of its own), types the path and clicks its open button.</summary>
    Private Sub AnswerFileDialog(chosen As String)
        Dim dialog As Form = Nothing
        WaitFor(Function()
                    dialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "DialogForm" AndAlso f.Visible)
                    Return dialog IsNot Nothing
                End Function, "a file dialog")
        OnUi(Sub()
                 Dim owner = dialog.GetType().GetField("owner", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(dialog)
                 Dim member = Function(name As String) GetType(FileDialog).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(owner)
                 CType(member("fileNameComboBox"), ComboBox).Text = chosen
                 CType(member("openSaveButton"), Button).PerformClick()
             End Sub)
    End Sub

    <Fact>
    Public Sub J36_Backups_are_created_listed_restored_from_the_list_and_from_a_chosen_file_and_deleted()
        ToDashboard()
        SeedSales()
        Sidebar(Of frmBackupManager)("backup")
        Dim atBackup = AllData()
        Dim html = PostBackup(New With {.action = "backup"})
        Assert.Contains("[frmBackupManager] script: alert('✅ تم حفظ النسخة الاحتياطية بنجاح!');", Printed())
        Dim newest = Regex.Matches(html, "restoreBackup\(""(backup_\d{8}_\d{6}\.bak)""\)").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).Max()
        Assert.Contains("<h3>" & Path.GetFileNameWithoutExtension(newest) & "</h3>", html)
        ' A copy of it elsewhere, to be chosen in the file dialog (SQLite reads the folder's name as it is).
        Dim chosen = Path.Combine(Home, "chosen.bak")
        Using copy As New SqliteConnection("Data Source=" & Directory.GetFiles("C:\backup\", newest).Single() & ";Pooling=False"), cmd As New SqliteCommand("VACUUM INTO @file", copy)
            copy.Open()
            cmd.Parameters.AddWithValue("@file", chosen)
            cmd.ExecuteNonQuery()
        End Using

        ' After the backup: a sale deleted, an item added, a loan paid.
        Dim change = "DELETE FROM Sales; INSERT INTO add_item (materialName, quantity, purchasePrice, salePrice) VALUES ('غسالة', 1, 500, 700);
                      UPDATE Installments SET Status = 'مدفوع', PaidAmount = Amount;"
        Sql(change)
        Assert.NotEqual(atBackup, AllData())
        PostBackup(New With {.action = "restore", .file = newest})
        Assert.Contains("[frmBackupManager] script: alert('🟢 تم استعادة النسخة الاحتياطية بنجاح!');", Printed())
        Assert.Equal(atBackup, AllData())

        Sql(change)
        Dim before = Pages("frmBackupManager")
        Send("frmBackupManager " & JsonSerializer.Serialize(New With {.action = "restore_from_file"}))
        AnswerFileDialog(chosen)
        WaitForPages("frmBackupManager", before + 1)
        Assert.Contains("[frmBackupManager] script: alert('🟢 تم استعادة النسخة من الملف بنجاح!');", Printed())
        Assert.Equal(atBackup, AllData())

        html = PostBackup(New With {.action = "delete", .file = newest})
        Assert.Empty(Directory.GetFiles("C:\backup\", newest))
        Assert.DoesNotContain(newest, html)
    End Sub

    <Fact>
    Public Sub J37_WhatsApp_lists_due_and_late_installments_and_sends_to_normalised_numbers()
        ToDashboard()
        Dim day = Function(offset As Integer) DateTime.Today.AddDays(offset).ToString("yyyy-MM-dd")
        ' Phones as people type them: Arabic-Indic digits with spaces, +964 with dashes and a
        ' right-to-left mark, 00964 with Persian digits, and one with brackets.
        Sql("INSERT INTO Customers (Name, Phone) VALUES ('أحمد', '٠٧٧٠ ١٢٣ ٤٥٦٧'), ('سعد', '" & ChrW(&H200F) & "+964 771-234-5678'), ('كريم', '00964۷۸۰۱۲۳۴۵۶۷'), ('ليث', '(0770) 1234567');
             INSERT INTO Loans (CustomerID, PurchaseDate, TotalAmount, ReceivedAmount, RemainingAmount) VALUES
                 (1, '2020-01-01', 1000, 0, 1000), (2, '2020-01-01', 1000, 0, 1000), (3, '2020-01-01', 1000, 0, 1000), (4, '2020-01-01', 1000, 0, 1000);
             INSERT INTO Installments (LoanID, Amount, DueDate, Status, PaidAmount) VALUES
                 (1, 250, '" & day(0) & "', 'غير مدفوع', 0), (1, 250, '" & day(1) & "', 'غير مدفوع', 0),
                 (2, 250, '" & day(-3) & "', 'جزئي', 100), (2, 250, '" & day(-40) & "', 'مدفوع', 250),
                 (3, 250, '" & day(-10) & "', 'غير مدفوع', 0), (3, 250, '" & day(-70) & "', 'جزئي', 250),
                 (4, 250, '" & day(-20) & "', 'غير مدفوع', 0);")
        Sidebar(Of frmWhatsappView)("whatsapp")
        Dim listed = Regex.Matches(Page("frmWhatsappView"), "<tr( class='late')?>\s*<td><input type='checkbox'></td>\s*<td>(.*?)</td><td>(.*?)</td><td>(.*?)</td><td>(.*?)</td><td>(.*?)</td>").Cast(Of Match)().ToList()
        ' Due today first, then the late ones, latest due first; paid, settled and future ones are left out.
        Assert.Equal({"|أحمد|٠٧٧٠ ١٢٣ ٤٥٦٧|" & day(0) & "|استحقاق اليوم",
                      " class='late'|سعد|" & ChrW(&H200F) & "+964 771-234-5678|" & day(-3) & "|متأخر عن السداد",
                      " class='late'|كريم|00964۷۸۰۱۲۳۴۵۶۷|" & day(-10) & "|متأخر عن السداد",
                      " class='late'|ليث|(0770) 1234567|" & day(-20) & "|متأخر عن السداد"},
                     listed.Select(Function(m) String.Join("|", m.Groups(1).Value, m.Groups(2).Value, m.Groups(4).Value, m.Groups(5).Value, m.Groups(6).Value)))
        Assert.Equal({250D, 150D, 250D, 250D}, listed.Select(Function(m) Decimal.Parse(m.Groups(3).Value, Globalization.CultureInfo.InvariantCulture)))

        ' Every row ticked and sent. At start the program points Selenium at the Windows Selenium
        ' Manager (SE_MANAGER_PATH), which can't run here, so no driver starts and each valid number
        ' is reported as not sent. Should a driver start after all, Selenium Manager stays offline
        ' and every page goes to a closed local port, so nothing leaves the machine.
        Dim saved = {"SE_OFFLINE", "https_proxy", "no_proxy"}.ToDictionary(Function(v) v, Function(v) Environment.GetEnvironmentVariable(v))
        Environment.SetEnvironmentVariable("SE_OFFLINE", "true")
        Environment.SetEnvironmentVariable("https_proxy", "http://127.0.0.1:9")
        Environment.SetEnvironmentVariable("no_proxy", "localhost,127.0.0.1")
        Dim summary As String
        Try
            Dim data = listed.Select(Function(m) New With {.name = m.Groups(2).Value, .amount = m.Groups(3).Value, .phone = m.Groups(4).Value})
            Send("frmWhatsappView " & JsonSerializer.Serialize(New With {.action = "sendMessages", data}))
            ' Where chromium does start, the form first asks for the WhatsApp Web login.
            Do
                summary = AnswerMessageBox()
            Loop Until summary.StartsWith("ملخص الإرسال: ")
        Finally
            For Each v In saved
                Environment.SetEnvironmentVariable(v.Key, v.Value)
            Next
        End Try
        Assert.Equal("ملخص الإرسال: ✅ تم إرسال الرسائل." & vbCrLf &
                     "❌ الأرقام غير الصالحة (يجب أن تبدأ بـ 07 وطولها 11):" & vbCrLf & "(0770) 1234567" & vbCrLf &
                     "⚠ الأرقام التي لم يتم الإرسال لها (قد لا يوجد واتساب أو فشل الإرسال):" & vbCrLf &
                     String.Join(vbCrLf, "07701234567", "07712345678", "07801234567"), summary)
    End Sub
End Class
