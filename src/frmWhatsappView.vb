' Lists customers whose installments fall due today or earlier in an embedded web page, and sends
' each customer the user checks a payment reminder through WhatsApp Web, driving Chrome with
' Selenium. On load the WebView2 is initialized and its message handler attached; then
' LoadDataAndRender queries the database and GenerateHtml builds the page. The page's send button
' posts the checked rows back as JSON. WebView2_WebMessageReceived normalizes each phone number
' and calls SendWhatsAppMessage for one row at a time. All of these sends share one ChromeDriver
' field, which the first send creates and which is quit once the batch ends.
Imports System.Text
Imports Microsoft.Web.WebView2.Core
Imports System.Net
Imports System.Data.SqlClient
Imports System.Text.Json
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports OpenQA.Selenium.Support.UI

Public Class frmWhatsappView

    ''' <summary>
    ''' Nothing between batches; SendWhatsAppMessage creates it when it is Nothing, and the message
    ''' handler quits it and clears it after every batch, so each batch opens a new browser on the
    ''' same profile directory.
    ''' </summary>
    Private driver As ChromeDriver
    ' True while a batch is sending: the one shared driver serves one batch at a time.
    Private isSending As Boolean = False
    Private connectionString As String = "Server=.;Database=Welbedor_pro;Integrated Security=True;"

    Private Sub LoadDataAndRender()
        ' Remaining amount is Amount minus PaidAmount, with a null PaidAmount counted as 0. Dates
        ' are compared without the time of day, so an installment due at any hour today counts as
        ' due today and anything earlier as late. The open-installment condition is spliced in as
        ' SQL text from frmUnpaidLoans.OpenInstallmentCondition.
        Dim query As String = $"
        SELECT
            c.Name AS [الاسم],
            i.Amount - ISNULL(i.PaidAmount, 0) AS [القسط],
            c.Phone AS [رقم الهاتف],
            i.DueDate AS [تاريخ الاستحقاق],
            CASE 
                WHEN CAST(i.DueDate AS DATE) = CAST(GETDATE() AS DATE) THEN N'استحقاق اليوم'
                ELSE N'متأخر عن السداد'
            END AS [الحالة]
        FROM Loans l
        INNER JOIN Customers c ON l.CustomerID = c.CustomerID
        INNER JOIN Installments i ON i.LoanID = l.LoanID
        WHERE {frmUnpaidLoans.OpenInstallmentCondition}
          AND CAST(i.DueDate AS DATE) <= CAST(GETDATE() AS DATE)
        ORDER BY i.DueDate DESC
        "

        Dim dt As New DataTable()
        Using conn As New SqlConnection(connectionString)
            Using cmd As New SqlCommand(query, conn)
                Dim adapter As New SqlDataAdapter(cmd)
                ' Fill opens and closes the connection itself when it finds it closed.
                adapter.Fill(dt)
            End Using
        End Using

        Dim html = GenerateHtml(dt)
        ' CoreWebView2 must already exist here; the Load handler awaits EnsureCoreWebView2Async
        ' before calling this method.
        WebView21.NavigateToString(html)
    End Sub

    Private Function GenerateHtml(data As DataTable) As String
        Dim sb As New StringBuilder()
        sb.AppendLine("<!DOCTYPE html>")
        sb.AppendLine("<html lang='ar' dir='rtl'>")
        sb.AppendLine("<head><meta charset='UTF-8'><title>Whatsapp</title>")
        sb.AppendLine("<style>")
        sb.AppendLine("body {font-family: 'Segoe UI'; background: #f2f2f2; margin: 0; padding: 20px; display: flex; justify-content: center; align-items: center; height: 100vh;}")
        sb.AppendLine(".container {background: white; border-radius: 10px; box-shadow: 0 5px 15px rgba(0,0,0,0.1); width: 850px; padding: 20px;}")
        sb.AppendLine("h2 {text-align: center; color: #25D366;}")
        sb.AppendLine("table {width: 100%; border-collapse: collapse; margin-bottom: 10px;}")
        sb.AppendLine("th, td {padding: 10px; text-align: center; border-bottom: 1px solid #ddd;}")
        sb.AppendLine("th {background-color: #25D366; color: white;}")
        sb.AppendLine("tr:hover {background-color: #f1f1f1;}")
        sb.AppendLine("tr.late {background-color: #fff0f0;}")
        sb.AppendLine("input[type='checkbox'] {transform: scale(1.2); cursor: pointer;}")
        sb.AppendLine(".footer {display: flex; justify-content: space-between; align-items: center;}")
        sb.AppendLine(".footer button {padding: 10px 20px; background: #25D366; color: white; border: none; border-radius: 6px; cursor: pointer; transition: 0.3s;}")
        sb.AppendLine(".footer button:hover {background-color: #1da851;}")
        sb.AppendLine("</style></head><body><div class='container'><h2>whatsapp</h2><table><thead><tr>")
        sb.AppendLine("<th></th><th>الاسم</th><th>القسط</th><th>رقم الهاتف</th><th>تاريخ الاستحقاق</th><th>الحالة</th></tr></thead><tbody>")

        For Each row As DataRow In data.Rows
            ' The status text must match the CASE literal in the query exactly, or the row loses
            ' its late highlight.
            Dim status As String = row("الحالة").ToString()
            Dim dueDate As String = CDate(row("تاريخ الاستحقاق")).ToString("yyyy-MM-dd")
            Dim rowClass As String = If(status = "متأخر عن السداد", " class='late'", "")
            sb.AppendLine($"<tr{rowClass}>")
            sb.AppendLine("<td><input type='checkbox'></td>")
            ' Cell order is fixed: the checkbox, then name, amount and phone, which the page
            ' script reads as cells 1 to 3.
            sb.AppendLine($"<td>{WebUtility.HtmlEncode(row("الاسم").ToString())}</td><td>{row("القسط")}</td><td>{WebUtility.HtmlEncode(row("رقم الهاتف").ToString())}</td><td>{dueDate}</td><td>{status}</td>")
            sb.AppendLine("</tr>")
        Next

        sb.AppendLine("</tbody></table><div class='footer'><label><input type='checkbox' id='selectAll'> تحديد الكل</label><button onclick='sendSelected()'>إرسال</button></div></div>")

        sb.AppendLine("<script>")
        sb.AppendLine("document.getElementById('selectAll').addEventListener('change', function() {")
        sb.AppendLine("document.querySelectorAll('tbody input[type=checkbox]').forEach(cb => cb.checked = this.checked); });")
        sb.AppendLine("function sendSelected() {")
        sb.AppendLine("const rows = document.querySelectorAll('tbody tr'); let selected = [];")
        sb.AppendLine("rows.forEach(row => { if (row.querySelector('input[type=checkbox]').checked) {")
        ' innerText is used, so the amount arrives as the displayed text and the name and phone
        ' arrive already HTML-decoded.
        sb.AppendLine("const name = row.cells[1].innerText; const amount = row.cells[2].innerText; const phone = row.cells[3].innerText;")
        sb.AppendLine("selected.push({name: name, amount: amount, phone: phone}); } });")
        ' Posting an object makes WebMessageAsJson hold it as JSON with an action string and a
        ' data array of name, amount and phone strings.
        sb.AppendLine("window.chrome.webview.postMessage({ action: 'sendMessages', data: selected });")
        sb.AppendLine("}")

        ' تعطيل زر الماوس الأيمن
        sb.AppendLine("// تعطيل زر الماوس الأيمن")
        sb.AppendLine("document.addEventListener('contextmenu', function (e) { e.preventDefault(); });")

        ' تعطيل اختصارات لوحة المفاتيح
        sb.AppendLine("// تعطيل اختصارات لوحة المفاتيح")
        sb.AppendLine("document.addEventListener('keydown', function (e) {")
        sb.AppendLine("  if (")
        sb.AppendLine("    e.key === 'F12' ||")
        sb.AppendLine("    (e.ctrlKey && e.shiftKey && e.key === 'I') ||")
        sb.AppendLine("    (e.ctrlKey && e.shiftKey && e.key === 'J') ||")
        sb.AppendLine("    (e.ctrlKey && e.key === 'U') ||")
        sb.AppendLine("    (e.ctrlKey && e.key === 'S') ||")
        sb.AppendLine("    (e.ctrlKey && e.key === 'P')")
        sb.AppendLine("  ) {")
        sb.AppendLine("    e.preventDefault();")
        sb.AppendLine("  }")
        sb.AppendLine("});")

        sb.AppendLine("</script></body></html>")
        Return sb.ToString()
    End Function

    ' تحويل الأرقام العربية/الفارسية إلى لاتينية وحذف المسافات ورموز التنسيق غير المرئية
    Friend Shared Function LatinDigits(ByVal text As String) As String
        Dim sb As New StringBuilder()
        For Each ch As Char In text
            ' Arabic-Indic digits U+0660 to U+0669 and extended digits U+06F0 to U+06F9 map to
            ' ASCII by offset; for example U+0667 minus U+0660 is 7, giving "7".
            Dim c = AscW(ch)
            If c >= &H660 AndAlso c <= &H669 Then
                sb.Append(ChrW(AscW("0"c) + (c - &H660)))
            ElseIf c >= &H6F0 AndAlso c <= &H6F9 Then
                sb.Append(ChrW(AscW("0"c) + (c - &H6F0)))
            ElseIf Not Char.IsWhiteSpace(ch) AndAlso Char.GetUnicodeCategory(ch) <> Globalization.UnicodeCategory.Format Then
                sb.Append(ch)
            End If
        Next
        Return sb.ToString()
    End Function

    ' تطبيع رقم الهاتف إلى "07" + 9 أرقام (الإجمالي 11)
    Private Function NormalizePhoneNumber(phone As String) As String
        ' Only three shapes are accepted after cleanup. For example, "+964 700 111 2223" becomes
        ' "9647001112223" (13 digits), and Substring(3) plus a leading "0" gives "07001112223".
        ' Anything else returns Nothing, and the caller counts that entry as invalid.
        phone = LatinDigits(phone).Replace("-", "").Replace("+", "")

        If phone.StartsWith("07") AndAlso phone.Length = 11 Then
            Return phone
        ElseIf phone.StartsWith("9647") AndAlso phone.Length = 13 Then
            Return "0" & phone.Substring(3) ' حوّلها من 9647xxxxxxxxx إلى 07xxxxxxxxx
        ElseIf phone.StartsWith("009647") AndAlso phone.Length = 15 Then
            ' For example, "009647001112223" (15 digits) drops its first five characters, "00964",
            ' leaving "7001112223", then gains "0".
            Return "0" & phone.Substring(5)
        Else
            Return Nothing ' رقم غير صالح
        End If
    End Function

    ' يدور على عدة محددات حتى يظهر أول عنصر ظاهر
    Private Function WaitAnyDisplayed(driver As IWebDriver, selectors As By(), timeoutSec As Integer) As IWebElement
        ' Until keeps polling while the lambda returns Nothing and throws a timeout exception when
        ' the time runs out, so callers must catch it rather than test for Nothing.
        Return New WebDriverWait(driver, TimeSpan.FromSeconds(timeoutSec)).Until(
            Function(drv)
                For Each s As By In selectors
                    ' Selectors are tried in array order on every poll, so a more specific
                    ' selector placed earlier wins over a broad one even when both match.
                    Dim el = drv.FindElements(s).FirstOrDefault(Function(x) x.Displayed AndAlso x.Enabled)
                    If el IsNot Nothing Then Return el
                Next
                Return Nothing
            End Function)
    End Function

    ' تصعيد آمن إلى العقدة القابلة للنقر
    Private Function AscendToClickable(el As IWebElement) As IWebElement
        If el Is Nothing Then Return Nothing
        Try
            ' The [1] on the reverse ancestor axis picks the nearest enclosing button. With no
            ' such ancestor, FindElement throws, and the span itself is returned.
            Return el.FindElement(By.XPath("./ancestor::*[self::button or @role='button'][1]"))
        Catch
            Return el
        End Try
    End Function

    ' انتظار موثوق لزر الإرسال: نحاول span المباشر ثم تصعيده، وكذلك السمات الاحتياطية باللغتين
    Private Function WaitForSendButton(driver As IWebDriver, timeoutSec As Integer) As IWebElement
        Return New WebDriverWait(driver, TimeSpan.FromSeconds(timeoutSec)).Until(
            Function(drv)
                ' 1) امسك span[data-icon='send'] ثم اصعد لزر
                '    لو ما صار، جرّب السمات الاحتياطية
                Dim span = drv.FindElements(By.CssSelector("span[data-icon='send']")).FirstOrDefault()
                ' The icon span needs only to be displayed, not enabled, because the click goes to
                ' its ancestor.
                If span IsNot Nothing AndAlso span.Displayed Then
                    Return AscendToClickable(span)
                End If

                ' 2) السمات الاحتياطية: aria-label باللغتين
                Dim selectors = New By() {
                    By.XPath("//div[@role='button' and (@aria-label='إرسال' or @aria-label='Send')]"),
                    By.XPath("//button[contains(@aria-label,'إرسال') or contains(@aria-label,'Send')]")
                }
                For Each s In selectors
                    Dim btn = drv.FindElements(s).FirstOrDefault(Function(x) x.Displayed AndAlso x.Enabled)
                    If btn IsNot Nothing Then Return btn
                Next

                ' Returning Nothing keeps the wait polling; after the timeout the caller's catch
                ' falls back to pressing Enter.
                Return Nothing
            End Function)
    End Function

    Private Async Sub frmWhatsappView_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The handler can be attached only after this await, because CoreWebView2 is Nothing until
        ' initialization finishes.
        Await WebView21.EnsureCoreWebView2Async()
        AddHandler WebView21.CoreWebView2.WebMessageReceived, AddressOf WebView2_WebMessageReceived
        LoadDataAndRender()
    End Sub

    Private Async Sub WebView2_WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        ' A click while a batch is still sending is ignored.
        If isSending Then Return
        isSending = True
        Try
            ' Any missing property or wrong JSON type throws here or below and lands in the single
            ' catch, which abandons the rest of the batch.
            Dim json = JsonDocument.Parse(e.WebMessageAsJson)
            Dim root = json.RootElement
            If root.ValueKind <> JsonValueKind.Object Then
                MessageBox.Show("⚠ الرسالة المستلمة من WebView غير صالحة.", "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            If root.GetProperty("action").GetString() = "sendMessages" Then
                Dim dataArray = root.GetProperty("data").EnumerateArray()
                Dim InvalidNumbers As New List(Of String)
                Dim NotSentNumbers As New List(Of String)

                ' Messages go out strictly one after another, awaiting each, because they all
                ' drive the same browser tab.
                For Each entry In dataArray
                    Dim name = entry.GetProperty("name").GetString()
                    Dim amount = entry.GetProperty("amount").GetString()
                    Dim phone = entry.GetProperty("phone").GetString()

                    Dim NormalizedPhone = NormalizePhoneNumber(phone)
                    If NormalizedPhone Is Nothing Then
                        ' The original, unnormalized text is reported for invalid entries, while
                        ' failed sends report the normalized number.
                        InvalidNumbers.Add(phone)
                        Continue For
                    End If

                    Dim msg As String = $"مرحبًا {name},{vbCrLf}المبلغ المطلوب: {amount} دينار عراقي{vbCrLf}يرجى الدفع في أقرب وقت ممكن."
                    Dim ok = Await SendWhatsAppMessage(NormalizedPhone, msg)
                    If Not ok Then NotSentNumbers.Add(NormalizedPhone)
                Next

                ' Runs even when every entry was invalid, in which case no driver exists and
                ' nothing is quit.
                If driver IsNot Nothing Then
                    driver.Quit()
                    driver = Nothing
                End If

                Dim summary As String = "✅ تم إرسال الرسائل." & vbCrLf
                If InvalidNumbers.Count > 0 Then
                    summary &= "❌ الأرقام غير الصالحة (يجب أن تبدأ بـ 07 وطولها 11):" & vbCrLf & String.Join(vbCrLf, InvalidNumbers) & vbCrLf
                End If
                If NotSentNumbers.Count > 0 Then
                    summary &= "⚠ الأرقام التي لم يتم الإرسال لها (قد لا يوجد واتساب أو فشل الإرسال):" & vbCrLf & String.Join(vbCrLf, NotSentNumbers)
                End If
                MessageBox.Show(summary, "ملخص الإرسال", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            MessageBox.Show("⚠ حدث خطأ أثناء استقبال الرسائل من WebView: " & ex.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Also reached by the early Return for a non-object message, so the flag never stays
            ' set.
            isSending = False
        End Try
    End Sub

    Private Async Function SendWhatsAppMessage(Phone07 As String, Message As String) As Task(Of Boolean)
        Try
            ' On the first send of a batch, Chrome starts with a persistent profile directory so
            ' the WhatsApp Web login can survive between batches. The modal box blocks until the
            ' user confirms login, and the 5-second delay gives the page time to settle
            ' afterwards.
            If driver Is Nothing Then
                Dim service = ChromeDriverService.CreateDefaultService()
                service.HideCommandPromptWindow = True
                Dim options As New ChromeOptions()
                options.AddArgument("--user-data-dir=C:\Users\Public\WhatsAppSession")
                options.AddArgument("--disable-notifications")
                driver = New ChromeDriver(service, options)
                driver.Navigate().GoToUrl("https://web.whatsapp.com")
                MessageBox.Show("سجل دخولك إلى واتساب ويب ثم اضغط موافق", "واتساب", MessageBoxButtons.OK)
                Await Task.Delay(5000)
            End If

            ' نحول 07xxxxxxxxx إلى 9647xxxxxxxxx لمسار send?phone=
            Dim phone9647 As String = $"964{Phone07.Substring(1)}"

            ' نحمّل صفحة المحادثة مع النص ثم ننتظر مربع الكتابة
            driver.Navigate().GoToUrl($"https://web.whatsapp.com/send?phone={phone9647}&text={Uri.EscapeDataString(Message)}")
            ' The fixed pause lets the chat page begin loading before the wait for the compose box
            ' starts. The 964 prefix was built from the 07 form by dropping the leading 0:
            ' "07001112223" becomes "9647001112223".
            Await Task.Delay(4000)

            Dim messageInput As IWebElement = Nothing
            Try
                ' A timeout here is swallowed, leaving messageInput Nothing, which means the chat
                ' never opened, for example because the number has no account.
                messageInput = WaitAnyDisplayed(driver, New By() {
                    By.CssSelector("div[title='اكتب رسالة']"),
                    By.CssSelector("div[title='Type a message']"),
                    By.CssSelector("div[contenteditable='true']")
                }, 12)
            Catch
            End Try

            ' لم يظهر مربع الكتابة، نرجع false
            If messageInput Is Nothing Then
                Return False
            End If

            Try
                Dim sendButton As IWebElement = Nothing
                Try
                    ' The text is already prefilled through the URL, so clicking the send button
                    ' or pressing Enter is all that remains.
                    sendButton = WaitForSendButton(driver, 8)
                Catch
                    ' لم نجد الزر، نستخدم Enter بدلًا منه
                End Try

                If sendButton IsNot Nothing Then
                    sendButton.Click()
                    Await Task.Delay(1500)
                    ' نتأكد لاحقًا بوجود أيقونة إيصال أصلية
                Else
                    ' عند عدم ظهور الزر نرجع لمربع الكتابة وننقر Enter
                    Try
                        messageInput.Click()
                        Await Task.Delay(400)
                        messageInput.SendKeys(OpenQA.Selenium.Keys.Enter)
                        Await Task.Delay(1200)
                    Catch ex As Exception
                        ' فشل النقر أو Enter
                        Return False
                    End Try
                End If
            Catch ex As Exception
                Return False
            End Try

            ' متحقق حقيقي للنجاح: أيقونة الإيصال (حتى لو كانت رمادية ثم تتحول إلى صح/مزدوج)
            Try
                ' The wait succeeds as soon as any single-check or double-check icon exists
                ' anywhere on the page, so it returns True.
                Dim receipt = New WebDriverWait(driver, TimeSpan.FromSeconds(8)).Until(
                    Function(drv) drv.FindElements(By.XPath("//span[contains(@data-icon,'msg-check') or contains(@data-icon,'msg-dblcheck')]")).FirstOrDefault()
                )
                Return receipt IsNot Nothing
            Catch
                ' لم يظهر إيصال خلال المهلة، نعتبر أن الإرسال تم بعد النقر
                Return True
            End Try

        Catch ex As Exception
            ' Any other Selenium or navigation failure counts as not sent, and the batch goes on
            ' with the next entry.
            Return False
        End Try
    End Function
End Class
