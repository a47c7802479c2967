Imports System.Reflection
Imports System.Security.Cryptography
Imports Microsoft.Data.Sqlite
Imports Microsoft.Win32

''' <summary>
''' End-to-end tests that start the program, drive its login and dashboard pages by sending the
''' messages those pages would post, and read back the page and script lines the forms print; later
''' facts check TrialManager and PasswordSecurity directly. Forms are touched only inside OnUi so
''' every control access runs on the program's UI thread.
''' </summary>
Public Class LoginDashboardTests
    Inherits ProgramTest

    ''' <summary>
    ''' Registry path under HKEY_CURRENT_USER holding the registry copy of the trial record; tests
    ''' open, delete or overwrite it (values TS and LA) to damage or inspect that copy.
    ''' </summary>
    Private Const TrialKey As String = "Software\Welbedor\Pro\Secure"
    ''' <summary>
    ''' The program's own default settings object, so values set here are what the program reads at
    ''' StartProgram; every test that sets the remembered login clears it again in Finally so later
    ''' tests start with nothing remembered.
    ''' </summary>
    Private ReadOnly Settings As Global.Welbedor.My.MySettings = Global.Welbedor.My.MySettings.Default

    ' ---- helpers of this group ----

    ''' <summary>From the login page through the free trial to the dashboard's page, as a new user goes.</summary>
    Private Function OpenDashboard() As frmDashboard
        StartProgram()
        WaitForLine("[frmLogin] page: ")
        ' The argument is a quoted JSON string whose content is {"action":"trial"}, the same text
        ' the trial button posts, so the page's message arrives as a string holding JSON.
        Send("""{\""action\"":\""trial\""}""")
        Dim dashboard = OpenForm(Of frmDashboard)()
        ' Waiting for the dashboard's first page gives callers a known starting count for Pages
        ' and for the dashboard's script lines.
        WaitForLine("[frmDashboard] page: ")
        Return dashboard
    End Function

    ''' <summary>A text as the program puts it into a script (JSON, non-ASCII escaped).</summary>
    Private Shared Function Js(text As String) As String
        Return System.Text.Json.JsonSerializer.Serialize(text)
    End Function

    Private Function Pages(name As String) As Integer
        ' Counts every page line the form has printed in this run; each is one load, so the count
        ' rising by exactly one means the form reloaded its page once.
        Return Printed().Count(Function(l) l.StartsWith("[" & name & "] page: "))
    End Function

    ''' <summary>The form's last page, entities decoded (Mono's HtmlEncode writes every non-ASCII letter as one).</summary>
    Private Function PageHtml(name As String) As String
        Dim line = WaitForLine("[" & name & "] page: ")
        ' The path to the saved page is the text after the line's last space, so a path containing
        ' a space would be cut short here.
        Return Net.WebUtility.HtmlDecode(File.ReadAllText(line.Substring(line.LastIndexOf(" "c) + 1)))
    End Function

    ''' <summary>TrialManager's own writer, for a record as it would stand after the given times.</summary>
    Private Shared Sub WriteTrial(started As DateTime, lastUsed As DateTime)
        ' Calls the private static SaveRecord through reflection with the two times as tick
        ' counts, so the record has the program's own format; tests pass UTC times. If that method
        ' is renamed, GetMethod returns Nothing and the Invoke call throws.
        GetType(TrialManager).GetMethod("SaveRecord", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, {started.Ticks, lastUsed.Ticks})
    End Sub

    Private ReadOnly Property TrialBackup As String
        Get
            ' The file copy of the trial record under the test home folder; tests delete it or
            ' overwrite it with "x" to damage only this copy.
            Return Path.Combine(Home, "config", "WelbedorProLicense", "trial.dat")
        End Get
    End Property

    ''' <summary>Mono's InputBox is a Form titled with the caption: types the answer and clicks OK.</summary>
    Private Sub AnswerInputBox(title As String, answer As String)
        Dim box As Form = Nothing
        WaitFor(Function()
                    ' The lambda assigns the found form to box so the code below can use it once
                    ' WaitFor stops polling; only a visible form with exactly this title counts.
                    box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = title AndAlso f.Visible)
                    Return box IsNot Nothing
                End Function, "the input box")
        OnUi(Sub()
                 ' Single throws unless the box holds exactly one TextBox, and First throws if no
                 ' button reads OK, so a changed dialog layout fails here rather than hanging.
                 box.Controls.OfType(Of TextBox)().Single().Text = answer
                 box.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
             End Sub)
    End Sub

    ''' <summary>
    ''' Under the test host there is no entry assembly, so Mono's Application.Restart throws
    ''' NotSupportedException before it closes or starts anything: the call shows in the failure.
    ''' </summary>
    Private Shared Function CalledRestart(failure As Exception) As Boolean
        ' Exception.ToString includes inner exceptions and their stack traces, so a Restart call
        ' wrapped in a TargetInvocationException or an AggregateException is still found.
        Return failure IsNot Nothing AndAlso failure.ToString().Contains("System.Windows.Forms.Application.Restart")
    End Function

    ''' <summary>Takes the failure an Async Sub hands to the synchronization context.</summary>
    Private Class Failures
        Inherits SynchronizationContext
        ''' <summary>
        ''' Holds only the most recent exception; a later failing callback overwrites an earlier
        ''' one.
        ''' </summary>
        Public Failure As Exception
        ''' <summary>
        ''' Runs the posted callback inline on the calling thread and keeps its exception instead of
        ''' letting it escape, so a test can inspect what an Async Sub raised after its first await.
        ''' </summary>
        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            Try
                d(state)
            Catch ex As Exception
                Failure = ex
            End Try
        End Sub
    End Class

    ' ---- J3 free trial ----

    <Fact>
    Public Sub J3_Free_trial_opens_the_dashboard_without_waiting_for_the_heartbeat()
        StartProgram()
        Dim login = OpenForm(Of login_email)()
        WaitForLine("[frmLogin] page: ")
        ' The stopwatch starts just before the send, so both time limits below measure from the
        ' click on the trial button.
        Dim clock = Diagnostics.Stopwatch.StartNew()
        Dim sent = Send("""{\""action\"":\""trial\""}""")
        ' The heartbeat to the sign-in server is on its way: the page's thread still answers.
        OnUi(Function() True)
        Assert.True(clock.Elapsed.TotalSeconds < 1)
        Dim dashboard = OpenForm(Of frmDashboard)()
        Assert.True(clock.Elapsed.TotalSeconds < 10)
        ' Waits for the Send call itself to finish before checking that the login form is hidden.
        sent.Wait()
        Assert.False(OnUi(Function() login.Visible))
        Assert.Equal(TrialManager.TrialStatus.Valid, TrialManager.CheckTrialStatus())
        Assert.Equal("Trial", UserSession.CurrentUserRole)
        Assert.Equal(TrialManager.TrialEndsAt(), UserSession.CurrentUserEndDate)
        ' The end date must lie within the minute before seven days from now; for a check made at
        ' 12:00, anything from 11:59 to 12:00 seven days later passes.
        Assert.InRange(UserSession.CurrentUserEndDate.Value, DateTime.Now.AddDays(7).AddMinutes(-1), DateTime.Now.AddDays(7))
        WaitForLine("[frmDashboard] page: ")
    End Sub

    <Fact>
    Public Sub J3_An_expired_or_tampered_trial_shows_the_error_and_stays_on_the_login_page()
        ' Started eight days ago and last used yesterday: past the seven-day period, so the trial
        ' is refused as expired.
        WriteTrial(DateTime.UtcNow.AddDays(-8), DateTime.UtcNow.AddDays(-1))
        StartProgram()
        Dim login = OpenForm(Of login_email)()
        WaitForLine("[frmLogin] page: ")
        Send("""{\""action\"":\""trial\""}""").Wait()
        ' Js is needed because the script line carries the message with its Arabic letters
        ' escaped.
        Assert.Contains("showError(" & Js("عذراً، لقد انتهت الفترة التجريبية المجانية.") & ");", WaitForLine("[frmLogin] script: showError("))

        ' The clock turned back behind the last use.
        WriteTrial(DateTime.UtcNow.AddDays(-1), DateTime.UtcNow.AddHours(1))
        ' Started yesterday but last used an hour ahead of now, beyond the five-minute tolerance
        ' checked in the rules tests, so the record counts as tampered.
        Send("""{\""action\"":\""trial\""}""").Wait()
        ' Waiting for a second showError line and then taking the last one keeps the first
        ' refusal's message from satisfying the next assertion.
        WaitFor(Function() Printed().Count(Function(l) l.StartsWith("[frmLogin] script: showError(")) = 2, "the second refusal")
        Assert.Contains(Js("لا يمكن بدء الفترة التجريبية (تلاعب في الوقت أو البيانات)."), Printed().Last(Function(l) l.StartsWith("[frmLogin] script: showError(")))
        Assert.True(OnUi(Function() login.Visible))
        ' No dashboard page was printed at all, so neither refusal opened the dashboard even
        ' briefly.
        Assert.Equal(0, Pages("frmDashboard"))
        OnUi(Sub() login.Close())
    End Sub

    ' ---- J4, J5 e-mail login and remember me ----

    <Fact>
    Public Sub J4_Email_login_with_no_sign_in_server_ends_in_the_pages_refusal()
        StartProgram()
        Dim login = OpenForm(Of login_email)()
        WaitForLine("[frmLogin] page: ")
        ' The login message asks for remember me; with no sign-in server reachable the program
        ' must still leave the remembered settings untouched.
        Send("""{\""action\"":\""login\"",\""email\"":\""user@example.com\"",\""password\"":\""secret\"",\""rememberMe\"":true}""").Wait()
        Assert.Contains(Js("تعذر الاتصال بخادم التفعيل. تأكد من الإنترنت وحاول مرة ثانية."), WaitForLine("[frmLogin] script: showError("))
        Assert.True(OnUi(Function() login.Visible))
        Assert.Equal(0, Pages("frmDashboard"))
        ' Nothing is remembered from a login that did not succeed.
        Assert.False(Settings.RememberMe)
        Assert.Equal("", Settings.SavedEmail)
        OnUi(Sub() login.Close())
    End Sub

    <Fact>
    Public Sub J5_Remembered_email_and_protected_password_are_filled_into_the_page()
        ' As a successful login with remember me leaves them.
        Settings.RememberMe = True
        Settings.SavedEmail = "user@example.com"
        ' Protect stores the password in the same protected form the program reads back when it
        ' fills the page.
        Settings.SavedPassword = PasswordSecurity.Protect("سر123")
        Try
            StartProgram()
            Dim login = OpenForm(Of login_email)()
            ' The first script the login page prints is the one that fills the form fields from
            ' the remembered settings.
            Dim script = WaitForLine("[frmLogin] script: ")
            Assert.Contains("document.getElementById('email').value = ""user@example.com"";", script)
            ' The password reaches the script decrypted and serialized with escapes, so the
            ' expected text is built with Js rather than written out.
            Assert.Contains("document.getElementById('password').value = " & Js("سر123") & ";", script)
            Assert.Contains("document.getElementById('rememberMe').checked = true;", script)
            OnUi(Sub() login.Close())
        Finally
            ' Clearing the remembered login in Finally keeps a failed assertion from leaving it
            ' set for the next test.
            Settings.RememberMe = False
            Settings.SavedEmail = ""
            Settings.SavedPassword = ""
        End Try
    End Sub

    <Fact>
    Public Sub A_password_remembered_in_plain_text_is_protected_on_the_next_start()
        Settings.RememberMe = True
        Settings.SavedEmail = "user@example.com"
        ' A password saved as plain text, as older settings may hold it.
        Settings.SavedPassword = "plain"
        Try
            StartProgram()
            Dim login = OpenForm(Of login_email)()
            ' The plain value is still filled into the page unchanged on this start.
            Assert.Contains("value = ""plain"";", WaitForLine("[frmLogin] script: "))
            ' During the same start the program rewrote the setting in protected form, and
            ' Unprotect gives back the original text.
            Assert.True(PasswordSecurity.IsProtected(Settings.SavedPassword))
            Assert.Equal("plain", PasswordSecurity.Unprotect(Settings.SavedPassword))
            OnUi(Sub() login.Close())
        Finally
            Settings.RememberMe = False
            Settings.SavedEmail = ""
            Settings.SavedPassword = ""
        End Try
    End Sub

    ' ---- J6 statistics page ----

    <Fact>
    Public Sub J6_Dashboard_shows_totals_last_activities_late_and_todays_installments()
        StartProgram()
        Dim login = OpenForm(Of login_email)()
        WaitForLine("[frmLogin] page: ")
        ' Dates in the yyyy-MM-dd form the forms write, relative to today: d(-3) is three days
        ' ago, d(0) is today.
        Dim d = Function(days As Integer) DateTime.Today.AddDays(days).ToString("yyyy-MM-dd")
        ' Rows as the item form, the loan form and a payment write them.
        Sql($"INSERT INTO add_item (materialName, quantity, purchasePrice, salePrice, supplier) VALUES ('ثلاجة', 3, 900, 1200, 'المورد الأول');
              INSERT INTO Customers (Name) VALUES ('أحمد'), ('علي');
              INSERT INTO Guarantors (Name) VALUES ('حسن');
              INSERT INTO Loans (CustomerID, GuarantorID, PurchaseDate, TotalAmount, ReceivedAmount, RemainingAmount) VALUES (1, 1, '{d(-40)}', 900, 300, 600);
              INSERT INTO Loans (CustomerID, GuarantorID, PurchaseDate, TotalAmount, ReceivedAmount, RemainingAmount) VALUES (2, NULL, '{d(0)}', 2500.5, 0, 2500.5);
              INSERT INTO Installments (LoanID, Amount, DueDate, Status, PaidAmount, PaymentDate) VALUES (1, 300, '{d(-33)}', 'مدفوع', 300, '{d(-33)}');
              INSERT INTO Installments (LoanID, Amount, DueDate, Status, PaidAmount) VALUES (1, 300, '{d(-3)}', 'غير مدفوع', 0);
              INSERT INTO Installments (LoanID, Amount, DueDate, Status, PaidAmount) VALUES (1, 300, '{d(0)}', 'جزئي', 100);
              INSERT INTO Installments (LoanID, Amount, DueDate, Status, PaidAmount) VALUES (2, 500, '{d(0)}', 'غير مدفوع', 0);
              INSERT INTO PaymentHistory (LoanID, InstallmentID, Amount, PaymentDate) VALUES (1, 1, 300, '{d(-33)} 10:00:00');")
        ' The rows are inserted before the trial message so the dashboard's first page already
        ' reflects them.
        Send("""{\""action\"":\""trial\""}""")
        OpenForm(Of frmDashboard)()
        Dim page = PageHtml("frmDashboard")
        ' The page shows dates with slashes, so expected dates are built in yyyy/MM/dd form.
        Dim slash = Function(days As Integer) DateTime.Today.AddDays(days).ToString("yyyy/MM/dd")

        Assert.Contains("إجمالي الاقساط</div><div class='stat-value'>2</div>", page)
        ' 400 is the sum of PaidAmount over the installments: 300 + 0 + 100 + 0.
        Assert.Contains("تسديد قسط</div><div class='stat-value'>400 د.ع</div>", page)
        ' Two installments fall due today, one on each loan, whatever their status.
        Assert.Contains("المستحق اليوم</div><div class='stat-value'>2</div>", page)
        ' The new-loan activity shows the second loan's 2500.5 formatted with a thousands
        ' separator and two decimals, 2,500.50.
        Assert.Contains($"💰</div>{Environment.NewLine}  <div class='activity-text'>قسط جديد - علي | 2,500.50 د.ع - {slash(0)}</div>", page)
        Assert.Contains($"💸</div>{Environment.NewLine}  <div class='activity-text'>دفعة قسط - أحمد | 300.00 د.ع - {slash(-33)}</div>", page)
        Assert.Contains($"📦</div>{Environment.NewLine}  <div class='activity-text'>إضافة مادة - ثلاجة | 1,200.00 د.ع - المورد: المورد الأول</div>", page)
        ' The late section is the text between the two headings, so it relies on the late heading
        ' coming before today's heading.
        Dim late = page.Substring(page.IndexOf("الدفعات المتأخرة"), page.IndexOf("استحقاقات اليوم") - page.IndexOf("الدفعات المتأخرة"))
        Assert.Contains("<strong>الزبون:</strong> أحمد</div>", late)
        Assert.Contains("<strong>الكفيل:</strong> حسن</div>", late)
        Assert.Contains("<strong>المبلغ:</strong> 300 د.ع</div>", late)
        ' The installment due d(-3) is still unpaid, so it is three days late; the one due d(-33)
        ' is paid and is not listed.
        Assert.Contains("<strong>التأخير:</strong> 3 يوم</div>", late)
        ' Exactly one late entry, which shows that the paid installment does not count as late.
        Assert.Single(Text.RegularExpressions.Regex.Matches(late, "⏰"))
        Dim today = page.Substring(page.IndexOf("استحقاقات اليوم"))
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(today, "📅").Count)
        ' Ahmed's partial installment shows what is left: 300 due minus 100 paid is 200.
        Assert.Contains("<strong>الزبون:</strong> أحمد</div>" & Environment.NewLine & "    <div><strong>الكفيل:</strong> حسن</div>" & Environment.NewLine & "    <div><strong>المبلغ:</strong> 200 د.ع</div>", today)
        ' Ali's loan has a NULL GuarantorID, so the guarantor field is empty.
        Assert.Contains("<strong>الزبون:</strong> علي</div>" & Environment.NewLine & "    <div><strong>الكفيل:</strong> </div>" & Environment.NewLine & "    <div><strong>المبلغ:</strong> 500 د.ع</div>", today)
    End Sub

    ' ---- J7, J8 navigation ----

    <Fact>
    Public Sub J7_Each_sidebar_id_opens_its_form_closing_the_previous_and_reloading_the_page()
        OpenDashboard()
        ' A loan as the loan form writes it, for "print-loan" to open.
        Dim today = DateTime.Today.ToString("yyyy-MM-dd")
        ' Loan and installment number 1 exist so that the print-loan input box can be answered
        ' with "1" and open the loan form.
        Sql($"INSERT INTO Customers (Name, Phone) VALUES ('أحمد', '07701234567');
              INSERT INTO Loans (CustomerID, PurchaseDate, DueDate, EndDate, TotalAmount, ReceivedAmount, RemainingAmount) VALUES (1, '{today}', '{today}', '{today}', 900, 0, 900);
              INSERT INTO Installments (LoanID, Amount, DueDate, Status, PaidAmount) VALUES (1, 900, '{today}', 'غير مدفوع', 0);")
        Dim ids = {"accounts-guide", "add-item", "materials", "backup", "add-loan", "payments", "print-loan", "sale-entry", "print-sale", "reports", "settings", "unpaid-loans", "overdue-loans", "whatsapp", "user-register"}
        ' Parallel to ids, index for index; add-loan and print-loan both open a frmLoanEntry.
        Dim forms = {GetType(Accounts_Guide), GetType(frm_add_item), GetType(frm_materials), GetType(frmBackupManager), GetType(frmLoanEntry), GetType(frmPayment), GetType(frmLoanEntry), GetType(frmSaleEntry), GetType(frmSalesView), GetType(frmReports), GetType(frmSettings), GetType(frmUnpaidLoans), GetType(frmOverdueLoans), GetType(frmWhatsappView), GetType(frmUserRegister)}
        Dim previous As Form = Nothing
        For i = 0 To ids.Length - 1
            Dim reloads = Pages("frmDashboard")
            ' A snapshot of the open forms, so a new instance can be told apart from one opened
            ' earlier, even of the same type.
            Dim before = OnUi(Function() Application.OpenForms.Cast(Of Form)().ToList())
            Send("frmDashboard """ & ids(i) & """")
            ' Print-loan first asks for an installment number in an input box before it opens
            ' anything.
            If ids(i) = "print-loan" Then AnswerInputBox("تعديل فاتورة قسط", "1")
            Dim child As Form = Nothing, box As Form = Nothing
            WaitFor(Function()
                        child = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.GetType() Is forms(i) AndAlso f.Visible AndAlso Not before.Contains(f))
                        box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible)
                        ' Stops waiting on either the expected form or a message box, so an error
                        ' shown by a form fails the test at once instead of timing out.
                        Return child IsNot Nothing OrElse box IsNot Nothing
                    End Function, ids(i))
            ' The message box text becomes the failure message for that sidebar id.
            If box IsNot Nothing Then Assert.Fail(ids(i) & ": " & AnswerMessageBox())
            ' From the second id on, opening a form must have disposed the previous child and
            ' reloaded the dashboard exactly once.
            If previous IsNot Nothing Then
                Assert.True(OnUi(Function() previous.IsDisposed), ids(i) & " closes the previous form")
                WaitFor(Function() Pages("frmDashboard") = reloads + 1, ids(i) & ": the dashboard reloaded")
            End If
            previous = child
        Next
        OnUi(Sub() previous.Close())
        ' One page from OpenDashboard, fourteen reloads as each later form replaced its previous
        ' one, and one after closing the last: 1 + 14 + 1 = 16 = ids.Length + 1.
        WaitFor(Function() Pages("frmDashboard") = ids.Length + 1, "the reload after the last form")
    End Sub

    <Fact>
    Public Sub J8_Print_loan_with_a_blank_non_numeric_or_unknown_id_opens_nothing()
        OpenDashboard()
        ' An open child form lets the test see that print-loan closes it even when nothing is
        ' opened afterwards.
        Send("frmDashboard ""add-item""").Wait()
        Dim items = OpenForm(Of frm_add_item)()

        Dim sent = Send("frmDashboard ""print-loan""")
        AnswerInputBox("تعديل فاتورة قسط", "")
        sent.Wait()
        ' A blank answer opens nothing and shows no message, yet the add-item form is already
        ' disposed.
        Assert.True(OnUi(Function() items.IsDisposed))

        sent = Send("frmDashboard ""print-loan""")
        AnswerInputBox("تعديل فاتورة قسط", "abc")
        ' A non-numeric answer is reported in a message box.
        Assert.Equal("خطأ في الإدخال: معرف القسط يجب أن يكون رقماً صحيحاً", AnswerMessageBox())
        sent.Wait()

        sent = Send("frmDashboard ""print-loan""")
        AnswerInputBox("تعديل فاتورة قسط", "7")
        ' No Installments rows exist in this test, so any number, such as 7, is reported as
        ' unknown.
        Assert.Equal("تحذير: لا يوجد قسط بهذا الرقم.", AnswerMessageBox())
        sent.Wait()
        Assert.Empty(Application.OpenForms.OfType(Of frmLoanEntry)())
    End Sub

    ' ---- J9, J10 subscription, logout, heartbeat ----

    <Fact>
    Public Sub J9_Badge_and_login_button_come_back_after_a_child_closes_and_logout_clears_and_restarts()
        Dim dashboard = OpenDashboard()
        ' Re-reads the printed lines on each call, so counts and indexes reflect everything
        ' printed up to that moment.
        Dim scripts = Function() Printed().Where(Function(l) l.StartsWith("[frmDashboard] script: ")).ToList()
        WaitFor(Function() scripts().Count = 2, "the button and the badge")
        ' Index 0 is the login button script and index 1 the subscription badge; for the trial the
        ' button posts login_req and the badge is green for seven days left.
        Assert.Contains("postMessage('login_req')", scripts()(0))
        Assert.Contains("تسجيل الدخول", scripts()(0))
        Assert.Contains("باقي 7 أيام", scripts()(1))
        Assert.Contains("background: #10b981", scripts()(1))

        ' A user signed in by e-mail with two days left and a remembered login.
        UserSession.CurrentUserRole = "user"
        ' 1.5 days left shows as two days on the badge, in red.
        UserSession.CurrentUserEndDate = DateTime.Now.AddDays(1.5)
        Settings.RememberMe = True
        Settings.SavedEmail = "user@example.com"
        Settings.SavedPassword = PasswordSecurity.Protect("secret")
        Try
            Send("frmDashboard ""materials""").Wait()
            Dim materials = OpenForm(Of frm_materials)()
            OnUi(Sub() materials.Close())
            ' Closing the child makes the dashboard print three more scripts; index 2 is not
            ' checked, index 3 is the logout button and index 4 the badge.
            WaitFor(Function() scripts().Count = 5, "the button and the badge again")
            Assert.Contains("postMessage('logout')", scripts()(3))
            Assert.Contains("تسجيل الخروج", scripts()(3))
            Assert.Contains("باقي يومان", scripts()(4))
            Assert.Contains("background: #ef4444", scripts()(4))

            ' Logout ends in Application.Restart, which throws under the test host; the exception
            ' comes out of the Send task's Wait, so it is caught and inspected rather than failing
            ' the test.
            Dim logout = Assert.ThrowsAny(Of Exception)(Sub() Send("frmDashboard ""logout""").Wait())
            Assert.True(CalledRestart(logout))
            ' The remembered login was cleared before the restart was attempted.
            Assert.False(Settings.RememberMe)
            Assert.Equal("", Settings.SavedEmail)
            Assert.Equal("", Settings.SavedPassword)
        Finally
            Settings.RememberMe = False
            Settings.SavedEmail = ""
            Settings.SavedPassword = ""
        End Try
    End Sub

    <Fact>
    Public Sub J10_Heartbeat_timer_runs_every_5_minutes_and_an_ended_trial_ends_the_session()
        Dim dashboard = OpenDashboard()
        ' Both the timer field and the tick handler are private, so they are reached through
        ' reflection by name.
        Dim timer = CType(GetType(frmDashboard).GetField("_heartbeatTimer", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(dashboard), Windows.Forms.Timer)
        Dim tick = GetType(frmDashboard).GetMethod("heartbeatTimer_Tick", BindingFlags.Instance Or BindingFlags.NonPublic)
        WaitFor(Function() timer.Enabled, "the heartbeat timer")
        ' 300000 ms is five minutes.
        Assert.Equal(300000, timer.Interval)

        ' A tick while the trial holds sends the heartbeat and keeps the session.
        OnUi(Sub() tick.Invoke(dashboard, {timer, EventArgs.Empty}))
        ' The timer is still running and the dashboard still visible, so a tick while the trial
        ' holds does not end the session.
        Assert.True(OnUi(Function() timer.Enabled AndAlso dashboard.Visible))

        ' The trial's period has run out since the start.
        WriteTrial(DateTime.UtcNow.AddDays(-8), DateTime.UtcNow)
        Dim failures As New Failures()
        ' The tick runs on the UI thread from a separate task, leaving the test thread free to
        ' answer the message box the tick shows.
        Dim ticked = Task.Run(Sub() OnUi(Sub()
                                             Dim previous = SynchronizationContext.Current
                                             ' The tick handler is an Async Sub, so the exception
                                             ' it raises after its first await is posted to the
                                             ' current context; installing Failures captures it,
                                             ' and Finally restores the previous context.
                                             SynchronizationContext.SetSynchronizationContext(failures)
                                             Try
                                                 tick.Invoke(dashboard, {timer, EventArgs.Empty})
                                             Finally
                                                 SynchronizationContext.SetSynchronizationContext(previous)
                                             End Try
                                         End Sub))
        Assert.Equal("نهاية الفترة التجريبية: انتهت الفترة التجريبية (أسبوع).", AnswerMessageBox())
        ticked.Wait()
        ' Ending the session went as far as Application.Restart, whose exception Failures
        ' recorded.
        Assert.True(CalledRestart(failures.Failure))
        ' The tick stopped the heartbeat timer before restarting.
        Assert.False(OnUi(Function() timer.Enabled))
    End Sub

    ' ---- J11 backup and upload on exit ----

    <Fact>
    Public Sub J11_Exit_with_a_Telegram_chat_id_backs_up_the_database_and_the_upload_error_ends_it()
        Dim dashboard = OpenDashboard()
        Send("frmDashboard ""settings""").Wait()
        OpenForm(Of frmSettings)()
        WaitForLine("[frmSettings] page: ")
        ' The Telegram ID is saved with spaces around it; the saved value is read back unchanged
        ' from the backup below.
        Dim save = Send("frmSettings {""action"":""save"",""StoreName"":""متجر"",""Address"":"""",""Phone1"":"""",""Phone2"":"""",""FacebookPage"":"""",""TelegramID"":"" 12345 "",""Notes"":"""",""LogoPath"":""""}")
        ' Saving shows a message box that has to be dismissed before the save's Send completes.
        AnswerMessageBox()
        save.Wait()
        Dim folder = "C:\backup"
        ' Files already present are noted so the backup made here is found by difference.
        Dim before = If(Directory.Exists(folder), Directory.GetFiles(folder), New String() {})

        ' The routine the dashboard's closing awaits before it ends the program.
        Dim backup = GetType(frmDashboard).GetMethod("BackupAndSendToTelegram", BindingFlags.Instance Or BindingFlags.NonPublic)
        ' The routine is an Async Function, so Invoke returns its Task; it is started on the UI
        ' thread, and the test thread answers the message box it raises.
        Dim done As Task = OnUi(Function() CType(backup.Invoke(dashboard, Nothing), Task))
        ' The upload step fails and reports it in a message box, after the backup file has been
        ' written.
        Assert.StartsWith("إشعار: خطأ أثناء النسخ الاحتياطي (الإغلاق): ", AnswerMessageBox())
        done.Wait()
        Dim made = Directory.GetFiles(folder).Except(before).Single()
        Try
            ' The file name ends in an eight-digit date and six-digit time before .bak.
            Assert.Matches("Welbedor_pro_\d{8}_\d{6}\.bak$", made)
            ' Pooling=False lets the file handle close when the connection is disposed, so the
            ' File.Delete in Finally can succeed; ReadOnly keeps the check from changing the
            ' backup.
            Using db As New SqliteConnection("Data Source=" & made & ";Pooling=False;Mode=ReadOnly")
                db.Open()
                Using cmd As New SqliteCommand("SELECT TelegramID FROM StoreSettings", db)
                    ' The backup holds the setting saved above with its spaces, so it was taken
                    ' after the save.
                    Assert.Equal(" 12345 ", cmd.ExecuteScalar())
                End Using
            End Using
        Finally
            File.Delete(made)
        End Try
    End Sub

    ' ---- rules: TrialManager ----

    <Fact>
    Public Sub Trial_starts_once_and_is_valid_until_seven_days_have_passed()
        ' On a fresh run no record exists, so the status is NotStarted and there is no end date.
        Assert.Equal(TrialManager.TrialStatus.NotStarted, TrialManager.CheckTrialStatus())
        Assert.Null(TrialManager.TrialEndsAt())
        Assert.True(TrialManager.StartTrial())
        Assert.Equal(TrialManager.TrialStatus.Valid, TrialManager.CheckTrialStatus())
        ' A second start is refused once a record exists.
        Assert.False(TrialManager.StartTrial())

        ' Started seven days ago less a minute: still valid. A minute past seven days, the next
        ' record is expired, so the boundary lies at exactly seven days.
        WriteTrial(DateTime.UtcNow.AddDays(-7).AddMinutes(1), DateTime.UtcNow)
        Assert.Equal(TrialManager.TrialStatus.Valid, TrialManager.CheckTrialStatus())
        WriteTrial(DateTime.UtcNow.AddDays(-7).AddMinutes(-1), DateTime.UtcNow)
        Assert.Equal(TrialManager.TrialStatus.Expired, TrialManager.CheckTrialStatus())
        ' Once expired it cannot be started again.
        Assert.False(TrialManager.StartTrial())
        Assert.Equal(TrialManager.TrialStatus.Expired, TrialManager.CheckTrialStatus())
    End Sub

    <Fact>
    Public Sub Trial_with_the_clock_turned_back_is_tampered_beyond_five_minutes()
        ' The last use lies four minutes in the future, within the five-minute tolerance, so the
        ' check still passes.
        Dim lastUsed = DateTime.UtcNow.AddMinutes(4)
        WriteTrial(DateTime.UtcNow.AddDays(-1), lastUsed)
        Assert.Equal(TrialManager.TrialStatus.Valid, TrialManager.CheckTrialStatus())
        ' The last use does not move back with the clock.
        Using key = Registry.CurrentUser.OpenSubKey(TrialKey)
            ' The stored LA still holds the future time, so the check did not overwrite it with an
            ' earlier one.
            Assert.Equal(lastUsed.Ticks, CLng(key.GetValue("LA")))
        End Using

        ' Six minutes ahead exceeds the tolerance: tampered.
        WriteTrial(DateTime.UtcNow.AddDays(-1), DateTime.UtcNow.AddMinutes(6))
        Assert.Equal(TrialManager.TrialStatus.Tampered, TrialManager.CheckTrialStatus())
    End Sub

    <Fact>
    Public Sub Trial_copies_one_damaged_or_removed_is_restored_both_damaged_is_tampered()
        Assert.True(TrialManager.StartTrial())

        ' The backup removed: the registry's copy holds and writes it back.
        File.Delete(TrialBackup)
        ' StartTrial returns False because the registry copy still holds a running trial.
        Assert.False(TrialManager.StartTrial())
        Assert.Equal(TrialManager.TrialStatus.Valid, TrialManager.CheckTrialStatus())
        Assert.True(File.Exists(TrialBackup))

        ' The registry's copy removed: the backup holds and writes it back.
        Registry.CurrentUser.DeleteSubKeyTree(TrialKey)
        Assert.False(TrialManager.StartTrial())
        Assert.Equal(TrialManager.TrialStatus.Valid, TrialManager.CheckTrialStatus())
        Assert.NotNull(Registry.CurrentUser.OpenSubKey(TrialKey))

        ' The backup damaged: the registry's copy holds and writes it back.
        File.WriteAllText(TrialBackup, "x")
        Assert.Equal(TrialManager.TrialStatus.Valid, TrialManager.CheckTrialStatus())
        ' The damaged backup was overwritten with a readable record.
        Assert.NotEqual("x", File.ReadAllText(TrialBackup))

        ' Both copies damaged: tampered, and no new period can begin.
        Using key = Registry.CurrentUser.CreateSubKey(TrialKey)
            ' A bare TS value written outside SaveRecord leaves the registry copy unreadable as a
            ' record, and the file copy is damaged too.
            key.SetValue("TS", DateTime.UtcNow.Ticks)
        End Using
        File.WriteAllText(TrialBackup, "x")
        Assert.Equal(TrialManager.TrialStatus.Tampered, TrialManager.CheckTrialStatus())
        Assert.False(TrialManager.StartTrial())
        ' A tampered record gives no end date.
        Assert.Null(TrialManager.TrialEndsAt())
    End Sub

    ' ---- rules: PasswordSecurity ----

    <Fact>
    Public Sub Passwords_are_hashed_with_salt_and_verified_plain_ones_exactly()
        Dim first = PasswordSecurity.Hash("كلمة سر")
        Dim second = PasswordSecurity.Hash("كلمة سر")
        Assert.True(PasswordSecurity.IsHashed(first))
        ' Two hashes of the same password differ, so each uses its own salt, yet both verify.
        Assert.NotEqual(first, second)
        Assert.True(PasswordSecurity.Verify("كلمة سر", first))
        Assert.True(PasswordSecurity.Verify("كلمة سر", second))
        ' A trailing space makes verification fail: the match is exact.
        Assert.False(PasswordSecurity.Verify("كلمة سر ", first))

        ' A hash made with fewer iterations still verifies with its own count.
        Dim salt = New Byte(15) {}
        Using derive As New Rfc2898DeriveBytes("old", salt, 1000, HashAlgorithmName.SHA256)
            ' The stored form is pbkdf2$iterations$salt$hash in Base64; Verify takes the iteration
            ' count, 1000 here, from the string itself.
            Dim old = "pbkdf2$1000$" & Convert.ToBase64String(salt) & "$" & Convert.ToBase64String(derive.GetBytes(32))
            Assert.True(PasswordSecurity.Verify("old", old))
            Assert.False(PasswordSecurity.Verify("Old", old))
        End Using

        ' Passwords from before hashing compare exactly.
        Assert.False(PasswordSecurity.IsHashed("secret"))
        ' Three $-separated parts are not a hash, so such a value would be compared as plain text.
        Assert.False(PasswordSecurity.IsHashed("pbkdf2$only$three"))
        Assert.True(PasswordSecurity.Verify("secret", "secret"))
        ' Plain stored passwords compare case-sensitively.
        Assert.False(PasswordSecurity.Verify("Secret", "secret"))
    End Sub

    <Fact>
    Public Sub Secrets_are_protected_and_unprotected_and_anything_else_passes_through()
        Dim stored = PasswordSecurity.Protect("سر 123")
        Assert.True(PasswordSecurity.IsProtected(stored))
        ' The protected text does not contain the original letters.
        Assert.DoesNotContain("سر", stored)
        Assert.Equal("سر 123", PasswordSecurity.Unprotect(stored))

        Assert.False(PasswordSecurity.IsProtected("plain"))
        Assert.Equal("plain", PasswordSecurity.Unprotect("plain"))
        ' Nothing and damaged values come back as an empty string instead of throwing.
        Assert.Equal("", PasswordSecurity.Unprotect(Nothing))
        ' Damaged: not Base64, or Base64 that does not decrypt.
        Assert.Equal("", PasswordSecurity.Unprotect("dpapi:%%%"))
        Assert.Equal("", PasswordSecurity.Unprotect("dpapi:" & Convert.ToBase64String(New Byte(40) {})))
    End Sub
End Class
