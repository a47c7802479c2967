Imports System.Globalization
Imports System.Reflection
Imports System.Text.Json
Imports System.Text.RegularExpressions

''' <summary>Accounts_Guide (statements, delete, print, print all), the loan report and its WhatsApp invoice.</summary>
Public Class AccountsTests
    Inherits ProgramTest

    ''' <summary>From the login page to the dashboard with a free trial; item 1 (5 in stock) is in the store.</summary>
    Private Sub OpenDashboard()
        StartProgram()
        WaitForLine("[frmLogin] page: ")
        ' The message is a JSON string whose text is a JSON object, so the page's message arrives
        ' as a string. TryGetWebMessageAsString then gives {"action":"trial"}.
        Send("""{\""action\"":\""trial\""}""")
        OpenForm(Of frmDashboard)()
        WaitForLine("[frmDashboard] page: ")
        Sql("INSERT INTO add_item (materialName, quantity, purchasePrice, salePrice) VALUES ('ثلاجة', 5, 450, 600)")
    End Sub

    ''' <summary>
    ''' Saves a loan through frmLoanEntry as its page does (sidebar "add-loan", then saveLoan):
    ''' quantity of item 1 for months rows of 400 a month from a month after the purchase, the
    ''' first paid rows paid.
    ''' </summary>
    Private Sub SaveLoan(name As String, phone As String, bought As Date, months As Integer, Optional paid As Integer = 0, Optional quantity As Integer = 1, Optional address As String = "بغداد")
        ' Page lines for frmLoanEntry are counted rather than searched for. A second SaveLoan in
        ' the same test still has to wait for a new navigation, because earlier page lines already
        ' exist.
        Dim pages = Function() Printed().Count(Function(l) l.StartsWith("[frmLoanEntry] page: "))
        Dim before = pages()
        Send("frmDashboard ""add-loan""")
        WaitFor(Function() pages() > before, "the loan entry page")
        ' The invariant culture keeps the dates Gregorian with ASCII digits, whatever culture the
        ' machine runs under.
        Dim day = Function(d As Date, format As String) d.ToString(format, CultureInfo.InvariantCulture)
        ' The price is set so that quantity × price is 400 × months. For example, 3 months at
        ' quantity 2 gives 600 each and 1,200 in all, which J24 later finds in the report.
        ' Installment due dates use slashes while the loan's own dates use dashes.
        Dim data = New With {
            .items = {New With {.id = 1, .name = "ثلاجة", .quantity = quantity, .price = 400D * months / quantity}},
            .customer = New With {.name = name, .phone = phone, .nationalId = "111", .address = address},
            .guarantor = New With {.name = "كريم", .phone = "07801112233", .nationalId = "222", .address = "البصرة"},
            .loan = New With {.purchaseDate = day(bought, "yyyy-MM-dd"), .dueDate = day(bought.AddMonths(1), "yyyy-MM-dd"),
                              .endDate = day(bought.AddMonths(months), "yyyy-MM-dd"), .distributionType = "monthly",
                              .monthlyValue = "400", .monthsCount = CStr(months), .freeAmount = "", .totalAmount = CStr(400 * months),
                              .receivedAmount = CStr(400 * paid), .remainingAmount = CStr(400 * (months - paid))},
            .installments = Enumerable.Range(1, months).Select(Function(i) New With {
                .id = 0, .index = CStr(i), .amount = "400", .payDate = "", .dueDate = day(bought.AddMonths(i), "yyyy/MM/dd"),
                .status = If(i <= paid, "مدفوع", "غير مدفوع"), .statusClass = ""}).ToArray()}
        ' The object is sent unquoted, so the form receives it as a JSON value rather than as a
        ' string.
        Send("frmLoanEntry " & JsonSerializer.Serialize(New With {.action = "saveLoan", .data = data}))
        ' A saved loan is confirmed by this message box. SaveLoan leaves only once the box has
        ' been answered.
        Assert.Equal("نجاح: تم حفظ بيانات القسط بنجاح", AnswerMessageBox())
    End Sub

    Private Sub OpenAccounts()
        Send("frmDashboard ""accounts-guide""")
        OpenForm(Of Accounts_Guide)()
        WaitForLine("[Accounts_Guide] page: ")
    End Sub

    ''' <summary>The Accounts_Guide page posts message; returns the scripts the form ran on it in answer.</summary>
    Private Function Post(message As String) As String()
        ' The count of printed lines before sending marks where this message's answer begins. Only
        ' lines after it, from Accounts_Guide, are returned.
        Dim mark = Printed().Length
        ' The send is waited on for up to a minute, so the scripts have been printed before they
        ' are read.
        Assert.True(Send("Accounts_Guide " & message).Wait(60000))
        Return Printed().Skip(mark).Where(Function(l) l.StartsWith("[Accounts_Guide] ")).ToArray()
    End Function

    ''' <summary>The HTML file of the page the form printed last.</summary>
    Private Function PageOf(form As String) As String
        Dim line = WaitForLine("[" & form & "] page: ")
        ' A page line ends with the HTML file's path after the title, so the text after the last
        ' space is the file to read.
        Return File.ReadAllText(line.Substring(line.LastIndexOf(" "c) + 1))
    End Function

    <Fact>
    Public Sub J22_Statements_find_by_phone_name_and_dates_show_all_and_sum_up()
        OpenDashboard()
        ' The first loan is bought six months ago for 3 months with 1 paid. Its installments fall
        ' due 1, 2 and 3 months later, so the second is its first unpaid one.
        Dim late = Date.Today.AddMonths(-6)
        SaveLoan("علي حسن", "0770 123 4567", late, 3, paid:=1)
        SaveLoan("سعد", "07809998877", Date.Today, 2)
        OpenAccounts()
        ' The range runs from d to the day after d, both as yyyy-MM-dd.
        Dim range = Function(d As Date) $"""dateEnabled"":true,""startDate"":""{d:yyyy-MM-dd}"",""endDate"":""{d.AddDays(1):yyyy-MM-dd}"""

        ' A part of the phone, within the purchase dates: the first loan, its delay counted from its first unpaid month.
        Dim found = Post("{""action"":""search"",""name"":""123""," & range(late.AddDays(-1)) & "}")
        Assert.Contains("<h3>علي حسن</h3>", found(0))
        Assert.DoesNotContain("سعد", found(0))
        Assert.Contains($"التأخير: {(Date.Today - late.AddMonths(2)).Days} يوم/أيام", found(0))
        Assert.Contains("حالة السداد: غير مدفوع بالكامل", found(0))
        ' The summary is total 3 × 400 = 1,200, received 400, remaining 800, and one loan.
        Assert.Contains("window.updateSummary('1,200','400','800',1);", found(1))

        ' The name outside its purchase dates finds nothing.
        Dim none = Post("{""action"":""search"",""name"":""علي""," & range(Date.Today) & "}")
        Assert.Equal("[Accounts_Guide] script: document.getElementById('cardsContainer').innerHTML = ``;", none(0))
        Assert.Contains("window.updateSummary('0','0','0',0);", none(1))

        ' Show all leaves the text aside.
        Dim all = Post("{""action"":""showAll"",""dateEnabled"":false,""startDate"":"""",""endDate"":""""}")
        Assert.Contains("<h3>علي حسن</h3>", all(0))
        Assert.Contains("<h3>سعد</h3>", all(0))
        Assert.Contains("التأخير: لا يوجد تأخير", all(0))
        ' Both loans are summed: 1,200 + 800 = 2,000 in total, 400 received, and 400 + 1,200 =
        ' 1,600 remaining. The second loan's first installment is still a month away, so it shows
        ' no delay.
        Assert.Contains("window.updateSummary('2,000','400','1,600',2);", all(1))
    End Sub

    <Fact>
    Public Sub J23_Deleting_a_loan_returns_its_stock_and_drops_its_installments_and_payments()
        OpenDashboard()
        SaveLoan("علي حسن", "07701234567", Date.Today.AddMonths(-2), 3, paid:=1, quantity:=2)
        ' Two of the five items in stock are taken by the loan, leaving 3.
        Assert.Equal({"3"}, Sql("SELECT quantity FROM add_item"))
        ' A payment on record, as the payment forms write it.
        Sql("INSERT INTO PaymentHistory (LoanID, InstallmentID, Amount, PaymentDate, PaymentType, IsExcessPayment)
             SELECT LoanID, InstallmentID, Amount, PayDate, 'كامل', 0 FROM Installments WHERE Status = 'مدفوع'")
        OpenAccounts()

        Dim mark = Printed().Length
        ' The delivery reaches the form through Control.Invoke and the form shows a message box.
        ' The send cannot finish until that box is answered, so it is waited on only after
        ' AnswerMessageBox.
        Dim sent = Send("Accounts_Guide {""action"":""delete"",""loanId"":1}")
        Assert.Equal("نجاح: تم حذف الفاتورة وإرجاع المواد إلى المخزن بنجاح.", AnswerMessageBox())
        Assert.True(sent.Wait(60000))
        Assert.Contains("[Accounts_Guide] script: document.getElementById('cardsContainer').innerHTML = ``;", Printed().Skip(mark))
        Assert.Equal({"5"}, Sql("SELECT quantity FROM add_item"))
        ' Loans, LoanItems, Installments and PaymentHistory are all checked together, so a delete
        ' that leaves any one of them behind fails here.
        Assert.Equal({"0|0|0|0"}, Sql("SELECT (SELECT COUNT(*) FROM Loans), (SELECT COUNT(*) FROM LoanItems), (SELECT COUNT(*) FROM Installments), (SELECT COUNT(*) FROM PaymentHistory)"))

        ' A loan that is no longer there: refused, nothing changed.
        sent = Send("Accounts_Guide {""action"":""delete"",""loanId"":1}")
        Assert.Equal("خطأ: حدث خطأ أثناء حذف الفاتورة وإرجاع المواد: لم يتم العثور على الفاتورة المحددة للحذف.", AnswerMessageBox())
        Assert.True(sent.Wait(60000))
        Assert.Equal({"5"}, Sql("SELECT quantity FROM add_item"))
    End Sub

    <Fact>
    Public Sub J24_J26_Print_opens_the_loan_report_with_store_items_installments_and_totals()
        OpenDashboard()
        ' The notes hold a CRLF line break, which the report's footer must turn into <br>.
        Sql("INSERT INTO StoreSettings (StoreName, Notes) VALUES ('متجر النور', 'سطر أول' || char(13, 10) || 'سطر ثان')")
        SaveLoan("علي حسن", "07701234567", Date.Today, 3, paid:=1, quantity:=2)
        OpenAccounts()
        Post("{""action"":""print"",""loanId"":1}")
        OpenForm(Of frmPrintLoanReport)()
        Dim page = PageOf("frmPrintLoanReport")

        Assert.Contains("<div class='company-name'>متجر النور</div>", page)
        Assert.Contains("تقرير الأقساط - رقم الفاتورة 1", page)
        ' The item row shows quantity 2.00, price 600 and total 1,200, as derived in SaveLoan.
        Assert.Matches("<td>[^<]+</td>\s*<td>2\.00</td>\s*<td>600</td>\s*<td>1,200</td>", page)
        Assert.Equal(1, Regex.Matches(page, "<td class='paid'>مدفوع</td>").Count)
        Assert.Equal(2, Regex.Matches(page, "<td class='unpaid'>غير مدفوع</td>").Count)
        ' The first installment falls due a month after today's purchase.
        Assert.Contains($"<td>{Date.Today.AddMonths(1):yyyy/MM/dd}</td>", page)
        ' Line feeds are removed because "." in this pattern does not match them, and the totals
        ' are spread over several lines.
        Assert.Matches("1,200 د.ع</p>.*400 د.ع</p>.*800 د.ع</p>", page.Replace(vbLf, ""))
        Assert.Contains("<div class='footer-note'>سطر أول<br>سطر ثان</div>", page)
        Assert.Contains("postMessage('sendToWhatsApp')", page)
    End Sub

    <Fact>
    Public Sub J25_Print_all_prints_the_loans_found_one_page_each()
        OpenDashboard()
        SaveLoan("علي حسن", "07701234567", Date.Today, 3)
        SaveLoan("سعد", "07809998877", Date.Today, 2)
        OpenAccounts()
        ' printAll filters by name like search, so only سعد's loan should be printed.
        Post("{""action"":""printAll"",""name"":""سعد"",""dateEnabled"":false,""startDate"":"""",""endDate"":""""}")
        OpenForm(Of frmPrintAll)()
        Dim page = PageOf("frmPrintAll")

        Assert.Equal(1, Regex.Matches(page, "<div class='invoice-page'>").Count)
        Assert.Contains("<div class='value'>سعد</div>", page)
        ' The second loan pays 400 a month over 2 months.
        Assert.Contains("<div class='value'>400 د.ع / 2 شهر</div>", page)
        Assert.DoesNotContain("علي حسن", page)
        ' The print is asked for once the page has loaded.
        WaitForLine("[frmPrintAll] script: window.print();")
        Dim lines = Printed().ToList()
        ' The window.print() script must come after the page line, showing that printing waits for
        ' the navigation.
        Assert.True(lines.FindIndex(Function(l) l.StartsWith("[frmPrintAll] page: ")) < lines.IndexOf("[frmPrintAll] script: window.print();"))
    End Sub

    <Fact>
    Public Sub J27_WhatsApp_writes_the_invoice_pdf_and_opens_the_customers_chat()
        OpenDashboard()
        SaveLoan("علي حسن", "0770 123 4567", Date.Today, 3)
        OpenAccounts()
        Post("{""action"":""print"",""loanId"":1}")
        OpenForm(Of frmPrintLoanReport)()
        WaitForLine("[frmPrintLoanReport] page: ")

        ' The two message boxes, the saved file and then the WhatsApp note, must be answered
        ' before the send can finish, for the same reason as in J23.
        Dim sent = Send("frmPrintLoanReport ""sendToWhatsApp""")
        Dim saved = AnswerMessageBox()
        Assert.StartsWith("تم إنشاء الفاتورة: تم حفظ الملف في:", saved)
        ' The box's second line, after the CRLF, is the path of the written PDF.
        Dim pdf = saved.Split({vbCrLf}, StringSplitOptions.None)(1)
        Assert.EndsWith("Invoice_1.pdf", pdf)
        ' A written PDF begins with the ASCII bytes %PDF.
        Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(File.ReadAllBytes(pdf), 0, 4))
        ' Mono has no shell to open a web address with, so the program gives the chat's link to open by hand.
        Dim opened = AnswerMessageBox()
        Assert.StartsWith("ملاحظة: فشل فتح واتساب تلقائياً.", opened)
        ' The spaced local number 0770 123 4567 becomes 964 followed by the number without its
        ' leading 0.
        Assert.Contains("https://web.whatsapp.com/send?phone=9647701234567" & vbCrLf, opened)
        Assert.True(sent.Wait(60000))
        File.Delete(pdf)
    End Sub

    <Fact>
    Public Sub WhatsApp_numbers_are_local_07_numbers_from_any_written_form()
        ' The private method is invoked on an object created without running any constructor, so
        ' no form or window is built just to test the number rules.
        Dim normalize = Function(phone As String) CStr(GetType(frmPrintLoanReport).GetMethod("NormalizePhoneNumber", BindingFlags.Instance Or BindingFlags.NonPublic).
            Invoke(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(frmPrintLoanReport)), {phone}))
        ' The accepted forms are spaces, dashes, a +964 or 964 prefix, and Arabic-Indic digits.
        ' Each must become the 11-digit local form starting 07.
        For Each written In {"07701234567", "0770 123 4567", "+964 770 123 4567", "+964-770-123-4567", "9647701234567", "٠٧٧٠١٢٣٤٥٦٧"}
            Assert.Equal("07701234567", normalize(written))
        Next
        ' A digit short or long, or not a mobile number.
        For Each wrong In {"0770123456", "077012345678", "06701234567", "+9641701234567"}
            Assert.Null(normalize(wrong))
        Next
    End Sub

    <Fact>
    Public Sub Names_are_escaped_for_the_cards_script_and_the_printed_pages()
        OpenDashboard()
        ' The name holds every character that could break out of an HTML tag or a JavaScript
        ' template literal: a backtick, ${, a backslash, < and &.
        Dim name = "Ali `${x}` \ <b>&"
        SaveLoan(name, "07701234567", Date.Today, 1, address:="line 1" & vbCrLf & "line 2")
        OpenAccounts()

        ' HTML first, then the template literal: backslash, backtick and "${" escaped, a line break one "\n".
        Dim card = Post("{""action"":""showAll"",""dateEnabled"":false}")(0)
        ' The text is HTML-escaped first, then escaped for the template literal. A lone backslash
        ' therefore becomes \\ and each backtick and ${ gets a backslash.
        Assert.Contains("<h3>Ali \`\${x}\` \\ &lt;b&gt;&amp;</h3>", card)
        Assert.Contains("line 1\nline 2</p>", card)
        ' The literal's body may hold only characters other than a backtick, a backslash or $,
        ' escaped pairs, or a $ not followed by {. This ensures the template cannot end early or
        ' interpolate anything.
        Assert.Matches("^\[Accounts_Guide\] script: document\.getElementById\('cardsContainer'\)\.innerHTML = `([^`\\$]|\\.|\$(?!\{))*`;$", card)

        Post("{""action"":""printAll"",""name"":""Ali""}")
        ' The printed pages put the name into HTML only, so they are HTML-escaped but their
        ' backticks and backslashes are left as they are.
        Assert.Contains("<div class='value'>Ali `${x}` \ &lt;b&gt;&amp;</div>", PageOf("frmPrintAll"))
        Post("{""action"":""print"",""loanId"":1}")
        Assert.Contains("<strong>اسم الزبون:</strong> Ali `${x}` \ &lt;b&gt;&amp;</div>", PageOf("frmPrintLoanReport"))
    End Sub
End Class
