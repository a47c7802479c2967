' Lists overdue installments in a WebView2 page and lets the user settle one in full.
' GenerateHtmlFromDatabase queries open installments due before today, builds one table row per
' installment plus a total of the remaining amounts, and wraps them with GetHtmlTemplate. A pay
' button posts a markPaid JSON message with the installment ID and the remaining amount stored on
' the row. The handler parses it, UpdateInstallmentStatus hands it to
' frmUnpaidLoans.PayInstallmentInFull, and the page is then rebuilt from the database. The
' open-installment condition, row tag, status text and payment all come from frmUnpaidLoans, so
' both forms share those rules.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Text.Json

Public Class frmOverdueLoans

    Private connectionString As String = "Server=.;Database=Welbedor_pro;Integrated Security=True;"

    ' توليد صفوف HTML للأقساط المتأخرة
    Private Function GenerateHtmlFromDatabase() As String
        ' Rows accumulate here, and the total grows by each row's remaining amount, so the summary
        ' equals the sum of the listed amounts.
        Dim html As New System.Text.StringBuilder()
        Dim totalOverdueAmount As Decimal = 0

        Using con As New SqlConnection(connectionString)
            con.Open()

            ' An unpaid row always counts. A partial row counts only while a balance is left. A
            ' missing PaidAmount is treated as 0.
            ' Only the constant OpenInstallmentCondition is interpolated here. DATEDIFF(day) counts midnight
            ' boundaries, so a due date of yesterday at 23:00 shows as 1 day late. The date-only
            ' comparison keeps items due today off the list. The most overdue rows come first.
            Dim sql As String = $"
SELECT
    i.InstallmentID,
    c.Name AS CustomerName,
    i.Amount AS InstallmentAmount,
    ISNULL(i.PaidAmount, 0) AS PaidAmount,
    i.Status,
    i.DueDate,
    DATEDIFF(day, i.DueDate, GETDATE()) AS DaysLate,
    l.LoanID
FROM Installments i
INNER JOIN Loans l ON i.LoanID = l.LoanID
INNER JOIN Customers c ON l.CustomerID = c.CustomerID
WHERE {frmUnpaidLoans.OpenInstallmentCondition}
  AND CAST(i.DueDate AS DATE) < CAST(GETDATE() AS DATE)
