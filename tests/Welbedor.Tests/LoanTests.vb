Imports System.Globalization
Imports System.Reflection
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core

''' <summary>Installment sales: new, printed and edited loans (frmLoanEntry), and paying installments.</summary>
Public Class LoanTests
    Inherits ProgramTest

    ''' <summary>
    ''' These are the status texts stored in Installments.Status and shown on the pages.
    ''' </summary>
    Private Const Paid As String = "مدفوع"
    Private Const Unpaid As String = "غير مدفوع"
    ''' <summary>
    ''' Amounts and dates in messages and expectations are written invariantly, so they do not
    ''' follow the culture that UseCulture switches.
    ''' </summary>
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    ' From login to the dashboard with a free trial, then items in stock: 1 ثلاجة (3 at 1200), 2 غسالة (5 at 700).
    Private Function Dashboard() As frmDashboard
        StartProgram()
        WaitForLine("[frmLogin] page: ")
        ' The login page's trial message is a JSON string that itself holds JSON.
        Send("""{\""action\"":\""trial\""}""").Wait()
        Dim board = OpenForm(Of frmDashboard)()
        WaitForLine("[frmDashboard] page: ")
        ' The items get ids 1 and 2 in this order; Item() and the stock checks rely on that.
        Sql("INSERT INTO add_item (materialName, quantity, purchasePrice, salePrice) VALUES ('ثلاجة', 3, 900, 1200), ('غسالة', 5, 500, 700)")
        Return board
    End Function

    ' The sidebar item id, as the dashboard's navigateTo posts it, and the form it opens.
    Private Function Open(Of T As Form)(id As String) As T
        ' Page lines of T are counted before the click, and the wait is for a new one, so a page
        ' printed by an earlier open is not taken for this one. The printed prefix is the type's
        ' name.
        Dim pages = Count("[" & GetType(T).Name & "] page: ")
        Send("frmDashboard """ & id & """").Wait()
        Dim form = OpenForm(Of T)()
        WaitFor(Function() Count("[" & GetType(T).Name & "] page: ") > pages, "the page of " & GetType(T).Name)
        Return form
    End Function

    Private Function Count(start As String) As Integer
        Return Printed().Count(Function(l) l.StartsWith(start))
    End Function

    ' The HTML the form handed to its WebView2, names decoded.
    Private Function PageOf(form As Form) As String
        ' Runs on the UI thread and reads, by reflection, a non-public instance field named html
        ' from the form's first WebView2's CoreWebView2, then HTML-decodes it.
        Return OnUi(Function()
                        Dim view = form.Controls.OfType(Of Microsoft.Web.WebView2.WinForms.WebView2)().First()
                        Return Net.WebUtility.HtmlDecode(CStr(GetType(CoreWebView2).GetField("html", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(view.CoreWebView2)))
                    End Function)
    End Function

    Private Shared Function Day(months As Integer) As String
        ' Gives today shifted by the given months in the page's yyyy/MM/dd form: Day(0) is today
        ' and Day(1) is a month later.
        Return Date.Today.AddMonths(months).ToString("yyyy/MM/dd", CultureInfo.InvariantCulture)
    End Function

    ' A schedule row as the page's saveData sends it.
    Private Function Row(amount As Decimal, due As String, Optional status As String = Unpaid, Optional id As Integer = 0) As Object
        ' The amount always has two decimals, and the pay date equals the due date. An id of 0
        ' marks a row not yet stored, and the status class follows the status.
        Dim text = amount.ToString("0.00", Inv)
        Return New With {.id = id, .index = "1", .amount = text, .payDate = due, .dueDate = due, .status = status,
                         .statusClass = If(status = Paid, "status-paid", "status-unpaid")}
    End Function

    ' The down payment on today's date, then the monthly rows from next month, as distributeLoan builds them.
    Private Function Schedule(received As Decimal, ParamArray monthly As Decimal()) As Object()
        Dim rows As New List(Of Object)
        ' With nothing received, no paid row is added. Schedule(400, 500, 500, 500, 500) gives 400
        ' paid today, then four rows of 500 due in months 1 to 4.
        If received > 0 Then rows.Add(Row(received, Day(0), Paid))
        rows.AddRange(monthly.Select(Function(a, i) Row(a, Day(i + 1))))
        Return rows.ToArray()
    End Function

    Private Shared Function Item(id As Integer, quantity As Integer) As Object
        ' Item 1 is priced at 1200 and any other id at 700, matching the seeded sale prices.
        Return New With {.id = id, .name = If(id = 1, "ثلاجة", "غسالة"), .quantity = quantity, .price = If(id = 1, 1200, 700)}
    End Function

    ' The message saveData posts: {action, data: {customer, guarantor, loan, installments, items}}.
    Private Function LoanMessage(total As Decimal, received As Decimal, installments As Object(), items As Object(), Optional action As String = "saveLoan") As String
        ' endDate is today plus as many months as there are rows. monthsCount leaves out the
        ' down-payment row when something was received: 5 rows with 400 received give "4", and
        ' remainingAmount is 2400 − 400 = 2000.
        Dim loan = New With {
            .purchaseDate = Date.Today.ToString("yyyy-MM-dd", Inv), .dueDate = Date.Today.ToString("yyyy-MM-dd", Inv),
            .endDate = Date.Today.AddMonths(installments.Length).ToString("yyyy-MM-dd", Inv), .distributionType = "monthly",
            .monthlyValue = "500", .monthsCount = CStr(installments.Length - If(received > 0, 1, 0)), .freeAmount = "",
            .totalAmount = total.ToString(Inv), .receivedAmount = received.ToString(Inv), .remainingAmount = (total - received).ToString(Inv)}
        ' The anonymous objects are serialized with System.Text.Json, giving the nested shape
        ' saveData posts.
        Return JsonSerializer.Serialize(New With {.action = action, .data = New With {
            .customer = New With {.name = "أحمد علي", .phone = "07701234567", .nationalId = "1990", .address = "بغداد"},
            .guarantor = New With {.name = "سعد حسن", .phone = "07709876543", .nationalId = "", .address = ""},
            .loan = loan, .installments = installments, .items = items}})
    End Function

    ' The page posts the message; the box the form shows is answered and returned.
    Private Function Post(form As String, message As String) As String
        ' The box is answered before the Send is awaited, because the form's handling does not
        ' finish while its box is open.
        Dim sent = Send(form & " " & message)
        Dim box = AnswerMessageBox()
        sent.Wait()
        Return box
    End Function

    <Fact>
    Public Sub J16_New_loan_saves_customer_guarantor_items_and_schedule_and_takes_the_items_from_stock()
        Dashboard()
        Open(Of frmLoanEntry)("add-loan")
        ' The page's htmlLoaded message is posted first, as the page does once it has loaded.
        Send("frmLoanEntry {""action"":""htmlLoaded""}").Wait()

        ' 2400 is two ثلاجة at 1200, made up of 400 down and four payments of 500.
        Dim box = Post("frmLoanEntry", LoanMessage(2400, 400, Schedule(400, 500, 500, 500, 500), {Item(1, 2)}))
        Assert.Equal("نجاح: تم حفظ بيانات القسط بنجاح", box)
        Assert.Equal({"1|أحمد علي|07701234567|1990|بغداد"}, Sql("SELECT CustomerID, Name, Phone, NationalID, Address FROM Customers"))
        Assert.Equal({"1|سعد حسن|07709876543||"}, Sql("SELECT GuarantorID, Name, Phone, NationalID, Address FROM Guarantors"))
        Assert.Equal({"1|1|1|monthly|500|4|2400|400|2000"}, Sql("SELECT LoanID, CustomerID, GuarantorID, DistributionType, MonthlyValue, MonthsCount, TotalAmount, ReceivedAmount, RemainingAmount FROM Loans"))
        ' The down payment is stored paid on its date; the months open.
        Dim d = Function(m As Integer) Day(m).Replace("/", "-")
        ' The down payment has a pay date and a paid amount of 400, while the monthly rows have
        ' neither.
        Assert.Equal({$"400|{d(0)}|{d(0)}|{Paid}|400", $"500|{d(1)}||{Unpaid}|0", $"500|{d(2)}||{Unpaid}|0", $"500|{d(3)}||{Unpaid}|0", $"500|{d(4)}||{Unpaid}|0"},
                     Sql("SELECT Amount, DueDate, PayDate, Status, PaidAmount FROM Installments WHERE LoanID = 1 ORDER BY InstallmentID"))
        Assert.Equal({"1|ثلاجة|2|1200|2400|900"}, Sql("SELECT ItemID, MaterialName, Quantity, UnitPrice, TotalPrice, PurchasePrice FROM LoanItems"))
        ' ثلاجة drops from 3 to 1 and غسالة stays at 5.
        Assert.Equal({"1", "5"}, Sql("SELECT quantity FROM add_item ORDER BY id"))
        ' The form comes back blank for the next loan.
        WaitFor(Function() Count("[frmLoanEntry] page: ") = 2, "the blank form")
    End Sub

    <Fact>
    Public Sub J17_Save_and_print_opens_the_report_of_the_new_loan()
        Dashboard()
        Open(Of frmLoanEntry)("add-loan")
        ' 1400 is two غسالة at 700, with nothing down and two monthly rows of 700.
        Dim box = Post("frmLoanEntry", LoanMessage(1400, 0, Schedule(0, 700, 700), {Item(2, 2)}, "saveAndPrintLoan"))
        Assert.Equal("نجاح: تم حفظ بيانات القسط بنجاح", box)
        Dim report = OpenForm(Of frmPrintLoanReport)()
        WaitForLine("[frmPrintLoanReport] page: ")
        Dim page = PageOf(report)
        Assert.Contains("أحمد علي", page)
        Assert.Contains("غسالة", page)
        ' The report writes the total with a group separator.
        Assert.Contains("1,400", page)
        ' Both schedule rows are listed as unpaid.
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(page, "<td class='unpaid'>" & Unpaid & "</td>").Count)
        ' Stock of غسالة falls from 5 to 3.
        Assert.Equal({"1|1400|3"}, Sql("SELECT LoanID, TotalAmount, (SELECT quantity FROM add_item WHERE id = 2) FROM Loans"))
    End Sub

    ' Loan 1 saved through add-loan: 2400 for two ثلاجة, 400 down, four months of 500 (installments 1 to 5).
    Private Function SavedLoan() As frmLoanEntry
        Dashboard()
        Dim entry = Open(Of frmLoanEntry)("add-loan")
        Post("frmLoanEntry", LoanMessage(2400, 400, Schedule(400, 500, 500, 500, 500), {Item(1, 2)}))
        Return entry
    End Function

    ' The dashboard's "print-loan" asks for the loan id in an InputBox (Mono's is a plain Form).
    Private Function OpenLoan(id As String) As frmLoanEntry
        ' The Send is awaited only after the InputBox is answered, since the print-loan handling
        ' waits on that box. The page count taken first lets the wait find the loan's new page.
        Dim pages = Count("[frmLoanEntry] page: ")
        Dim sent = Send("frmDashboard ""print-loan""")
        Dim ask As Form = Nothing
        WaitFor(Function()
                    ' The box is found by its title among the visible open forms.
                    ask = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = "تعديل فاتورة قسط" AndAlso f.Visible)
                    Return ask IsNot Nothing
                End Function, "the loan id box")
        OnUi(Sub()
                 ' Its single text box gets the id, and the button labelled OK is clicked, all on
                 ' the UI thread.
                 ask.Controls.OfType(Of TextBox)().Single().Text = id
                 ask.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
             End Sub)
        sent.Wait()
        Dim entry = OpenForm(Of frmLoanEntry)()
        WaitFor(Function() Count("[frmLoanEntry] page: ") > pages, "the loan's page")
        Return entry
    End Function

    <Fact>
    Public Sub J18_Edit_keeps_the_paid_installments_spreads_the_rest_and_rebalances_stock()
        SavedLoan()
        ' Marks installment 2 paid in full for 500 before the loan is reopened, so the edit has a
        ' paid monthly row to keep.
        OnUi(Sub() frmUnpaidLoans.PayInstallmentInFull("Server=.;Database=Welbedor_pro;Integrated Security=True;", 2, 500))
        OpenLoan("1")

        ' htmlLoaded makes the form send the script that fills the page with the stored loan.
        Send("frmLoanEntry {""action"":""htmlLoaded""}").Wait()
        Dim fill = WaitForLine("[frmLoanEntry] script: ")
        Assert.Contains("document.getElementById('customerPhone').value = ""07701234567"";", fill)
        Assert.Contains("document.getElementById('totalAmount').value = '2400.00'", fill)
        ' The item line carries quantity 2, unit price 1200 and total 2400, with two decimals.
        Assert.Contains(", 2, 1200.00, 2400.00);", fill)
        ' The arguments are id, amount, pay date, due date and status, then two flags. The first
        ' flag is true on the paid rows 1 and 2; the second is true only on row 1.
        Assert.Contains($"addLoadedInstallment(1, '400.00', '{Day(0)}', '{Day(0)}', '{Paid}', true, true);", fill)
        Assert.Contains($"addLoadedInstallment(2, '500.00', '{Day(0)}', '{Day(1)}', '{Paid}', true, false);", fill)
        Assert.Contains($"addLoadedInstallment(3, '500.00', '', '{Day(2)}', '{Unpaid}', false, false);", fill)
        ' The fill script ends by locking the paid part of the schedule.
        Assert.Contains("lockPaidSchedule();", fill)

        ' One ثلاجة less, two غسالة more: 2600; the paid 900 stays, 1700 goes on the open months.
        Dim rows = {Row(400, Day(0), Paid, 1), Row(500, Day(1), Paid, 2), Row(500, Day(2)), Row(500, Day(3)), Row(500, Day(4)), Row(200, Day(5))}
        ' The paid rows keep their ids 1 and 2; the open rows go with id 0 as new ones. 400 + 500
        ' = 900 paid, plus 500 + 500 + 500 + 200 = 1700 open, makes 2600.
        Dim box = Post("frmLoanEntry", LoanMessage(2600, 400, rows, {Item(1, 1), Item(2, 2)}))
        Assert.Equal("نجاح: تم حفظ بيانات القسط بنجاح", box)

        ' The stored ReceivedAmount becomes the 900 paid rather than the 400 sent, and 2600 − 900
        ' = 1700 remain.
        Assert.Equal({"2600|900|1700"}, Sql("SELECT TotalAmount, ReceivedAmount, RemainingAmount FROM Loans"))
        Dim d = Function(m As Integer) Day(m).Replace("/", "-")
        ' The open rows 3 to 5 are replaced by new rows 6 to 9, while rows 1 and 2 stay.
        Assert.Equal({$"1|400|{d(0)}|{Paid}", $"2|500|{d(1)}|{Paid}", $"6|500|{d(2)}|{Unpaid}", $"7|500|{d(3)}|{Unpaid}", $"8|500|{d(4)}|{Unpaid}", $"9|200|{d(5)}|{Unpaid}"},
                     Sql("SELECT InstallmentID, Amount, DueDate, Status FROM Installments ORDER BY InstallmentID"))
        ' The earlier payment's history row survives the edit.
        Assert.Equal({"2|500"}, Sql("SELECT InstallmentID, Amount FROM PaymentHistory"))
        ' The new غسالة line takes its cost, 500, from the item.
        Assert.Equal({"1|1|900", "2|2|500"}, Sql("SELECT ItemID, Quantity, PurchasePrice FROM LoanItems ORDER BY ItemID"))
        ' ثلاجة gets one back (1 + 1 = 2) and غسالة gives two (5 − 2 = 3).
        Assert.Equal({"2", "3"}, Sql("SELECT quantity FROM add_item ORDER BY id"))
    End Sub

    <Fact>
    Public Sub Amounts_and_dates_keep_their_values_on_a_machine_with_a_Hijri_calendar_and_a_decimal_comma()
        Dashboard()
        ' ps-AF writes 2400.5 as "2400,5" and reads "2400.5" as 24005; its calendar is the Hijri one.
        UseCulture("ps-AF")
        Open(Of frmLoanEntry)("add-loan")
        ' The .5 amounts would come out as different values if the program read or wrote them
        ' through ps-AF.
        Dim box = Post("frmLoanEntry", LoanMessage(2400.5D, 400.5D, Schedule(400.5D, 500, 500, 500, 500), {Item(1, 2)}))
        Assert.Equal("نجاح: تم حفظ بيانات القسط بنجاح", box)
        Dim d = Function(m As Integer) Day(m).Replace("/", "-")
        ' EndDate is today plus five months, one per row, and both dates are Gregorian.
        Assert.Equal({$"2400.5|400.5|2000|{d(0)}|{d(5)}"}, Sql("SELECT TotalAmount, ReceivedAmount, RemainingAmount, PurchaseDate, EndDate FROM Loans"))
        Assert.Equal({"400.5", "500", "500", "500", "500"}, Sql("SELECT Amount FROM Installments ORDER BY InstallmentID"))

        OpenLoan("1")
        Send("frmLoanEntry {""action"":""htmlLoaded""}").Wait()
        Dim fill = WaitForLine("[frmLoanEntry] script: ")
        ' The fill script writes the purchase date in Gregorian yyyy-MM-dd and the total with a
        ' point and two decimals.
        Assert.Contains($"document.getElementById('purchaseDate').value = '{d(0)}'", fill)
        Assert.Contains("document.getElementById('totalAmount').value = '2400.50'", fill)
    End Sub

    ' A refused save: the box, the page unlocked with saveFailed, and the transaction rolled back.
    Private Sub AssertRefused(box As String, reason As String)
        ' An empty reason passes Contains, so that case checks only the box's start and the
        ' saveFailed message.
        Assert.StartsWith("خطأ: خطأ أثناء حفظ البيانات: ", box)
        Assert.Contains(reason, box)
        ' saveFailed is what lets the page take input again after the refusal.
        Assert.Equal("[frmLoanEntry] message: {""action"":""saveFailed""}", WaitForLine("[frmLoanEntry] message: "))
    End Sub

    <Theory>
    <InlineData("total", "الأقساط لا تطابق الإجمالي أو المبلغ الواصل")>
    <InlineData("down payment", "الأقساط لا تطابق الإجمالي أو المبلغ الواصل")>
    <InlineData("due date", "تاريخ الاستحقاق غير صالح: 2")>
    <InlineData("no data", "لا توجد بيانات للحفظ")>
    <InlineData("no schedule", "")>
    Public Sub New_loan_is_refused_whole_when_its_schedule_or_data_does_not_hold(fault As String, reason As String)
        Dashboard()
        Open(Of frmLoanEntry)("add-loan")
        Dim message As String
        Select Case fault
            Case "total" ' the rows add up to 2300, not 2400
                message = LoanMessage(2400, 400, Schedule(400, 500, 500, 500, 400), {Item(1, 2)})
            Case "down payment" ' 400 received but no paid row for it
                message = LoanMessage(2400, 400, Schedule(0, 500, 500, 500, 500, 400), {Item(1, 2)})
            Case "due date" ' the page sends yyyy/MM/dd
                ' The second row's due date uses dashes, which the save refuses, naming row 2.
                message = LoanMessage(2400, 0, {Row(1200, Day(1)), Row(1200, Day(2).Replace("/", "-"))}, {Item(1, 2)})
            Case "no data"
                message = "{""action"":""saveLoan"",""data"":null}"
            Case Else
                ' Removing the installments key leaves a message with no schedule at all.
                message = LoanMessage(2400, 0, {}, {Item(1, 2)}).Replace("""installments"":[],", "")
        End Select
        AssertRefused(Post("frmLoanEntry", message), reason)
        ' Customer, guarantor, loan, installments and items all count 0, and ثلاجة is still at 3,
        ' so nothing from the refused save was kept.
        Assert.Equal({"0|0|0|0|0|3"}, Sql("SELECT (SELECT COUNT(*) FROM Customers), (SELECT COUNT(*) FROM Guarantors), (SELECT COUNT(*) FROM Loans),
                                                  (SELECT COUNT(*) FROM Installments), (SELECT COUNT(*) FROM LoanItems), (SELECT quantity FROM add_item WHERE id = 1)"))
    End Sub

    <Fact>
    Public Sub Stock_guard_refuses_more_than_in_stock_and_an_edit_counts_the_loans_own_quantity()
        SavedLoan() ' ثلاجة: 2 on loan 1, 1 left
        ' The form is still on add-loan after the save, so this is a new loan asking for 2 ثلاجة
        ' against the 1 left.
        AssertRefused(Post("frmLoanEntry", LoanMessage(1200, 0, Schedule(0, 1200), {Item(1, 2)})), "الكمية في المخزن لا تكفي للمادة (ثلاجة). المتوفر: 1، المطلوب: 2")
        Assert.Equal({"1|1"}, Sql("SELECT (SELECT COUNT(*) FROM Loans), (SELECT quantity FROM add_item WHERE id = 1)"))

        ' The same amounts and schedule, one ثلاجة more: the 2 the loan holds plus the 1 in stock cover 3.
        OpenLoan("1")
        ' These rows are the stored schedule unchanged, each carrying its own id.
        Dim same = {Row(400, Day(0), Paid, 1), Row(500, Day(1), Unpaid, 2), Row(500, Day(2), Unpaid, 3), Row(500, Day(3), Unpaid, 4), Row(500, Day(4), Unpaid, 5)}
        Assert.Equal("نجاح: تم حفظ بيانات القسط بنجاح", Post("frmLoanEntry", LoanMessage(2400, 400, same, {Item(1, 3)})))
        ' 2 held + 1 in stock cover 3, leaving 0 in stock.
        Assert.Equal({"3|0"}, Sql("SELECT (SELECT Quantity FROM LoanItems), (SELECT quantity FROM add_item WHERE id = 1)"))
        ' The schedule keeps ids 1 to 5.
        Assert.Equal({"1", "2", "3", "4", "5"}, Sql("SELECT InstallmentID FROM Installments ORDER BY InstallmentID"))

        ' The loan's 3 plus 0 in stock is 3, short of 4.
        AssertRefused(Post("frmLoanEntry", LoanMessage(2400, 400, same, {Item(1, 4)})), "المتوفر: 3، المطلوب: 4")
        Assert.Equal({"3|0"}, Sql("SELECT (SELECT Quantity FROM LoanItems), (SELECT quantity FROM add_item WHERE id = 1)"))
    End Sub

    <Fact>
    Public Sub Edit_without_payments_replaces_the_whole_schedule_down_payment_included()
        SavedLoan()
        OpenLoan("1")
        ' The down payment rises to 600: 600 + 500 + 500 + 500 + 300 = 2400.
        Dim box = Post("frmLoanEntry", LoanMessage(2400, 600, Schedule(600, 500, 500, 500, 300), {Item(1, 2)}))
        Assert.Equal("نجاح: تم حفظ بيانات القسط بنجاح", box)
        Assert.Equal({"2400|600|1800"}, Sql("SELECT TotalAmount, ReceivedAmount, RemainingAmount FROM Loans"))
        ' All five rows are new, ids 6 to 10, and the down payment row is among them.
        Assert.Equal({$"6|600|{Paid}", $"7|500|{Unpaid}", $"8|500|{Unpaid}", $"9|500|{Unpaid}", $"10|300|{Unpaid}"},
                     Sql("SELECT InstallmentID, Amount, Status FROM Installments ORDER BY InstallmentID"))
        ' The item quantity is unchanged, so the stock stays at 1.
        Assert.Equal({"1"}, Sql("SELECT quantity FROM add_item WHERE id = 1"))
    End Sub

    <Fact>
    Public Sub Edit_with_payments_refuses_a_total_below_the_paid_and_open_rows_off_the_rest()
        SavedLoan()
        OnUi(Sub() frmUnpaidLoans.PayInstallmentInFull("Server=.;Database=Welbedor_pro;Integrated Security=True;", 2, 500))
        OpenLoan("1")
        Dim kept = {Row(400, Day(0), Paid, 1), Row(500, Day(1), Paid, 2)}
        ' The rows already paid come to 400 + 500 = 900, more than the new total of 800.
        AssertRefused(Post("frmLoanEntry", LoanMessage(800, 400, kept, {Item(1, 2)})), "الإجمالي الجديد (800) أقل من مبالغ الأقساط المدفوعة (900)")
        ' 1500 is left after the paid 900; these rows carry 1400.
        Dim rows = kept.Concat({Row(500, Day(2)), Row(500, Day(3)), Row(400, Day(4))}).ToArray()
        AssertRefused(Post("frmLoanEntry", LoanMessage(2400, 400, rows, {Item(1, 2)})), "هذا القسط عليه دفعات والأقساط لا تطابق المبلغ الباقي")
        ' Both refusals leave the loan, its five installments and the stock as they were: 400 +
        ' 500 received, 1500 remaining.
        Assert.Equal({"2400|900|1500|5|1"}, Sql("SELECT TotalAmount, ReceivedAmount, RemainingAmount, (SELECT COUNT(*) FROM Installments), (SELECT quantity FROM add_item WHERE id = 1) FROM Loans"))
    End Sub

    ' زيد's loan of 2400: 1 paid 300 two days ago, 2 open 700 yesterday, 3 open 700 today, 4 partly paid (200 of 700) next month.
    Private Sub Installments()
        ' Gives a quoted SQL date this many days from today.
        Dim d = Function(days As Integer) "'" & Date.Today.AddDays(days).ToString("yyyy-MM-dd", Inv) & "'"
        ' ReceivedAmount 500 is the 300 paid plus the 200 part-paid on the last row.
        Sql($"INSERT INTO Customers (Name, Phone) VALUES ('زيد', '07700000001');
              INSERT INTO Loans (CustomerID, TotalAmount, ReceivedAmount, RemainingAmount) VALUES (1, 2400, 500, 1900);
              INSERT INTO Installments (LoanID, Amount, DueDate, PayDate, Status, PaidAmount) VALUES
                (1, 300, {d(-2)}, {d(-2)}, '{Paid}', 300), (1, 700, {d(-1)}, NULL, '{Unpaid}', 0),
                (1, 700, {d(0)}, NULL, '{Unpaid}', 0), (1, 700, {d(31)}, NULL, 'جزئي', 200);")
    End Sub

    Private Function ListedIds(form As Form) As String()
        ' Returns the data-id of each table row in page order, so the assertions also check the
        ' ordering.
        Return Text.RegularExpressions.Regex.Matches(PageOf(form), "<tr data-id='(\d+)'").Cast(Of Text.RegularExpressions.Match)().Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    ' The page's payLoan posts {action, installmentId, remaining, name}; the box is answered; the page is rebuilt.
    Private Function PayFromPage(form As Form, id As Integer, remaining As String) As String
        ' form.Name is the prefix the form prints under. The page count taken first lets the wait
        ' find the page rebuilt after the payment.
        Dim pages = Count("[" & form.Name & "] page: ")
        ' remaining is sent as the page shows it; the tests below use it to match the stored
        ' amount.
        Dim box = Post(form.Name, $"{{""action"":""markPaid"",""installmentId"":{id},""remaining"":""{remaining}"",""name"":""زيد""}}")
        WaitFor(Function() Count("[" & form.Name & "] page: ") > pages, "the rebuilt page")
        Return box
    End Function

    Private Sub AssertPaidInFull(id As Integer, paidNow As Decimal, type As String, received As Decimal)
        Dim today = Date.Today.ToString("yyyy-MM-dd", Inv)
        ' The row must be Paid, dated today, and have PaidAmount equal to Amount.
        Assert.Equal({$"{Paid}|{today}"}, Sql($"SELECT Status, PayDate FROM Installments WHERE InstallmentID = {id} AND PaidAmount = Amount"))
        ' There is exactly one history row for today with the amount paid now, the given payment
        ' type, and IsExcessPayment 0.
        Assert.Equal({$"1|{paidNow.ToString(Inv)}|{type}|0"}, Sql($"SELECT LoanID, Amount, PaymentType, IsExcessPayment FROM PaymentHistory WHERE InstallmentID = {id} AND date(PaymentDate) = '{today}'"))
        ' The loan's remaining amount is always 2400 minus the expected received amount.
        Assert.Equal({$"{received.ToString(Inv)}|{(2400 - received).ToString(Inv)}"}, Sql("SELECT ReceivedAmount, RemainingAmount FROM Loans"))
    End Sub

    <Fact>
    Public Sub J19_Payments_lists_every_open_installment_by_due_date_and_pays_one_in_full()
        Dashboard()
        Installments()
        Dim payment = Open(Of frmPayment)("payments")
        ' Installment 1 is paid and left out, and the open ones follow in due-date order.
        Assert.Equal({"2", "3", "4"}, ListedIds(payment))
        Assert.Contains("جزئي (مدفوع 200 من 700)", PageOf(payment))

        ' Installment 4's remaining 500 is paid: received goes from 500 to 1000, and the history
        ' type is the partial one.
        Assert.Equal("نجاح: تم تحديث حالة القسط للزبون (زيد) إلى مدفوع", PayFromPage(payment, 4, "500"))
        AssertPaidInFull(4, 500, "جزئي", 1000)
        Assert.Equal({"2", "3"}, ListedIds(payment))
    End Sub

    <Fact>
    Public Sub J20_Todays_installments_lists_those_due_today_and_pays_one_in_full()
        Dashboard()
        Installments()
        Dim today = Open(Of frmUnpaidLoans)("unpaid-loans")
        ' Only installment 3 is due today.
        Assert.Equal({"3"}, ListedIds(today))

        Assert.Equal("نجاح: تم تحديث حالة القسط للزبون (زيد) إلى مدفوع", PayFromPage(today, 3, "700"))
        ' 500 + 700 = 1200 received, with the full payment type.
        AssertPaidInFull(3, 700, "كامل", 1200)
        Assert.Empty(ListedIds(today))
    End Sub

    <Fact>
    Public Sub J21_Overdue_installments_lists_those_past_due_and_pays_one_in_full()
        Dashboard()
        Installments()
        Dim overdue = Open(Of frmOverdueLoans)("overdue-loans")
        ' Only installment 2 is past due, by 1 day.
        Assert.Equal({"2"}, ListedIds(overdue))
        Assert.Contains("<td class='late-days'>1 يوم</td>", PageOf(overdue))

        Assert.Equal("نجاح: تم تحديث حالة القسط للزبون (زيد) إلى مدفوع", PayFromPage(overdue, 2, "700"))
        ' 500 + 700 = 1200 received.
        AssertPaidInFull(2, 700, "كامل", 1200)
        Assert.Empty(ListedIds(overdue))
    End Sub

    <Fact>
    Public Sub Pay_in_full_refuses_an_installment_changed_or_paid_since_the_page_was_shown()
        Dashboard()
        Installments()
        Dim today = Open(Of frmUnpaidLoans)("unpaid-loans")
        ' The amount changes after the page was shown, so the page's remaining 700 no longer
        ' matches the stored 800.
        Sql("UPDATE Installments SET Amount = 800 WHERE InstallmentID = 3") ' an edit of the loan meanwhile
        Dim refused = ": حدث خطأ أثناء تحديث حالة القسط: هذا القسط مسدد مسبقاً أو تغير. تم تحديث القائمة."
        Assert.Equal(refused, PayFromPage(today, 3, "700"))
        ' Nothing was paid or logged, and ReceivedAmount is still 500.
        Assert.Equal({$"{Unpaid}|0|0|500"}, Sql("SELECT Status, PaidAmount, (SELECT COUNT(*) FROM PaymentHistory), (SELECT ReceivedAmount FROM Loans) FROM Installments WHERE InstallmentID = 3"))
        ' The refusal rebuilds the list with the new remaining 800.
        Assert.Contains("<tr data-id='3' data-remaining='800", PageOf(today))

        ' Posting the current 800 is accepted.
        Assert.StartsWith("نجاح: ", PayFromPage(today, 3, "800"))
        ' The same row posted again, as from a page shown before the payment.
        Assert.Equal(refused, PayFromPage(today, 3, "800"))
        ' Only the one payment was logged: 500 + 800 = 1300 received.
        Assert.Equal({"1|1300"}, Sql("SELECT (SELECT COUNT(*) FROM PaymentHistory), ReceivedAmount FROM Loans"))
    End Sub
End Class
