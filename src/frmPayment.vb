''' <summary>
''' Lists every open installment whatever its due date, and lets staff settle one in full from its
''' row. The payment itself is the one shared with frmUnpaidLoans and frmOverdueLoans.
''' </summary>
Public Class frmPayment

    ''' <summary>
    ''' The same connection string is passed to frmUnpaidLoans.PayInstallmentInFull, so the listing
    ''' and the payment work on one database.
    ''' </summary>
    Private connectionString As String = "Server=.;Database=Welbedor_pro;Integrated Security=True;"

    ' توليد صفوف HTML لجميع الاقساط غير المسددة
    Private Function GenerateHtmlFromDatabase() As String
        ' Holds only the table rows; GetHtmlTemplate places them inside the tbody.
        Dim sb As New System.Text.StringBuilder()
        ' The total adds up the remaining balances of the listed rows.
        Dim total As Decimal = 0

        ' One connection serves the whole listing and is closed before the page text is built.
        Using con As New SqlClient.SqlConnection(connectionString)
            con.Open()

            ' The same open condition as the payment UPDATE, with no date limit. The earliest due
            ' date comes first.
            Dim query As String = $"
    SELECT
        i.InstallmentID,
        c.Name AS CustomerName,
        i.Amount AS InstallmentAmount,
        ISNULL(i.PaidAmount, 0) AS PaidAmount,
        i.Status,
        i.DueDate
    FROM Installments i
    INNER JOIN Loans l ON i.LoanID = l.LoanID
    INNER JOIN Customers c ON l.CustomerID = c.CustomerID
    WHERE {frmUnpaidLoans.OpenInstallmentCondition}
    ORDER BY i.DueDate, i.InstallmentID"

            Using cmd As New SqlClient.SqlCommand(query, con)
                Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
                    ' Each record becomes one tr with five cells in a fixed order: name,
                    ' remaining, due date, status, button. The page script reads the cells by
                    ' position, so the order must not change.
                    While reader.Read()
                        ' payLoan reads cells by index (0 name, 1 amount, 3 status).
                        Dim customerName As String = reader("CustomerName").ToString()
                        Dim installmentAmount As Decimal = Convert.ToDecimal(reader("InstallmentAmount"))
                        ' ISNULL in the query turns a missing PaidAmount into 0, so this
                        ' conversion never meets DBNull. For example, an installment of 600 with
                        ' nothing paid gives a remaining of 600.
                        Dim paidAmount As Decimal = Convert.ToDecimal(reader("PaidAmount"))
                        ' An installment of 250 with 100 paid shows 150. That same remaining goes
                        ' into the row tag and into the total.
                        Dim remainingAmount As Decimal = installmentAmount - paidAmount
                        Dim dueDate As String = CDate(reader("DueDate")).ToString("yyyy-MM-dd")

                        ' For rows of 600 and 150, the total is 750.
                        total += remainingAmount

                        ' payLoan reads row.dataset.id and row.dataset.remaining, so it expects
                        ' both values on the tag built here.
                        sb.AppendLine(frmUnpaidLoans.OpenRowTag(Convert.ToInt32(reader("InstallmentID")), remainingAmount))
                        ' The name is HTML-encoded so that markup in it stays plain text. payLoan
                        ' reads innerText, which gives back the decoded name for the confirm box
                        ' and the message.
                        sb.AppendLine($"<td>{Net.WebUtility.HtmlEncode(customerName)}</td>")
                        ' The format is for display only, such as 1234.5 shown as 1,234.5. The
                        ' amount sent back comes from data-remaining, not from this cell.
                        sb.AppendLine($"<td>{remainingAmount:#,0.##}</td>")
                        sb.AppendLine($"<td>{dueDate}</td>")
                        ' The status cell is the fourth one (index 3), which payLoan overwrites
                        ' after confirmation.
                        sb.AppendLine($"<td>{frmUnpaidLoans.OpenStatusText(reader("Status").ToString(), installmentAmount, paidAmount)}</td>")
                        sb.AppendLine("<td><button onclick='payLoan(this)'>تسديد قسط</button></td>")
                        sb.AppendLine("</tr>")
                    End While
                End Using
            End Using
        End Using

        ' The total is passed as a number; the template writes it once in invariant form for the
        ' script and once formatted for display.
        Return GetHtmlTemplate(sb.ToString(), total)
    End Function

    ' التعامل مع رسائل الويبوفيو (تسديد قسط)
    Private Sub WebView2_WebMessageReceived(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2WebMessageReceivedEventArgs)
        ' Expected message: action, installmentId as a JSON number, remaining as a string, and
        ' name. Any other action is ignored.
        Dim message = System.Text.Json.JsonDocument.Parse(e.WebMessageAsJson).RootElement

        If message.GetProperty("action").GetString() = "markPaid" Then
            ' GetInt32 needs a JSON number, which payLoan supplies with Number(row.dataset.id).
            Dim installmentId As Integer = message.GetProperty("installmentId").GetInt32()
            Dim customerName As String = message.GetProperty("name").GetString()
            ' data-remaining is written with the invariant culture and parsed back the same way.
            Dim remaining As Decimal = Decimal.Parse(message.GetProperty("remaining").GetString(), Globalization.CultureInfo.InvariantCulture)

            ' Both the id and the remaining amount the user saw are handed on to the payment.
            UpdateInstallmentStatus(installmentId, customerName, remaining)
        End If
    End Sub

    ' تسديد القسط كاملاً ثم إعادة عرض القائمة من قاعدة البيانات
    Private Sub UpdateInstallmentStatus(installmentId As Integer, customerName As String, shownRemaining As Decimal)
        Try
            ' This call gets the same connection string and the remaining amount shown on the row.
            frmUnpaidLoans.PayInstallmentInFull(connectionString, installmentId, shownRemaining)
            ' The success message appears only if the payment call returned without an exception.
            MessageBox.Show($"تم تحديث حالة القسط للزبون ({customerName}) إلى مدفوع", "نجاح", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            MessageBox.Show("حدث خطأ أثناء تحديث حالة القسط: " & ex.Message)
        End Try

        ' The page is rebuilt whether or not the payment went through, so it shows the stored state.
        Try
            ' The page has already marked the row paid, removed its button and lowered the total.
            ' The rebuild replaces those page-side changes with what the database holds.
            WebView21.NavigateToString(GenerateHtmlFromDatabase())
        Catch ex As Exception
            MessageBox.Show("فشل في تحميل الصفحة: " & ex.Message)
        End Try
    End Sub

    Private Function GetHtmlTemplate(rows As String, total As Decimal) As String
        ' Because this is an interpolated string, the braces in the CSS and JavaScript are
        ' doubled; only rows and the two uses of total are filled in. In the script, payLoan
        ' subtracts data-remaining from data-total and rounds to cents, for example 750 - 150 =
        ' 600. It updates the page before posting markPaid.
        Return $"
<!DOCTYPE html>
<html lang='ar' dir='rtl'>
<head>
  <meta charset='UTF-8'>
  <title>تسديد قسط</title>
  <meta name='viewport' content='width=device-width, initial-scale=1.0'>
  <style>
    body {{
      font-family: 'Segoe UI', sans-serif;
      background-color: #f4f4f4;
      padding: 20px;
    }}
    h2 {{
      text-align: center;
      margin-bottom: 20px;
    }}
    .card-table {{
      width: 100%;
      border-collapse: collapse;
      margin-top: 20px;
      background-color: white;
      border-radius: 10px;
      overflow: hidden;
      box-shadow: 0 2px 8px rgba(0,0,0,0.1);
    }}
    .card-table th, .card-table td {{
      border: 1px solid #ccc;
      padding: 10px;
      text-align: center;
    }}
    .card-table th {{
      background-color: #28a745;
      color: white;
    }}
    .card-table button {{
      padding: 6px 12px;
      background-color: #28a745;
      color: white;
      border: none;
      border-radius: 5px;
      cursor: pointer;
    }}
    .summary {{
      margin-top: 20px;
      padding: 15px;
      background-color: #fff;
      border-radius: 10px;
      box-shadow: 0 2px 6px rgba(0,0,0,0.1);
      font-weight: bold;
      text-align: center;
    }}
  </style>
</head>
<body>

  <h2>تسديد قسط - جميع الاقساط غير المسددة</h2>

  <table class='card-table'>
    <thead>
      <tr>
        <th>اسم الزبون</th>
        <th>المبلغ المتبقي</th>
        <th>تاريخ الاستحقاق</th>
        <th>الحالة</th>
        <th>الإجراء</th>
      </tr>
    </thead>
    <tbody>
      {rows}
    </tbody>
  </table>

  <div class='summary'>
    إجمالي المبالغ غير المسددة: <span id='totalUnpaid' data-total='{total.ToString(Globalization.CultureInfo.InvariantCulture)}'>{total:#,0.##}</span> د.ع
  </div>

  <script>
    function payLoan(button) {{
      const row = button.closest('tr');
      const name = row.cells[0].innerText;
      const amount = row.cells[1].innerText;
      const dueDate = row.cells[2].innerText;

      if (!confirm('هل أنت متأكد من تسديد القسط للزبون: ' + name + '\nبمبلغ: ' + amount + ' د.ع\nتاريخ الاستحقاق: ' + dueDate + '؟')) {{
        return;
      }}

      // المجموع الجديد يحسب من القيم الأصلية لا من النص المعروض، حتى لا تضيع الكسور
      const totalEl = document.getElementById('totalUnpaid');
      const newTotal = Math.round((Number(totalEl.dataset.total) - Number(row.dataset.remaining)) * 100) / 100;

      row.cells[3].innerText = 'مدفوع';
      button.remove();
      totalEl.dataset.total = newTotal;
      totalEl.innerText = newTotal.toLocaleString('en-US', {{ maximumFractionDigits: 2 }});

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

    ''' <summary>
    ''' The Load handler is Async Sub, so the Try here catches failures that would otherwise escape
    ''' the await.
    ''' </summary>
    Private Async Sub frmPayment_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Await WebView21.EnsureCoreWebView2Async()
            ' CoreWebView2 exists only after EnsureCoreWebView2Async completes. The handler is
            ' attached before the first navigation so that no markPaid message from the page is
            ' lost.
            AddHandler WebView21.CoreWebView2.WebMessageReceived, AddressOf WebView2_WebMessageReceived
            WebView21.NavigateToString(GenerateHtmlFromDatabase())
        Catch ex As Exception
            MessageBox.Show("فشل في تحميل الصفحة: " & ex.Message)
        End Try
    End Sub

End Class
