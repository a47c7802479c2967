Imports System.Data.SqlClient
Imports System.Text
Imports Microsoft.Web.WebView2.Core
Imports System.Globalization
Imports System.Net

''' <summary>
''' Builds one HTML page holding every report and shows it in the WebView. The page script displays
''' one report section at a time and prints only that section.
''' </summary>
Public Class frmReports
    ''' <summary>
    ''' Every report opens its own connection with this string.
    ''' </summary>
    Private connectionString As String = "Server=.;Database=Welbedor_pro;Integrated Security=True;"

    ''' <summary>
    ''' Four row sources feed one two-column result, SoldOn and Profit, and the column names come
    ''' only from the first SELECT, so callers must use those names. Loan and cash item lines each
    ''' give (unit price minus cost) times quantity. The cost is the line's stored PurchasePrice or,
    ''' when that is NULL, the item's current purchasePrice. Each invoice with item lines also gets
    ''' one row for the gap between its TotalAmount and its items total, kept only when that gap is
    ''' at least 0.01. Example: 2 units at 50,000 costing 40,000 give 20,000, and billing them at
    ''' 95,000 adds -5,000, so the invoice nets 15,000.
    ''' </summary>
    Private Const SoldProfitLines As String = "
            SELECT L.PurchaseDate AS SoldOn, (LI.UnitPrice - ISNULL(LI.PurchasePrice, A.purchasePrice)) * LI.Quantity AS Profit
            FROM Loans L
            JOIN LoanItems LI ON L.LoanID = LI.LoanID
            JOIN add_item A ON LI.ItemID = A.id
            UNION ALL
            SELECT S.SaleDate, (SI.UnitPrice - ISNULL(SI.PurchasePrice, A.purchasePrice)) * SI.Quantity
            FROM Sales S
            JOIN SalesItems SI ON S.SaleID = SI.SaleID
            JOIN add_item A ON SI.ItemID = A.id
            UNION ALL
            -- الخصم أو الزيادة على إجمالي الفاتورة التي لها مواد
            SELECT L.PurchaseDate, L.TotalAmount - T.ItemsTotal
            FROM Loans L
            JOIN (SELECT LoanID, SUM(Quantity * UnitPrice) AS ItemsTotal FROM LoanItems GROUP BY LoanID) T ON T.LoanID = L.LoanID
            WHERE ABS(L.TotalAmount - T.ItemsTotal) >= 0.01
            UNION ALL
            SELECT S.SaleDate, S.TotalAmount - T.ItemsTotal
            FROM Sales S
            JOIN (SELECT SaleID, SUM(Quantity * UnitPrice) AS ItemsTotal FROM SalesItems GROUP BY SaleID) T ON T.SaleID = S.SaleID
            WHERE ABS(S.TotalAmount - T.ItemsTotal) >= 0.01"

    ''' <summary>
    ''' Replace never changes a string in place, so every call hands back the page text with all its
    ''' {{...}} tokens still present, and each LoadAndRender pass starts clean.
    ''' </summary>
    Private Function GetHtmlTemplate() As String
        ' دالة بديلة تعيد المحتوى مباشرة
        Return GetHtmlContent()
    End Function
    ''' <summary>
    ''' Runs on messages posted from the page script. The only sender in the page is the refresh
    ''' button of the detailed-customers section, which posts the plain string loadCustomerReport. A
    ''' posted string arrives JSON-quoted, and the Contains test still matches it.
    ''' </summary>
    Private Sub WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        ' A plain substring test on the raw JSON: any message containing this text re-runs every
        ' report query and reloads the whole page.
        If e.WebMessageAsJson.Contains("loadCustomerReport") Then
            ' No Try surrounds this call, so a failing query here, unlike one during
            ' frmReports_Load, is not turned into a message box.
            LoadAndRender()
        End If
    End Sub

    ''' <summary>
    ''' Thirteen queries run one after another on the calling thread, each on its own connection. An
    ''' exception from any of them stops the page from loading and reaches the caller.
    ''' </summary>
    Private Sub LoadAndRender()
        Dim html = GetHtmlTemplate()

        ' Each placeholder has to match its token in GetHtmlContent exactly. An unmatched token
        ' stays on the page as literal text.
        html = html.Replace("{{SALES_REPORT}}", GetSalesReportHtml())
        ' The report queries run in the order of these calls, not the order the sections appear on
        ' the page. Tokens cannot catch one another: {{SALES_REPORT}} needs the braces directly
        ' before SALES, so it leaves {{CASH_SALES_REPORT}} and {{TODAY_CASH_SALES_REPORT}} intact
        ' for their own calls.
        html = html.Replace("{{TODAY_CASH_SALES_REPORT}}", GetTodayCashSalesReportHtml())
        html = html.Replace("{{INSTALLMENTS_REPORT}}", GetInstallmentsReportHtml())
        html = html.Replace("{{PROFITS_REPORT}}", GetProfitsReportHtml())
        html = html.Replace("{{FISCAL_REPORT}}", GetFiscalReportHtml())
        html = html.Replace("{{MONTHLY_PERFORMANCE}}", GetMonthlyPerformanceReportHtml())
        html = html.Replace("{{TOP_COMMITTED}}", GetTopCommittedCustomersReportHtml())
        html = html.Replace("{{CASH_SALES_REPORT}}", GetCashSalesReportHtml())
        html = html.Replace("{{COMBINED_SALES_REPORT}}", GetCombinedSalesReportHtml())
        html = html.Replace("{{TODAY_LOAN_SALES}}", GetTodayLoanSalesReportHtml())
        ' The loss report fills its own {{TOTAL_LOSS}} token before returning, so no call here has
        ' to handle it.
        html = html.Replace("{{LOSS_REPORT}}", GetLossReportHtml())
        ' Besides the table, the returned HTML carries the exportToExcel script that the export
        ' button in that section's header calls.
        html = html.Replace("{{DETAILED_CUSTOMERS}}", GetDetailedCustomerReportHtml())
        html = html.Replace("{{LOAN_SUMMARY}}", GetLoanSummaryHtml())

        ' The page is replaced as a whole, so whichever section was open is hidden again.
        WebView21.NavigateToString(html)
    End Sub

    ''' <summary>
    ''' Reads one row per loan and does the summing in .NET rather than in SQL. The correlated
    ''' subquery gives each loan the sum of PaidAmount over its installments. ISNULL turns a loan
    ''' with no installments or no payments into 0 paid, so its whole total counts as remaining.
    ''' </summary>
    Private Function GetLoanSummaryHtml() As String
        Dim totalAmount As Decimal = 0
        Dim remainingAmount As Decimal = 0
        Dim loanCount As Integer = 0

        Using con As New SqlConnection(connectionString)
            con.Open()
            Dim query As String = "
            SELECT 
                l.TotalAmount,
                ISNULL((SELECT SUM(PaidAmount) FROM Installments i WHERE i.LoanID = l.LoanID), 0) AS PaidAmount
            FROM Loans l
        "
            Using cmd As New SqlCommand(query, con)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        ' TotalAmount must not be NULL, because Convert.ToDecimal throws on DBNull
                        ' and the exception ends the whole page load.
                        Dim loanAmount = Convert.ToDecimal(reader("TotalAmount"))
                        Dim paidAmount = Convert.ToDecimal(reader("PaidAmount"))
                        ' Remaining is each loan's total minus everything paid on it, summed over
                        ' all loans of any date. Example: a 1,000,000 loan with 250,000 paid adds
                        ' 750,000. A loan paid beyond its total lowers the sum.
                        totalAmount += loanAmount
                        remainingAmount += (loanAmount - paidAmount)
                        ' Each row is one loan, so this count equals the number of Loans rows and
                        ' fills the third column.
                        loanCount += 1
                    End While
                End Using
            End Using
        End Using

        ' Every cell holds a decimal or an integer, so nothing here needs HTML encoding.
        Return $"
    <table>
        <tr><th>المجموع الكلي</th><th>المتبقي</th><th>عدد البطاقات</th></tr>
        <tr>
            <td>{FormatCurrency(totalAmount)}</td>
            <td>{FormatCurrency(remainingAmount)}</td>
            <td>{loanCount}</td>
        </tr>
    </table>"
    End Function

    ''' <summary>
    ''' Groups cash invoices by the calendar month of SaleDate. YearMonth is the four-digit year, a
    ''' slash and the month padded to two digits, so month 3 shows as 03. Ordering uses the numeric
    ''' YEAR and MONTH, which keeps the months in time order.
    ''' </summary>
    Private Function GetCashSalesReportHtml() As String
        Dim html As New StringBuilder()
        html.Append("<table><tr><th>الشهر/السنة</th><th>عدد الفواتير</th><th>إجمالي المبيعات</th><th>الربح</th></tr>")

        Using con As New SqlConnection(connectionString)
            con.Open()

            ' Each sale's profit is its item profit plus the gap between its TotalAmount and its
            ' items total. Example: 20,000 item profit on items worth 100,000, billed at 95,000,
            ' gives 20,000 + 95,000 - 100,000 = 15,000. A sale with no joined item lines has no P
            ' row, so ISNULL gives it 0 profit while its TotalAmount still counts in sales. A line
            ' whose ItemID has no add_item row is left out of both P sums. When the sale has other
            ' matched lines, that line's amount lands in the gap term.
            Dim query As String = "
        SELECT CAST(YEAR(S.SaleDate) AS VARCHAR(4)) + '/' + RIGHT('0' + CAST(MONTH(S.SaleDate) AS VARCHAR(2)), 2) AS YearMonth,
               COUNT(*) AS InvoiceCount,
               SUM(S.TotalAmount) AS TotalSales,
               SUM(ISNULL(P.Profit + S.TotalAmount - P.ItemsTotal, 0)) AS Profit
        FROM Sales S
        LEFT JOIN (
            -- ربح كل فاتورة من سعر البيع الفعلي، بسطر واحد للفاتورة حتى لا يتكرر إجماليها
            SELECT SI.SaleID, SUM((SI.UnitPrice - ISNULL(SI.PurchasePrice, A.purchasePrice)) * SI.Quantity) AS Profit,
                   SUM(SI.Quantity * SI.UnitPrice) AS ItemsTotal
            FROM SalesItems SI
            JOIN add_item A ON SI.ItemID = A.id
            GROUP BY SI.SaleID
        ) P ON P.SaleID = S.SaleID
        GROUP BY YEAR(S.SaleDate), MONTH(S.SaleDate)
        ORDER BY YEAR(S.SaleDate), MONTH(S.SaleDate)
        "

            Using cmd As New SqlCommand(query, con)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim yearMonth As String = reader("YearMonth").ToString()
                        Dim invoiceCount As String = reader("InvoiceCount").ToString()
                        Dim totalSales As String = FormatCurrency(reader("TotalSales"))
                        ' The IsDBNull check keeps a NULL Profit away from Convert.ToDecimal,
                        ' which would throw on DBNull.
                        Dim profit As String = FormatCurrency(If(IsDBNull(reader("Profit")), 0D, Convert.ToDecimal(reader("Profit"))))

                        html.Append("<tr>")
                        html.Append("<td>" & yearMonth & "</td>")
                        html.Append("<td>" & invoiceCount & "</td>")
                        html.Append("<td>" & totalSales & "</td>")
                        html.Append("<td>" & profit & "</td>")
                        html.Append("</tr>")
                    End While
                End Using
            End Using
        End Using

        html.Append("</table>")
        Return html.ToString()
    End Function

    ''' <summary>
    ''' Loans and cash sales are stacked into one invoice list. Each row puts its TotalAmount in one
    ''' of the two amount columns and 0 in the other, and the list is then grouped by calendar
    ''' month. Example: a month with 3 loans worth 900,000 and 2 sales worth 200,000 gives 5
    ''' invoices, 900,000, 200,000 and 1,100,000. A month with only one kind of invoice still gets a
    ''' row, with 0 in the other column.
    ''' </summary>
    Private Function GetSalesReportHtml() As String
        Dim html As New StringBuilder()
        html.Append("<table><tr><th>السنة/الشهر</th><th>عدد الفواتير</th><th>مبيعات الأقساط</th><th>المبيعات النقدية</th><th>إجمالي المبيعات</th></tr>")

        Using con As New SqlConnection(connectionString)
            con.Open()

            Dim query As String = "
    SELECT CAST(YEAR(SoldOn) AS VARCHAR(4)) + '/' + RIGHT('0' + CAST(MONTH(SoldOn) AS VARCHAR(2)), 2) AS YearMonth,
           COUNT(*) AS InvoiceCount,
           SUM(LoanAmount) AS LoanSales,
           SUM(CashAmount) AS CashSales,
           SUM(LoanAmount + CashAmount) AS TotalSales
    FROM (
        SELECT PurchaseDate AS SoldOn, TotalAmount AS LoanAmount, 0 AS CashAmount FROM Loans
        UNION ALL
        SELECT SaleDate, 0, TotalAmount FROM Sales
    ) AS Invoices
    GROUP BY YEAR(SoldOn), MONTH(SoldOn)
    ORDER BY YEAR(SoldOn), MONTH(SoldOn)"

            Using cmd As New SqlCommand(query, con)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        html.Append("<tr>")
                        html.Append("<td>" & reader("YearMonth") & "</td>")
                        html.Append("<td>" & reader("InvoiceCount") & "</td>")
                        html.Append("<td>" & FormatCurrency(reader("LoanSales")) & "</td>")
                        html.Append("<td>" & FormatCurrency(reader("CashSales")) & "</td>")
                        html.Append("<td>" & FormatCurrency(reader("TotalSales")) & "</td>")
                        html.Append("</tr>")
                    End While
                End Using
            End Using
        End Using

        html.Append("</table>")
        Return html.ToString()
    End Function

    ''' <summary>
    ''' Counts installments per calendar month of DueDate, and each installment lands in exactly one
    ''' column. It is paid when Status equals the paid text. Otherwise it is late when DueDate is
    ''' before today's server date, and otherwise not yet due. Casting GETDATE to DATE drops the
    ''' time, so an unpaid installment due today still counts as not yet due. ISNULL makes a NULL
    ''' Status count as unpaid.
    ''' </summary>
    Private Function GetInstallmentsReportHtml() As String
        Dim html As New StringBuilder()
        html.Append("<table><tr><th>السنة/الشهر</th><th>المدفوعة</th><th>المتأخرة</th><th>لم يحن موعدها</th></tr>")

        Using con As New SqlConnection(connectionString)
            con.Open()
            ' Installments with a NULL DueDate form one group whose YearMonth is NULL. They count
            ' as not yet due, and SQL Server sorts that NULL group first.
            Dim query As String = "SELECT CAST(YEAR(DueDate) AS VARCHAR(4)) + '/' + RIGHT('0' + CAST(MONTH(DueDate) AS VARCHAR(2)), 2) AS YearMonth,
                        SUM(CASE WHEN Status = N'مدفوع' THEN 1 ELSE 0 END) AS PaidCount,
                        SUM(CASE WHEN ISNULL(Status, N'') <> N'مدفوع' AND DueDate < CAST(GETDATE() AS DATE) THEN 1 ELSE 0 END) AS LateCount,
                        SUM(CASE WHEN ISNULL(Status, N'') <> N'مدفوع' AND (DueDate IS NULL OR DueDate >= CAST(GETDATE() AS DATE)) THEN 1 ELSE 0 END) AS NotDueCount
                        FROM Installments
                        GROUP BY YEAR(DueDate), MONTH(DueDate)
                        ORDER BY YEAR(DueDate), MONTH(DueDate)"
            Dim cmd As New SqlCommand(query, con)
            Dim reader = cmd.ExecuteReader()
            While reader.Read()
                html.Append("<tr><td>" & reader("YearMonth") & "</td><td>" & reader("PaidCount") & "</td><td>" & reader("LateCount") & "</td><td>" & reader("NotDueCount") & "</td></tr>")
            End While
        End Using

        html.Append("</table>")
        Return html.ToString()
    End Function

    ''' <summary>
    ''' Monthly net profit is SoldProfitLines summed per calendar month of SoldOn, and each month is
    ''' then compared with the row listed before it.
    ''' </summary>
    Private Function GetProfitsReportHtml() As String
        Dim html As New StringBuilder()
        html.Append("<table><tr><th>السنة/الشهر</th><th>الربح الصافي</th><th>نسبة النمو</th></tr>")

        ' The rows are buffered first because each month's growth needs the previous row's profit,
        ' and the HTML is built after the connection has closed.
        Dim rows As New List(Of Tuple(Of String, Decimal))

        Using con As New SqlConnection(connectionString)
            con.Open()

            ' The inner joins in SoldProfitLines drop item lines whose ItemID matches no add_item
            ' row. A line with no cost at either level gives a NULL profit, which SUM skips.
            Dim query As String = "
        SELECT
            CAST(YEAR(SoldOn) AS VARCHAR(4)) + '/' + RIGHT('0' + CAST(MONTH(SoldOn) AS VARCHAR(2)), 2) AS YearMonth,
            SUM(Profit) AS NetProfit
        FROM (" & SoldProfitLines & "
        ) AS AllSales
        GROUP BY YEAR(SoldOn), MONTH(SoldOn)
        ORDER BY YEAR(SoldOn), MONTH(SoldOn)
    "

            Using cmd As New SqlCommand(query, con)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim monthYear As String = reader("YearMonth").ToString()
                        ' A month whose only lines lack any cost sums to NULL, and it shows as 0
                        ' here.
                        Dim profit As Decimal = If(IsDBNull(reader("NetProfit")), 0D, Convert.ToDecimal(reader("NetProfit")))
                        rows.Add(Tuple.Create(monthYear, profit))
                    End While
                End Using
            End Using
        End Using

        ' This is read only once i > 0, so its starting value does not affect the first row, which
        ' always shows -- in grey.
        Dim lastProfit As Decimal = 0

        For i As Integer = 0 To rows.Count - 1
            Dim period As String = rows(i).Item1
            Dim currentProfit As Decimal = rows(i).Item2

            Dim growthText As String = "--"
            Dim textColor As String = "#999"

            ' Growth is measured against the previous listed month, which is not always the
            ' previous calendar month, because months without sales have no row. A zero previous
            ' profit leaves "--" in grey.
            If i > 0 AndAlso lastProfit <> 0 Then
                ' Dividing by the absolute value keeps the sign meaningful when the previous month
                ' was a loss. Example: going from -1,000 to 500 gives (500 + 1,000) / 1,000 * 100
                ' = 150%.
                Dim growth As Decimal = ((currentProfit - lastProfit) / Math.Abs(lastProfit)) * 100
                ' Math.Round on a decimal with two places uses banker's rounding, so 12.345
                ' becomes 12.34. The 0.## format then drops trailing zeros, so 150.00 shows as
                ' 150%.
                growthText = Math.Round(growth, 2).ToString("0.##") & "%"

                ' The colour comes from the unrounded growth, so a growth of 0.001 shows as 0% yet
                ' is green.
                If growth > 0 Then
                    textColor = "green"
                ElseIf growth < 0 Then
                    textColor = "red"
                Else
                    textColor = "orange"
                End If
            End If

            ' The period and the figures are built from numbers only, so they are not
            ' HTML-encoded.
            html.Append($"<tr><td>{period}</td><td>{FormatCurrency(currentProfit)}</td><td style='color:{textColor}; font-weight:bold'>{growthText}</td></tr>")
            ' This is updated on every row, including one that followed a zero month, so the next
            ' comparison always uses the row directly above it.
            lastProfit = currentProfit
        Next

        html.Append("</table>")
        Return html.ToString()
    End Function

    ''' <summary>
    ''' Builds the fiscal table from five scalar queries that share one connection. For the overpaid
    ''' part of paid installments, the year comes from a chosen date. An installment with no history
    ''' rows, whose PayDate equals its DueDate and which has the lowest InstallmentID of its loan,
    ''' is dated by the loan's PurchaseDate. Any other installment uses PayDate, or DueDate when
    ''' PayDate is NULL. Example: a PaidAmount of 300,000 with history rows totalling 200,000 adds
    ''' 100,000 in the chosen date's year.
    ''' </summary>
    Private Function GetFiscalReportHtml() As String
        Dim totalSales As Decimal = 0
        Dim paidInstallments As Decimal = 0
        Dim unpaidFromLoans As Decimal = 0
        Dim thisYearProfit As Decimal = 0
        Dim lastYearProfit As Decimal = 0
        Dim growthText As String = "--"
        Dim growthColor As String = "#999"

        Using con As New SqlConnection(connectionString)
            con.Open()

            ' Every fiscal figure uses the calendar year of the database server's clock (GETDATE),
            ' not the local machine's.
            totalSales = ReadAmount(con, "
            SELECT ISNULL((SELECT SUM(TotalAmount) FROM Loans WHERE YEAR(PurchaseDate) = YEAR(GETDATE())), 0)
                 + ISNULL((SELECT SUM(TotalAmount) FROM Sales WHERE YEAR(SaleDate) = YEAR(GETDATE())), 0)")

            ' Paid money for this year comes from two parts. The first is the PaymentHistory rows
            ' not flagged as excess. The second is any PaidAmount on an installment beyond what
            ' its history rows record. The recorded sum H counts every history row for the
            ' installment, excess or not.
            paidInstallments = ReadAmount(con, "
            SELECT ISNULL((SELECT SUM(Amount) FROM PaymentHistory
                           WHERE ISNULL(IsExcessPayment, 0) = 0 AND YEAR(PaymentDate) = YEAR(GETDATE())), 0)
                 + ISNULL((SELECT SUM(I.PaidAmount - ISNULL(H.Recorded, 0))
                           FROM Installments I
                           LEFT JOIN (SELECT InstallmentID, SUM(Amount) AS Recorded
                                      FROM PaymentHistory GROUP BY InstallmentID) H ON H.InstallmentID = I.InstallmentID
                           LEFT JOIN Loans L ON L.LoanID = I.LoanID
                           WHERE I.PaidAmount > ISNULL(H.Recorded, 0)
                             AND YEAR(CASE WHEN H.Recorded IS NULL AND I.PayDate = I.DueDate
                                                AND I.InstallmentID = (SELECT MIN(F.InstallmentID) FROM Installments F WHERE F.LoanID = I.LoanID)
                                           THEN ISNULL(L.PurchaseDate, I.PayDate)
                                           ELSE ISNULL(I.PayDate, I.DueDate) END) = YEAR(GETDATE())), 0)")

            ' This covers only loans bought this calendar year, minus everything paid on them.
            ' With no such loans the SUM is NULL, and ReadAmount turns it into 0.
            unpaidFromLoans = ReadAmount(con, "
SELECT SUM(l.TotalAmount - ISNULL(p.TotalPaid, 0)) AS RemainingFromLoans
FROM Loans l
LEFT JOIN (
    SELECT LoanID, SUM(ISNULL(PaidAmount, 0)) AS TotalPaid
    FROM Installments
    GROUP BY LoanID
) p ON l.LoanID = p.LoanID
WHERE YEAR(l.PurchaseDate) = YEAR(GETDATE())")

            ' The year filter applies to every row of the union, item lines and invoice gaps
            ' alike, using each invoice's own date. A year with no rows sums to NULL, which
            ' ReadAmount reads as 0.
            Dim netProfitQuery As String = "SELECT SUM(Profit) FROM (" & SoldProfitLines & ") AS AllSales WHERE YEAR(SoldOn) = YEAR(GETDATE())"

            thisYearProfit = ReadAmount(con, netProfitQuery)
            ' Appending " - 1" turns the trailing YEAR(GETDATE()) filter into the previous year,
            ' so netProfitQuery must keep that filter as its very last text. Anything added after
            ' it would shift where the subtraction lands.
            lastYearProfit = ReadAmount(con, netProfitQuery & " - 1")
        End Using

        ' This uses the same growth formula as the monthly profits report. A zero profit last year
        ' leaves "--" in grey.
        If lastYearProfit <> 0 Then
            ' The growth is rounded before its sign is tested, unlike in the monthly report, so a
            ' growth of 0.004 rounds to 0 and shows orange. Example: 120,000 this year against
            ' 100,000 last year gives 20 %.
            Dim growth = Math.Round(((thisYearProfit - lastYearProfit) / Math.Abs(lastYearProfit)) * 100, 2)
            ' Here a space comes before the percent sign, while the monthly report joins the sign
            ' directly to the number.
            growthText = growth.ToString("0.##") & " %"
            growthColor = If(growth > 0, "green", If(growth < 0, "red", "orange"))
        End If

        ' Every value in this table is a formatted number or fixed text, so none of it goes
        ' through HtmlText.
        Dim html As New StringBuilder()
        html.Append("<table><tr><th>البند</th><th>الإجمالي (هذه السنة)</th></tr>")
        html.Append("<tr><td>إجمالي المبيعات</td><td>" & FormatCurrency(totalSales) & "</td></tr>")
        html.Append("<tr><td>إجمالي الأقساط المدفوعة</td><td>" & FormatCurrency(paidInstallments) & "</td></tr>")
        html.Append("<tr><td>إجمالي الأقساط غير المدفوعة</td><td>" & FormatCurrency(unpaidFromLoans) & "</td></tr>")
        html.Append("<tr><td>إجمالي الأرباح</td><td>" & FormatCurrency(thisYearProfit) & "</td></tr>")
        html.Append("<tr><td>نسبة النمو في الأرباح</td><td style='color:" & growthColor & "'><b>" & growthText & "</b></td></tr>")
        html.Append("</table>")
        Return html.ToString()
    End Function

    ''' <summary>
    ''' A query with no rows, or with a NULL result, reads as 0. Each ExecuteScalar finishes before
    ''' the next command, so the fiscal queries can share one open connection.
    ''' </summary>
    Private Function ReadAmount(connection As SqlConnection, query As String) As Decimal
        ' The command does not own the connection, so disposing it leaves the connection open for
        ' the next ReadAmount call.
        Using command As New SqlCommand(query, connection)
            Dim result As Object = command.ExecuteScalar()
            ' Convert.ToDecimal accepts whatever numeric type the scalar comes back as, such as
            ' int or decimal.
            Return If(result Is Nothing OrElse IsDBNull(result), 0D, Convert.ToDecimal(result))
        End Using
    End Function

    ''' <summary>
    ''' DBNull becomes a dash; any other value is formatted as currency.
    ''' </summary>
    Private Function MoneyOrDash(value As Object) As String
        ' Used for columns that can be NULL, such as the costs and profits of lines without a
        ' purchase price, and for lineProfit, which starts as DBNull.
        Return If(IsDBNull(value), "--", FormatCurrency(value))
    End Function

    ''' <summary>
    ''' DBNull gives an empty string. The value is HTML-encoded before it is placed in a cell.
    ''' </summary>
    Private Function HtmlText(value As Object) As String
        ' The value must not be Nothing, since ToString is called on it directly. Reader columns
        ' arrive as DBNull instead.
        Return WebUtility.HtmlEncode(value.ToString())
    End Function

    ' تنسيق موحد للأرقام كعملة مع فاصلة الآلاف
    Private Function FormatCurrency(value As Object) As String
        ' Numbers are grouped with the ar-IQ culture's separator and show up to two decimals, with
        ' no trailing zeros. Example: 1250000.5 is shown as 1,250,000.5 د.ع. Callers use
        ' MoneyOrDash when a value may be DBNull.
        Return String.Format(CultureInfo.GetCultureInfo("ar-IQ"), "{0:#,0.##} د.ع", value)
    End Function

    ''' <summary>
    ''' Stacks three kinds of rows and sums them per calendar month; each kind fills one column with
    ''' 1 or a profit and puts zeros elsewhere. The loan count covers loans only, not cash sales. A
    ''' new customer is counted once per trimmed name and phone pair, in the month of the earliest
    ''' loan among all customer rows that share that pair. Customers without loans never appear.
    ''' Example: two customer rows whose names differ only in surrounding spaces, with the same
    ''' phone and loans in months 2 and 5, add one new customer to month 2.
    ''' </summary>
    Private Function GetMonthlyPerformanceReportHtml() As String
        Dim html As New StringBuilder()
        html.Append("<table><tr><th>السنة/الشهر</th><th>عدد فواتير الأقساط</th><th>عدد الزبائن الجدد</th><th>صافي الأرباح</th></tr>")

        Using con As New SqlConnection(connectionString)
            con.Open()
            Dim query As String = "
            SELECT CAST(YEAR(SoldOn) AS VARCHAR(4)) + '/' + RIGHT('0' + CAST(MONTH(SoldOn) AS VARCHAR(2)), 2) AS YearMonth,
                   SUM(Invoices) AS LoansCount,
                   SUM(NewCustomers) AS NewCustomers,
                   SUM(Profit) AS NetProfit
            FROM (
                SELECT PurchaseDate AS SoldOn, 1 AS Invoices, 0 AS NewCustomers, 0 AS Profit
                FROM Loans
                UNION ALL
                SELECT MIN(L.PurchaseDate), 0, 1, 0
                FROM Customers C
                JOIN Loans L ON C.CustomerID = L.CustomerID
                GROUP BY LTRIM(RTRIM(C.Name)), LTRIM(RTRIM(ISNULL(C.Phone, N'')))
                UNION ALL
                SELECT SoldOn, 0, 0, Profit
                FROM (" & SoldProfitLines & ") AS Lines
            ) AS Activity
            GROUP BY YEAR(SoldOn), MONTH(SoldOn)
            ORDER BY YEAR(SoldOn), MONTH(SoldOn)"

            Using cmd As New SqlCommand(query, con)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        ' A month that holds only loans and new customers sums its Profit column
                        ' of zeros to 0, not NULL.
                        html.Append("<tr><td>" & reader("YearMonth") & "</td><td>" & reader("LoansCount") & "</td><td>" & reader("NewCustomers") & "</td><td>" & FormatCurrency(reader("NetProfit")) & "</td></tr>")
                    End While
                End Using
            End Using
        End Using

        html.Append("</table>")
        Return html.ToString()
    End Function

    ''' <summary>
    ''' Groups installments by trimmed customer name and phone, so customer rows that match after
    ''' trimming merge into one line. Late counts two cases: an installment paid after its DueDate,
    ''' and an unpaid one already past due by the server date. The inner join to Installments leaves
    ''' out customers whose loans have no installments.
    ''' </summary>
    Private Function GetTopCommittedCustomersReportHtml() As String
        Dim html As New StringBuilder()
        html.Append("<table><tr><th>اسم الزبون</th><th>الهاتف</th><th>عدد الأقساط</th><th>المدفوعة</th><th>مرات التأخير</th><th>الالتزام الكامل</th></tr>")

        Using con As New SqlConnection(connectionString)
            con.Open()
            ' The sort puts the fewest late installments first, then the most paid, then name and
            ' phone. Example: 0 late with 10 paid comes before 0 late with 8 paid, and both come
            ' before anyone with 1 late.
            Dim query As String = "
            SELECT LTRIM(RTRIM(C.Name)) AS Name, LTRIM(RTRIM(ISNULL(C.Phone, N''))) AS Phone,
                   COUNT(*) AS Total,
                   SUM(CASE WHEN I.Status = N'مدفوع' THEN 1 ELSE 0 END) AS Paid,
                   SUM(CASE WHEN (I.Status = N'مدفوع' AND I.PayDate > I.DueDate)
                              OR (ISNULL(I.Status, N'') <> N'مدفوع' AND I.DueDate < CAST(GETDATE() AS DATE))
                            THEN 1 ELSE 0 END) AS Late
            FROM Customers C
            JOIN Loans L ON C.CustomerID = L.CustomerID
            JOIN Installments I ON L.LoanID = I.LoanID
            GROUP BY LTRIM(RTRIM(C.Name)), LTRIM(RTRIM(ISNULL(C.Phone, N'')))
            ORDER BY Late, Paid DESC, Name, Phone
        "


            Using cmd As New SqlCommand(query, con)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim name As String = reader("Name").ToString()
                        Dim phone As String = reader("Phone").ToString()
                        Dim total As String = reader("Total").ToString()
                        Dim paid As String = reader("Paid").ToString()
                        Dim late As Integer = Convert.ToInt32(reader("Late"))
                        ' A customer with nothing paid yet and nothing overdue still gets the
                        ' check mark, because only late = 0 is tested.
                        Dim fullCommit As String = If(late = 0, "✅", "❌")
                        ' Name and phone go through HtmlText, while the counts are integers placed
                        ' in the cells as they are.
                        html.Append($"<tr><td>{HtmlText(name)}</td><td>{HtmlText(phone)}</td><td>{total}</td><td>{paid}</td><td>{late}</td><td>{fullCommit}</td></tr>")
                    End While
                End Using
            End Using
        End Using


        html.Append("</table>")
        Return html.ToString()
    End Function

    ''' <summary>
    ''' Doubled quotes inside this string become single " characters in the onclick handlers. Each
    ''' {{...}} token is filled in by LoadAndRender.
    ''' </summary>
    Private Function GetHtmlContent() As String
        ' The page script shows one section-content block at a time. showSection hides all of them
        ' and shows the one whose id it receives, so each onclick argument must match a section
        ' id. printSection copies that section's inner HTML into a new window, strips button
        ' elements with a regular expression, and prints after a 500 ms delay. In the
        ' detailed-customers header, the refresh button posts loadCustomerReport to
        ' WebMessageReceived. The export button there calls exportToExcel, defined by the script
        ' that GetDetailedCustomerReportHtml adds.
        Return "<!DOCTYPE html>
<html lang='ar' dir='rtl'>
<head>
  <meta charset='UTF-8'>
  <meta name='viewport' content='width=device-width, initial-scale=1.0'>
  <title>واجهة التقارير - اقساطي برو</title>
  <style>
    body {font-family: 'Segoe UI', sans-serif; background: linear-gradient(135deg, #e0f7fa, #fdfdfd); margin: 0; padding: 0;}
    header {background: #007bff; color: white; padding: 30px 20px; text-align: center; font-size: 28px; box-shadow: 0 2px 8px rgba(0,0,0,0.1);}
    .container {max-width: 1200px; margin: auto; padding: 40px 20px;}
    .report-container {display: grid; grid-template-columns: repeat(auto-fit, minmax(250px, 1fr)); gap: 20px; margin-top: 40px;}
    .report-card {background: white; padding: 20px; border-radius: 16px; box-shadow: 0 4px 12px rgba(0, 0, 0, 0.08); text-align: center; transition: transform 0.2s ease;}
    .report-card:hover {transform: scale(1.03);}
    .report-title {font-size: 18px; font-weight: bold; color: #007bff; margin-bottom: 10px;}
    .report-desc {color: #555; margin-bottom: 15px;}
    .btn {padding: 10px 20px; background: #007bff; color: white; border: none; border-radius: 8px; cursor: pointer; transition: background 0.2s ease; margin: 5px;}
    .btn:hover {background: #0056b3;}
    .btn-print {background: #28a745;}
    .btn-print:hover {background: #218838;}
    .section-content {display: none; margin-top: 40px;}
    table {width: 100%; border-collapse: collapse;}
    th, td {padding: 12px; border: 1px solid #ddd; text-align: center;}
    th {background: #007bff; color: white;}
    .section-header {display: flex; justify-content: space-between; align-items: center;}
    @media print {
      @page { size: A4; margin: 1cm; }
      body * { visibility: hidden; }
      .section-content, .section-content * { visibility: visible; }
      .section-content { position: absolute; left: 0; top: 0; width: 100%; }
      .no-print, .btn-print { display: none !important; }
      table { width: 100% !important; font-size: 12pt; }
      th, td { padding: 8px; }
    }
  </style>
  <script>
    function showSection(id) {
      const sections = document.querySelectorAll('.section-content');
      sections.forEach(sec => sec.style.display = 'none');
      document.getElementById(id).style.display = 'block';
      window.scrollTo({ top: document.getElementById(id).offsetTop - 100, behavior: 'smooth' });
    }
    function filterCustomers() {
      const input = document.getElementById('searchInput').value.toLowerCase();
      const rows = document.querySelectorAll('#customerTable tbody tr');
      rows.forEach(row => {
        const nameCell = row.cells[0].textContent.toLowerCase();
        row.style.display = nameCell.includes(input) ? '' : 'none';
      });
    }
    function printSection(sectionId) {
      const printContent = document.getElementById(sectionId).innerHTML;
      const printWindow = window.open('', '_blank');
      
      printWindow.document.write('<!DOCTYPE html>');
      printWindow.document.write('<html dir=\'rtl\'>');
      printWindow.document.write('<head>');
      printWindow.document.write('<title>تقرير اقساطي برو</title>');
      printWindow.document.write('<style>');
      printWindow.document.write('@page { size: A4; margin: 0.5cm; @top-center { content: none; } @bottom-center { content: none; } }');
      printWindow.document.write('body { font-family: Arial; font-size: 12pt; margin: 0; padding: 0; }');
      printWindow.document.write('table { width: 100%; border-collapse: collapse; margin: 10px 0; }');
      printWindow.document.write('th, td { border: 1px solid #ddd; padding: 8px; text-align: center; }');
      printWindow.document.write('th { background-color: #007bff !important; color: white !important; -webkit-print-color-adjust: exact; print-color-adjust: exact; }');
      printWindow.document.write('h2 { text-align: center; margin-bottom: 20px; color: #007bff; }');
      printWindow.document.write('</style>');
      printWindow.document.write('</head>');
      printWindow.document.write('<body>');
      printWindow.document.write(printContent.replace(/<button[^>]*>.*?<\/button>/gi, ''));
      printWindow.document.write('</body>');
      printWindow.document.write('</html>');
      
      printWindow.document.close();
      setTimeout(() => {
        printWindow.print();
      }, 500);
    }
    document.addEventListener('contextmenu', function (e) { e.preventDefault(); });
    document.addEventListener('keydown', function (e) {
      if (
        e.key === 'F12' ||
        (e.ctrlKey && e.shiftKey && e.key === 'I') ||
        (e.ctrlKey && e.shiftKey && e.key === 'J') ||
        (e.ctrlKey && e.key === 'U') ||
        (e.ctrlKey && e.key === 'S') ||
        (e.ctrlKey && e.key === 'P')
      ) {
        e.preventDefault();
      }
    });
  </script>
</head>
<body>
<header class='no-print'>📊 واجهة التقارير والإحصائيات - اقساطي برو</header>
<div class='container'>
<div class='report-container no-print'>
  <div class='report-card'><div class='report-title'>تقرير المبيعات</div><div class='report-desc'>عرض المبيعات الشهرية أو السنوية بالتفصيل.</div><button class='btn' onclick='showSection(""sales"")'>عرض التقرير</button></div>
  <div class='report-card'><div class='report-title'>الأقساط المدفوعة والمتأخرة</div><div class='report-desc'>تفاصيل الأقساط المستلمة والمستحقة.</div><button class='btn' onclick='showSection(""installments"")'>عرض التقرير</button></div>
  <div class='report-card'><div class='report-title'>إجمالي الأرباح</div><div class='report-desc'>حساب صافي الأرباح من جميع العمليات.</div><button class='btn' onclick='showSection(""profits"")'>عرض التقرير</button></div>
  <div class='report-card'><div class='report-title'>تقرير السنة المالية</div><div class='report-desc'>تحليل إجمالي الإيرادات والأقساط والربحية.</div><button class='btn' onclick='showSection(""fiscal"")'>عرض التقرير</button></div>
  <div class='report-card'><div class='report-title'>الأداء الشهري العام</div><div class='report-desc'>ملخص شهري لأداء الاقساط والأرباح والعملاء الجدد.</div><button class='btn' onclick='showSection(""monthlyPerformance"")'>عرض التقرير</button></div>
  <div class='report-card'><div class='report-title'>الزبائن الأكثر التزامًا</div><div class='report-desc'>تصنيف الزبائن الذين سددوا جميع أقساطهم في موعدها.</div><button class='btn' onclick='showSection(""topCommitted"")'>عرض التقرير</button></div>
  <div class='report-card'><div class='report-title'>المبيعات النقدية</div><div class='report-desc'>عرض تفاصيل فواتير البيع النقدي.</div><button class='btn' onclick='showSection(""cashSales"")'>عرض التقرير</button></div>
  <div class='report-card'><div class='report-title'>التقرير التفصيلي للبيع والأقساط</div><div class='report-desc'>يشمل كل عمليات البيع والمواد.</div><button class='btn' onclick='showSection(""combinedSales"")'>عرض التقرير</button></div>
<div class='report-card'><div class='report-title'>تقرير الخسائر</div><div class='report-desc'>المواد التي تم بيعها بخسارة.</div><button class='btn' onclick='showSection(""lossReport"")'>عرض التقرير</button></div>
  <div class='report-card'><div class='report-title'>تقرير مفصل لكل زبون</div><div class='report-desc'>عدد القروض والأقساط والمدفوع والمتأخر.</div><button class='btn' onclick='showSection(""detailedCustomers"")'>عرض التقرير</button></div>
  <div class='report-card'><div class='report-title'>ملخص القروض</div><div class='report-desc'>عرض المبلغ الكلي، المتبقي، وعدد البطاقات.</div><button class='btn' onclick='showSection(""loanSummary"")'>عرض التقرير</button></div>
  <div class='report-card'><div class='report-title'>مبيعات اليوم (أقساط)</div><div class='report-desc'>عرض تفاصيل المبيعات التي تمت اليوم عبر الأقساط فقط.</div><button class='btn' onclick='showSection(""todayLoanSales"")'>عرض التقرير</button></div>
  <div class='report-card'><div class='report-title'>مبيعات اليوم (نقدي)</div><div class='report-desc'>عرض تفاصيل المبيعات النقدية التي تمت اليوم فقط.</div><button class='btn' onclick='showSection(""todayCashSales"")'>عرض التقرير</button></div>
</div>
<div id='sales' class='section-content'>
  <div class='section-header'>
    <h2>تقرير المبيعات</h2>
    <button class='btn btn-print no-print' onclick='printSection(""sales"")'>🖨️ طباعة التقرير</button>
  </div>
  {{SALES_REPORT}}
</div>
<div id='installments' class='section-content'>
  <div class='section-header'>
    <h2>تقرير الأقساط المدفوعة والمتأخرة</h2>
    <button class='btn btn-print no-print' onclick='printSection(""installments"")'>🖨️ طباعة التقرير</button>
  </div>
  {{INSTALLMENTS_REPORT}}
</div>
<div id='profits' class='section-content'>
  <div class='section-header'>
    <h2>تقرير إجمالي الأرباح</h2>
    <button class='btn btn-print no-print' onclick='printSection(""profits"")'>🖨️ طباعة التقرير</button>
  </div>
  {{PROFITS_REPORT}}
</div>
<div id='fiscal' class='section-content'>
  <div class='section-header'>
    <h2>تقرير السنة المالية</h2>
    <button class='btn btn-print no-print' onclick='printSection(""fiscal"")'>🖨️ طباعة التقرير</button>
  </div>
  {{FISCAL_REPORT}}
</div>
    <div id='monthlyPerformance' class='section-content'>
      <div class='section-header'>
        <h2>تقرير الأداء الشهري العام</h2>
        <button class='btn btn-print no-print' onclick='printSection(""monthlyPerformance"")'>🖨️ طباعة التقرير</button>
      </div>
      {{MONTHLY_PERFORMANCE}}
    </div>
    <div id='topCommitted' class='section-content'>
      <div class='section-header'>
        <h2>تقرير الزبائن الأكثر التزامًا</h2>
        <button class='btn btn-print no-print' onclick='printSection(""topCommitted"")'>🖨️ طباعة التقرير</button>
      </div>
      {{TOP_COMMITTED}}
    </div>
    <div id='cashSales' class='section-content'>
      <div class='section-header'>
        <h2>تقرير المبيعات النقدية</h2>
        <button class='btn btn-print no-print' onclick='printSection(""cashSales"")'>🖨️ طباعة التقرير</button>
      </div>
  {{CASH_SALES_REPORT}}
</div>
<div id='combinedSales' class='section-content'>
  <div class='section-header'>
    <h2>تقرير البيع والأقساط التفصيلي</h2>
    <button class='btn btn-print no-print' onclick='printSection(""combinedSales"")'>🖨️ طباعة التقرير</button>
  </div>
  {{COMBINED_SALES_REPORT}}
</div>
<div id='lossReport' class='section-content'>
  <div class='section-header'>
    <h2>تقرير الخسائر</h2>
    <button class='btn btn-print no-print' onclick='printSection(""lossReport"")'>🖨️ طباعة التقرير</button>
  </div>
  {{LOSS_REPORT}}
</div>
<div id='detailedCustomers' class='section-content'>
  <div class='section-header'>
    <h2>تقرير مفصل لكل زبون</h2>
    <button class='btn btn-print no-print' onclick='printSection(""detailedCustomers"")'>🖨️ طباعة التقرير</button>
    <button class='btn no-print' onclick='window.chrome.webview.postMessage(""loadCustomerReport"")'>🔄 تحديث التقرير</button>
    <button class='btn no-print' onclick='exportToExcel()'>📥 تصدير إلى Excel</button>
  </div>
  {{DETAILED_CUSTOMERS}}
</div>
  <div id='loanSummary' class='section-content'>
    <div class='section-header'>
      <h2>ملخص القروض</h2>
      <button class='btn btn-print no-print' onclick='printSection(""loanSummary"")'>🖨️ طباعة التقرير</button>
    </div>
    {{LOAN_SUMMARY}}
  </div>
  <div id='todayLoanSales' class='section-content'>
    <div class='section-header'>
      <h2>تقرير مبيعات اليوم (أقساط فقط)</h2>
      <button class='btn btn-print no-print' onclick='printSection(""todayLoanSales"")'>🖨️ طباعة التقرير</button>
    </div>
    {{TODAY_LOAN_SALES}}
  </div>
  <div id='todayCashSales' class='section-content'>
    <div class='section-header'>
      <h2>تقرير مبيعات اليوم (نقدي فقط)</h2>
      <button class='btn btn-print no-print' onclick='printSection(""todayCashSales"")'>🖨️ طباعة التقرير</button>
    </div>
    {{TODAY_CASH_SALES_REPORT}}
  </div>
</div></body></html>"
    End Function
    ''' <summary>
    ''' Lists every loan and cash item line plus invoice gap rows, newest first, and totals
    ''' purchases, sales and profit in .NET while reading. The left joins to add_item keep lines
    ''' without a catalog item and name them from the line's own MaterialName. Gap rows left-join
    ''' the items total, so an invoice with no item lines gets a gap row for its whole TotalAmount,
    ''' with CountsAsProfit 0. Example: items worth 100,000 billed at 95,000 add 100,000 and -5,000
    ''' to sales, 95,000 in all.
    ''' </summary>
    Private Function GetCombinedSalesReportHtml() As String
        Dim html As New StringBuilder()
        Dim totalPurchases As Decimal = 0
        Dim totalSales As Decimal = 0
        Dim totalProfits As Decimal = 0
        ' Set when any row reaches the sales total without a known cost. That is either a line
        ' with no purchase price at either level, or the gap row of an invoice without item lines.
        ' It adds an explanatory note under the totals.
        Dim hasItemSaleAmounts As Boolean = False

        ' The cash Quantity is cast to DECIMAL(18,2). Difference rows leave quantity and both
        ' prices NULL, so their cells show dashes. The ORDER BY sorts the whole union, newest
        ' first.
        Dim query As String = "
            SELECT N'نقدي' AS SaleType, S.SaleDate AS Date, ISNULL(A.MaterialName, SI.MaterialName) AS MaterialName,
                   CAST(SI.Quantity AS DECIMAL(18,2)) AS Quantity, ISNULL(SI.PurchasePrice, A.purchasePrice) AS purchasePrice, SI.UnitPrice,
                   SI.Quantity * SI.UnitPrice AS LineTotal, 0 AS CountsAsProfit
            FROM Sales S
            JOIN SalesItems SI ON S.SaleID = SI.SaleID
            LEFT JOIN add_item A ON SI.ItemID = A.id
            UNION ALL
            SELECT N'أقساط', L.PurchaseDate, ISNULL(A.MaterialName, LI.MaterialName),
                   LI.Quantity, ISNULL(LI.PurchasePrice, A.purchasePrice), LI.UnitPrice,
                   LI.Quantity * LI.UnitPrice, 0
            FROM Loans L
            JOIN LoanItems LI ON L.LoanID = LI.LoanID
            LEFT JOIN add_item A ON LI.ItemID = A.id
            UNION ALL
            SELECT N'نقدي', S.SaleDate, N'فرق إجمالي الفاتورة', NULL, NULL, NULL,
                   S.TotalAmount - ISNULL(T.ItemsTotal, 0), CASE WHEN T.ItemsTotal IS NULL THEN 0 ELSE 1 END
            FROM Sales S
            LEFT JOIN (SELECT SaleID, SUM(Quantity * UnitPrice) AS ItemsTotal FROM SalesItems GROUP BY SaleID) T
                   ON T.SaleID = S.SaleID
            WHERE ABS(S.TotalAmount - ISNULL(T.ItemsTotal, 0)) >= 0.01
            UNION ALL
            SELECT N'أقساط', L.PurchaseDate, N'فرق إجمالي الفاتورة', NULL, NULL, NULL,
                   L.TotalAmount - ISNULL(T.ItemsTotal, 0), CASE WHEN T.ItemsTotal IS NULL THEN 0 ELSE 1 END
            FROM Loans L
            LEFT JOIN (SELECT LoanID, SUM(Quantity * UnitPrice) AS ItemsTotal FROM LoanItems GROUP BY LoanID) T
                   ON T.LoanID = L.LoanID
            WHERE ABS(L.TotalAmount - ISNULL(T.ItemsTotal, 0)) >= 0.01
            ORDER BY Date DESC"

        Using con As New SqlConnection(connectionString)
            con.Open()
            Using cmd As New SqlCommand(query, con)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        ' LineTotal must not be NULL, because Convert.ToDecimal throws on DBNull
                        ' and the whole page load stops.
                        Dim lineTotal As Decimal = Convert.ToDecimal(reader("LineTotal"))
                        Dim lineProfit As Object = DBNull.Value

                        ' Every row adds to the sales total, whichever branch below then handles
                        ' its profit.
                        totalSales += lineTotal
                        ' Only an invoice-difference row on an invoice that has item lines sets
                        ' CountsAsProfit. Its whole amount is profit: a negative value is a
                        ' discount and a positive one a markup.
                        If Convert.ToInt32(reader("CountsAsProfit")) = 1 Then
                            lineProfit = lineTotal
                            totalProfits += lineTotal
                        ElseIf IsDBNull(reader("purchasePrice")) Then
                            ' Such a row keeps lineProfit as DBNull, so its profit cell shows a
                            ' dash and the purchase and profit totals leave it out.
                            hasItemSaleAmounts = True
                        Else
                            Dim purchasePrice As Decimal = Convert.ToDecimal(reader("purchasePrice"))
                            Dim quantity As Decimal = Convert.ToDecimal(reader("Quantity"))
                            ' Example: 2 units sold at 50,000 that cost 40,000 give a line total
                            ' of 100,000, purchases of 80,000 and a profit of 20,000.
                            lineProfit = lineTotal - (purchasePrice * quantity)
                            totalPurchases += purchasePrice * quantity
                            totalProfits += lineTotal - (purchasePrice * quantity)
                        End If

                        html.Append("<tr>")
                        html.Append("<td>" & reader("SaleType") & "</td>")
                        html.Append("<td>" & CDate(reader("Date")).ToString("yyyy/MM/dd") & "</td>")
                        html.Append("<td>" & HtmlText(reader("MaterialName")) & "</td>")
                        ' Cash quantities are DECIMAL(18,2) and print with two decimals, such as
                        ' 2.00. Loan quantities print in their column's own type.
                        html.Append("<td>" & If(IsDBNull(reader("Quantity")), "--", reader("Quantity").ToString()) & "</td>")
                        html.Append("<td>" & MoneyOrDash(reader("purchasePrice")) & "</td>")
                        html.Append("<td>" & MoneyOrDash(reader("UnitPrice")) & "</td>")
                        html.Append("<td>" & FormatCurrency(lineTotal) & "</td>")
                        html.Append("<td>" & MoneyOrDash(lineProfit) & "</td>")
                        html.Append("</tr>")
                    End While
                End Using
            End Using
        End Using

        Dim summaryHtml As New StringBuilder()
        summaryHtml.Append("<div style='margin-bottom: 20px; font-weight: bold; font-size: 16px; color: #007bff;'>")
        summaryHtml.Append("📦 إجمالي المشتريات: " & FormatCurrency(totalPurchases) &
                           " | 💰 إجمالي المبيعات: " & FormatCurrency(totalSales) &
                           " | 📈 الربح الكلي: " & FormatCurrency(totalProfits))
        If hasItemSaleAmounts Then
            summaryHtml.Append("<br><small>الربح للمواد المخزنية ومعه خصم أو زيادة إجمالي الفاتورة. المواد اليدوية تدخل في المبيعات وحدها.</small>")
        End If
        summaryHtml.Append("</div>")

        summaryHtml.Append("<table><tr><th>نوع العملية</th><th>التاريخ</th><th>اسم المادة</th><th>الكمية</th><th>سعر الشراء</th><th>سعر البيع</th><th>الإجمالي</th><th>الربح</th></tr>")
        ' Rows are built before the totals are known, so the summary and the table header go in
        ' front of them.
        summaryHtml.Append(html.ToString())
        summaryHtml.Append("</table>")

        Return summaryHtml.ToString()
    End Function

    ''' <summary>
    ''' Lists item lines sold below cost, where cost is the stored line price or, failing that, the
    ''' item's current price. The inner joins to add_item leave out manual lines. The WHERE leaves
    ''' out any line whose cost is NULL at both levels, since a comparison with NULL is never true.
    ''' Example: 3 units costing 60,000 sold at 55,000 lose (60,000 - 55,000) * 3 = 15,000.
    ''' </summary>
    Private Function GetLossReportHtml() As String
        Dim html As New StringBuilder()
        Dim totalLoss As Decimal = 0

        html.Append("<div style='margin-bottom: 20px; font-weight: bold; font-size: 16px; color: red;'>")
        ' The total is written as a placeholder first and filled in after every row has been
        ' summed, so it can appear above the table.
        html.Append("🔻 إجمالي الخسائر: {{TOTAL_LOSS}}")
        html.Append("</div>")

        html.Append("<table><tr><th>نوع العملية</th><th>التاريخ</th><th>اسم المادة</th><th>الكمية</th><th>سعر الشراء</th><th>سعر البيع</th><th>الخسارة</th></tr>")

        Dim query As String = "
        SELECT N'نقدي' AS SaleType, S.SaleDate AS Date, A.MaterialName, SI.Quantity,
               ISNULL(SI.PurchasePrice, A.purchasePrice) AS purchasePrice, SI.UnitPrice,
               ((ISNULL(SI.PurchasePrice, A.purchasePrice) - SI.UnitPrice) * SI.Quantity) AS LossAmount,
               CASE WHEN SI.PurchasePrice IS NULL THEN 1 ELSE 0 END AS EstimatedCost
        FROM Sales S
        JOIN SalesItems SI ON S.SaleID = SI.SaleID
        JOIN add_item A ON SI.ItemID = A.id
        WHERE SI.UnitPrice < ISNULL(SI.PurchasePrice, A.purchasePrice)

        UNION ALL

        SELECT N'أقساط' AS SaleType, L.PurchaseDate AS Date, A.MaterialName, LI.Quantity,
               ISNULL(LI.PurchasePrice, A.purchasePrice), LI.UnitPrice,
               ((ISNULL(LI.PurchasePrice, A.purchasePrice) - LI.UnitPrice) * LI.Quantity) AS LossAmount,
               CASE WHEN LI.PurchasePrice IS NULL THEN 1 ELSE 0 END
        FROM Loans L
        JOIN LoanItems LI ON L.LoanID = LI.LoanID
        JOIN add_item A ON LI.ItemID = A.id
        WHERE LI.UnitPrice < ISNULL(LI.PurchasePrice, A.purchasePrice)

        ORDER BY Date DESC"

        Using con As New SqlConnection(connectionString)
            con.Open()
            Using cmd As New SqlCommand(query, con)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        ' A NULL LossAmount, such as one from a NULL Quantity, counts as 0 loss.
                        Dim lossAmount As Decimal = If(IsDBNull(reader("LossAmount")), 0D, Convert.ToDecimal(reader("LossAmount")))
                        totalLoss += lossAmount

                        html.Append("<tr>")
                        html.Append("<td>" & reader("SaleType") & "</td>")
                        html.Append("<td>" & CDate(reader("Date")).ToString("yyyy/MM/dd") & "</td>")
                        html.Append("<td>" & HtmlText(reader("MaterialName")) & "</td>")
                        html.Append("<td>" & reader("Quantity") & "</td>")
                        ' When the line has no stored purchase price, the item's current price
                        ' stands in as the cost, and the cell is marked to say so.
                        Dim estimatedNote As String = If(Convert.ToInt32(reader("EstimatedCost")) = 1, " (السعر الحالي)", "")
                        html.Append("<td>" & FormatCurrency(reader("purchasePrice")) & estimatedNote & "</td>")
                        html.Append("<td>" & FormatCurrency(reader("UnitPrice")) & "</td>")
                        html.Append("<td style='color:red;font-weight:bold'>" & FormatCurrency(lossAmount) & "</td>")
                        html.Append("</tr>")
                    End While
                End Using
            End Using
        End Using

        html.Append("</table>")
        ' Replace runs once on the finished text and swaps the single token for the summed total.
        Return html.ToString().Replace("{{TOTAL_LOSS}}", FormatCurrency(totalLoss))
    End Function

    ''' <summary>
    ''' Joins each customer's loans to their installments, then groups by trimmed name and phone.
    ''' COUNT(DISTINCT L.LoanID) undoes the repeat of a loan once per installment.
    ''' COUNT(I.InstallmentID) skips the NULL row the left join makes for a loan without
    ''' installments. Example: a loan with 3 installments and one with none give 4 joined rows, 2
    ''' loans and 3 installments. Late here means unpaid and past due only. Unlike in the top
    ''' committed report, installments paid late are not counted.
    ''' </summary>
    Private Function GetDetailedCustomerReportHtml() As String
        Dim html As New StringBuilder()
        ' exportToExcel looks up this table id, so the two must change together.
        html.Append("<table id='detailedCustomerTable'><tr><th>اسم الزبون</th><th>الهاتف</th><th>عدد القروض</th><th>عدد الأقساط</th><th>الأقساط المدفوعة</th><th>المتأخرة حالياً</th><th>المبلغ المدفوع</th></tr>")

        Using con As New SqlConnection(connectionString)
            con.Open()
            Dim query As String = "
        SELECT LTRIM(RTRIM(C.Name)) AS Name, LTRIM(RTRIM(ISNULL(C.Phone, N''))) AS Phone,
               COUNT(DISTINCT L.LoanID) AS LoanCount,
               COUNT(I.InstallmentID) AS TotalInstallments,
               SUM(CASE WHEN I.Status = N'مدفوع' THEN 1 ELSE 0 END) AS PaidInstallments,
               SUM(CASE WHEN ISNULL(I.Status, N'') <> N'مدفوع' AND I.DueDate < CAST(GETDATE() AS DATE) THEN 1 ELSE 0 END) AS LateInstallments,
               SUM(ISNULL(I.PaidAmount, 0)) AS PaidAmount
        FROM Customers C
        JOIN Loans L ON C.CustomerID = L.CustomerID
        LEFT JOIN Installments I ON L.LoanID = I.LoanID
        GROUP BY LTRIM(RTRIM(C.Name)), LTRIM(RTRIM(ISNULL(C.Phone, N'')))
        ORDER BY Name, Phone"


            Using cmd As New SqlCommand(query, con)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        html.Append("<tr>")
                        html.Append("<td>" & HtmlText(reader("Name")) & "</td>")
                        html.Append("<td>" & HtmlText(reader("Phone")) & "</td>")
                        html.Append("<td>" & reader("LoanCount") & "</td>")
                        html.Append("<td>" & reader("TotalInstallments") & "</td>")
                        html.Append("<td>" & reader("PaidInstallments") & "</td>")
                        html.Append("<td>" & reader("LateInstallments") & "</td>")
                        html.Append("<td>" & FormatCurrency(reader("PaidAmount")) & "</td>")
                        html.Append("</tr>")
                    End While
                End Using
            End Using
        End Using

        html.Append("</table>")

        ' JavaScript for exporting this table
        html.Append("
    <script>
      function exportToExcel() {
        let table = document.getElementById('detailedCustomerTable').outerHTML;
        let dataUri = 'data:application/vnd.ms-excel;charset=utf-8,' + encodeURIComponent(table);
        let link = document.createElement('a');
        link.href = dataUri;
        link.download = 'تفاصيل_الزبائن.xls';
        document.body.appendChild(link);
        link.click();
        document.body.removeChild(link);
      }
    </script>
    ")

        Return html.ToString()
    End Function
    ''' <summary>
    ''' Shows one row per loan bought on the server's current date, so a customer with two loans
    ''' today appears twice. The total sale is the loan's TotalAmount. The total purchase sums
    ''' quantity times cost and is NULL, shown as a dash, when no line has a cost. Profit is item
    ''' profit plus the gap between TotalAmount and the items total. Example: items of 100,000 with
    ''' 20,000 profit, billed at 95,000, give 15,000. With no costed line and no gap, Profit is NULL
    ''' and shows a dash.
    ''' </summary>
    Private Function GetTodayLoanSalesReportHtml() As String
        Dim html As New StringBuilder()
        html.Append("<table><tr><th>اسم الزبون</th><th>المواد المباعة</th><th>سعر الشراء الكلي</th><th>سعر البيع الكلي</th><th>الربح</th></tr>")

        Using con As New SqlConnection(connectionString)
            con.Open()

            ' The FOR XML PATH('') subquery joins the loan's lines into one string, giving each
            ' line its name, a multiplication sign and its quantity, followed by a comma and a
            ' space. The lines follow LoanItems Id order. Its output already has XML characters
            ' such as & escaped as entities.
            Dim query As String = "
        SELECT 
            C.Name AS CustomerName,
            (
                SELECT ISNULL(A.MaterialName, LI2.MaterialName) + N' × ' + CAST(LI2.Quantity AS VARCHAR) + ', '
                FROM LoanItems LI2
                LEFT JOIN add_item A ON LI2.ItemID = A.id
                WHERE LI2.LoanID = L.LoanID
                ORDER BY LI2.Id
                FOR XML PATH('')
            ) AS SoldItems,
            SUM(ISNULL(LI.PurchasePrice, A.purchasePrice) * LI.Quantity) AS TotalPurchase,
            L.TotalAmount AS TotalSale,
            CASE WHEN SUM((LI.UnitPrice - ISNULL(LI.PurchasePrice, A.purchasePrice)) * LI.Quantity) IS NULL
                      AND L.TotalAmount = SUM(LI.UnitPrice * LI.Quantity) THEN NULL
                 ELSE ISNULL(SUM((LI.UnitPrice - ISNULL(LI.PurchasePrice, A.purchasePrice)) * LI.Quantity), 0)
                      + L.TotalAmount - SUM(LI.UnitPrice * LI.Quantity)
            END AS Profit
        FROM Loans L
        JOIN Customers C ON L.CustomerID = C.CustomerID
        JOIN LoanItems LI ON L.LoanID = LI.LoanID
        LEFT JOIN add_item A ON LI.ItemID = A.id
        WHERE CAST(L.PurchaseDate AS DATE) = CAST(GETDATE() AS DATE)
        GROUP BY C.Name, L.LoanID, L.TotalAmount
        ORDER BY C.Name
        "

            Using cmd As New SqlCommand(query, con)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        html.Append("<tr>")
                        html.Append("<td>" & HtmlText(reader("CustomerName")) & "</td>")
                        ' TrimEnd removes the comma and space left after the last item. The text
                        ' goes in without HtmlText because it is already entity-escaped.
                        html.Append("<td>" & reader("SoldItems").ToString().TrimEnd(" "c, ","c) & "</td>")
                        html.Append("<td>" & MoneyOrDash(reader("TotalPurchase")) & "</td>")
                        html.Append("<td>" & FormatCurrency(reader("TotalSale")) & "</td>")
                        html.Append("<td>" & MoneyOrDash(reader("Profit")) & "</td>")
                        html.Append("</tr>")
                    End While
                End Using
            End Using
        End Using

        html.Append("</table>")
        Return html.ToString()
    End Function

    ''' <summary>
    ''' Lists today's cash sales by the free-text CustomerName on Sales, with one row per customer
    ''' and material. Each customer also gets one gap row summing the TotalAmount-minus-items gaps
    ''' of their invoices today. A gap row has a NULL purchase, shown as a dash, and puts the gap in
    ''' both sale and profit. Lines without an add_item match are not listed, though their amount
    ''' still counts in the items total behind the gap.
    ''' </summary>
    Private Function GetTodayCashSalesReportHtml() As String
        Dim html As New StringBuilder()
        html.Append("<table><tr><th>اسم الزبون</th><th>المادة</th><th>سعر الشراء الكلي</th><th>سعر البيع الكلي</th><th>الربح</th></tr>")

        Using con As New SqlConnection(connectionString)
            con.Open()
            ' ORDER BY 1, 3 DESC, 2 sorts by customer, then by total purchase from high to low.
            ' SQL Server sorts NULL lowest, so each customer's gap row follows their material
            ' rows. Example: purchases of 80,000 and 40,000 appear in that order, then the gap
            ' row.
            Dim query As String = "
        SELECT 
            S.CustomerName,
            A.MaterialName,
            SUM(SI.Quantity * ISNULL(SI.PurchasePrice, A.purchasePrice)) AS TotalPurchase,
            SUM(SI.Quantity * SI.UnitPrice) AS TotalSale,
            SUM((SI.UnitPrice - ISNULL(SI.PurchasePrice, A.purchasePrice)) * SI.Quantity) AS Profit
        FROM Sales S
        JOIN SalesItems SI ON S.SaleID = SI.SaleID
        JOIN add_item A ON SI.ItemID = A.id
        WHERE CAST(S.SaleDate AS DATE) = CAST(GETDATE() AS DATE)
        GROUP BY S.CustomerName, A.MaterialName
        UNION ALL
        SELECT S.CustomerName, N'فرق إجمالي الفاتورة', NULL,
               SUM(S.TotalAmount - T.ItemsTotal), SUM(S.TotalAmount - T.ItemsTotal)
        FROM Sales S
        JOIN (SELECT SaleID, SUM(Quantity * UnitPrice) AS ItemsTotal FROM SalesItems GROUP BY SaleID) T ON T.SaleID = S.SaleID
        WHERE CAST(S.SaleDate AS DATE) = CAST(GETDATE() AS DATE) AND ABS(S.TotalAmount - T.ItemsTotal) >= 0.01
        GROUP BY S.CustomerName
        ORDER BY 1, 3 DESC, 2
        "

            Using cmd As New SqlCommand(query, con)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        html.Append("<tr>")
                        html.Append("<td>" & HtmlText(reader("CustomerName")) & "</td>")
                        html.Append("<td>" & HtmlText(reader("MaterialName")) & "</td>")
                        html.Append("<td>" & MoneyOrDash(reader("TotalPurchase")) & "</td>")
                        html.Append("<td>" & FormatCurrency(reader("TotalSale")) & "</td>")
                        html.Append("<td>" & FormatCurrency(reader("Profit")) & "</td>")
                        html.Append("</tr>")
                    End While
                End Using
            End Using
        End Using

        html.Append("</table>")
        Return html.ToString()
    End Function

    ''' <summary>
    ''' Await resumes on the UI thread, so attaching the handler and loading the page both run on
    ''' the form's thread.
    ''' </summary>
    Private Async Sub frmReports_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' CoreWebView2 exists only after this completes, so the handler can be attached only
            ' afterwards. A failure here or in any report query ends in the message box.
            Await WebView21.EnsureCoreWebView2Async()
            AddHandler WebView21.CoreWebView2.WebMessageReceived, AddressOf WebMessageReceived
            LoadAndRender()
        Catch ex As Exception
            ' Only the exception's Message is shown, after the fixed prefix, and no detail of
            ' which report failed.
            MessageBox.Show("فشل في تحميل التقرير: " & ex.Message)
        End Try
    End Sub
End Class