ORDER BY DaysLate DESC, i.DueDate"

            Using cmd As New SqlCommand(sql, con)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        Dim customerName As String = r("CustomerName").ToString()
                        Dim installmentAmount As Decimal = Convert.ToDecimal(r("InstallmentAmount"))
                        Dim paidAmount As Decimal = Convert.ToDecimal(r("PaidAmount"))
                        ' Remaining is what is still owed: an installment of 250,000 with 100,000
                        ' paid lists and totals 150,000. With PaidAmount NULL the query returns 0,
                        ' so the full 250,000 is used.
                        Dim remainingAmount As Decimal = installmentAmount - paidAmount
                        ' Only the date part is displayed. The time stored in DueDate still
                        ' affects the DaysLate value computed in the query.
                        Dim dueDate As String = CDate(r("DueDate")).ToString("yyyy-MM-dd")
                        Dim daysLate As Integer = Convert.ToInt32(r("DaysLate"))
                        ' The second cell shows LoanID. payLoan reads that cell only for its
                        ' confirmation text, while the ID posted back comes from the row's
                        ' data-id.
                        Dim loanID As String = r("LoanID").ToString()

                        totalOverdueAmount += remainingAmount

                        ' payLoan reads row.dataset.id and row.dataset.remaining from this opening
                        ' tag, so the ID and remaining amount passed here are what the markPaid
                        ' message carries back.
                        html.AppendLine(frmUnpaidLoans.OpenRowTag(Convert.ToInt32(r("InstallmentID")), remainingAmount))
                        ' The customer name is free text from the database and is HTML-encoded
                        ' before entering the markup. payLoan reads it back through innerText,
                        ' which returns the decoded text for the message.
                        html.AppendLine($"<td>{WebUtility.HtmlEncode(customerName)}</td>")
                        html.AppendLine($"<td>{loanID}</td>")
                        ' The #,0.## pattern groups thousands and drops trailing zeros: 1234567.50
                        ' shows as 1,234,567.5 and 150000 as 150,000, with separators from the
                        ' current culture. This text is for display only, and the paid amount
                        ' comes from the row tag.
                        html.AppendLine($"<td>{remainingAmount:#,0.##}</td>")
                        html.AppendLine($"<td>{dueDate}</td>")
                        html.AppendLine($"<td class='late-days'>{daysLate} يوم</td>")
                        ' The status text is derived by OpenStatusText from the stored Status and
                        ' both amounts, not from Status alone.
                        html.AppendLine($"<td>{frmUnpaidLoans.OpenStatusText(r("Status").ToString(), installmentAmount, paidAmount)}</td>")
                        ' Passing this gives payLoan the button, from which it finds its row with
                        ' closest('tr').
                        html.AppendLine("<td><button onclick='payLoan(this)' class='pay-button'>تسديد القسط</button></td>")
                        html.AppendLine("</tr>")
                    End While
                End Using
            End Using
        End Using

        ' استدعاء GetHtmlTemplate مع إجمالي المبالغ المتأخرة
        Return GetHtmlTemplate(html.ToString(), totalOverdueAmount)
    End Function

    ' التعامل مع رسائل الويبوفيو (تسديد قسط)
    Private Sub WebView2_WebMessageReceived(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2WebMessageReceivedEventArgs)
        ' The page posts a JavaScript object, so the message arrives as JSON and is read from its
        ' root element. GetProperty throws if a named field is absent.
        Dim json As JsonElement = System.Text.Json.JsonDocument.Parse(e.WebMessageAsJson).RootElement

        If json.GetProperty("action").GetString() = "markPaid" Then
            Dim installmentId As Integer = json.GetProperty("installmentId").GetInt32()
            Dim customerName As String = json.GetProperty("name").GetString()
            ' data-* values reach JavaScript as strings, so remaining is read with GetString and
            ' parsed with the invariant culture. "150000.5" becomes 150000.5 whatever the
            ' machine's regional settings.
            Dim shownRemaining As Decimal = Decimal.Parse(json.GetProperty("remaining").GetString(),
                                                  Globalization.CultureInfo.InvariantCulture)
            ' The amount the user saw at click time is passed along with the ID.
            UpdateInstallmentStatus(installmentId, customerName, shownRemaining)
        End If
    End Sub

    ' تحديث حالة القسط في قاعدة البيانات (تسديد كامل)
    Private Sub UpdateInstallmentStatus(installmentId As Integer, customerName As String, shownRemaining As Decimal)
        Try
            ' The success box is reached only if PayInstallmentInFull returns without throwing.
            ' Any exception lands in the Catch with its message.
            frmUnpaidLoans.PayInstallmentInFull(connectionString, installmentId, shownRemaining)

            MessageBox.Show($"تم تحديث حالة القسط للزبون ({customerName}) إلى مدفوع",
                        "نجاح", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("حدث خطأ أثناء تحديث حالة القسط: " & ex.Message)
        End Try

        Try
            ' The page is rebuilt after success and failure alike. The script already marked the
            ' row paid and removed its button before posting, so reloading replaces that view with
            ' the database state: a settled row leaves the list, and a failed one returns with its
            ' button.
            WebView21.NavigateToString(GenerateHtmlFromDatabase())
        Catch ex As Exception
            MessageBox.Show("فشل في تحميل الصفحة: " & ex.Message)
        End Try
    End Sub
    ' قالب HTML
    Private Function GetHtmlTemplate(rows As String, total As Decimal) As String
        ' Because this is an interpolated string, every literal CSS or script brace is doubled: {{
        ' becomes {, and ${{name}} becomes the JavaScript placeholder ${name}. Only rows and total
        ' are inserted, and the total uses the same #,0.## format as the row amounts.
        Return $"
<!DOCTYPE html>
<html lang='ar' dir='rtl'>
<head>
  <meta charset='UTF-8'>
  <title>الاقساط المتأخرة</title>
  <meta name='viewport' content='width=device-width, initial-scale=1.0'>
  <style>
    body {{
      font-family: 'Segoe UI', Tahoma, Geneva, Verdana, sans-serif;
      background-color: #f5f5f5;
      padding: 20px;
      margin: 0;
    }}
    h2 {{
      text-align: center;
      color: #333;
      margin-bottom: 25px;
    }}
    .card-table {{
      width: 100%;
      border-collapse: collapse;
      margin: 20px 0;
      background-color: white;
      border-radius: 8px;
      overflow: hidden;
      box-shadow: 0 4px 12px rgba(0,0,0,0.1);
    }}
    .card-table th, .card-table td {{
      border: 1px solid #e0e0e0;
      padding: 12px 15px;
      text-align: center;
    }}
    .card-table th {{
      background-color: #2c3e50;
      color: white;
      font-weight: 500;
    }}
    .card-table tr:nth-child(even) {{
      background-color: #f9f9f9;
    }}
    .card-table tr:hover {{
      background-color: #f1f1f1;
    }}
    .late-days {{
      color: #e74c3c;
      font-weight: bold;
    }}
    .pay-button {{
      padding: 8px 16px;
      background-color: #27ae60;
      color: white;
      border: none;
      border-radius: 4px;
      cursor: pointer;
      transition: background-color 0.3s;
    }}
    .pay-button:hover {{
      background-color: #219653;
    }}
    .summary-card {{
      background-color: white;
      border-radius: 8px;
      padding: 15px 25px;
      box-shadow: 0 4px 8px rgba(0,0,0,0.1);
      margin: 25px auto;
      max-width: 400px;
    }}
    .summary-card h3 {{
      margin-top: 0;
      color: #2c3e50;
      border-bottom: 1px solid #eee;
      padding-bottom: 10px;
      text-align: center;
    }}
    .summary-value {{
      font-size: 24px;
      font-weight: bold;
      color: #e74c3c;
      margin: 10px 0;
      text-align: center;
    }}
  </style>
</head>
<body>

  <h2>قائمة الاقساط المتأخرة عن السداد</h2>

  <table class='card-table'>
    <thead>
      <tr>
        <th>اسم الزبون</th>
        <th>رقم القسط</th>
        <th>المبلغ</th>
        <th>تاريخ الاستحقاق</th>
        <th>أيام التأخير</th>
        <th>الحالة</th>
        <th>الإجراء</th>
      </tr>
    </thead>
    <tbody>
      {rows}
    </tbody>
  </table>

  <div class='summary-card'>
    <h3>إجمالي المبالغ المتأخرة</h3>
    <div class='summary-value'>{total:#,0.##} د.ع</div>
  </div>

  <script>
    function payLoan(button) {{
      const row = button.closest('tr');
      const name = row.cells[0].innerText;
      const loanId = row.cells[1].innerText;
      const amount = row.cells[2].innerText;
      const daysLate = row.cells[4].innerText;

      if (!confirm(`هل أنت متأكد من تسديد القسط للزبون: ${{name}}\nرقم القسط: ${{loanId}}\nالمبلغ: ${{amount}}\nأيام التأخير: ${{daysLate}}؟`)) {{
        return;
      }}

      row.cells[5].innerText = 'مدفوع';
      button.remove();

      window.chrome.webview.postMessage({{
        action: 'markPaid',
        installmentId: Number(row.dataset.id),
        remaining: row.dataset.remaining,
        name: name
      }});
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
    ' Form Load
    Private Async Sub frmOverdueLoans_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Initialisation and the first query share one Try, so either failure is reported in the
        ' same message box.
        Try
            Await WebView21.EnsureCoreWebView2Async(Nothing, Nothing)
            ' CoreWebView2 exists only after the Await above, so the handler is attached here, inside
            ' the Try: a failed initialisation ends in the message box and attaches nothing.
            AddHandler WebView21.CoreWebView2.WebMessageReceived, AddressOf WebView2_WebMessageReceived
            ' The HTML is generated and loaded only after the handler is attached, so pay messages
            ' from the first page are handled.
            Dim html As String = GenerateHtmlFromDatabase()
            WebView21.NavigateToString(html)
        Catch ex As Exception
            MessageBox.Show("فشل في تحميل الصفحة: " & ex.Message)
        End Try
    End Sub
End Class
