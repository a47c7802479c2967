' Lists today's open installments (unpaid, or partial with money still owed) from SQL Server as an
' HTML page in a WebView2 control, and settles one when the user clicks its row button. On load
' the form starts WebView2, subscribes to web messages, then builds the page and navigates to it.
' The page's payLoan script updates the row and the total in the page, then posts a markPaid
' message with the installment id and the remaining amount as invariant-culture text. The handler
' passes these to PayInstallmentInFull, which marks the installment paid, updates the loan totals
' and logs a history row in one transaction, and then the page is rebuilt from the database.
' OpenInstallmentCondition is shared by the listing query and the payment update, so both agree on
' which installments are open.
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Net
Imports System.Text
Imports System.Text.Json
Public Class frmUnpaidLoans

    ' ضع هنا سلسلة الاتصال بقاعدة البيانات
    Private connectionString As String = "Server=.;Database=Welbedor_pro;Integrated Security=True;"


    ' شرط القسط المفتوح: لم يُدفع بعد أو دُفع جزء منه
    Friend Const OpenInstallmentCondition As String =
        "(Status = N'غير مدفوع' OR (Status = N'جزئي' AND Amount > ISNULL(PaidAmount, 0)))"

    ''' <summary>
    ''' Builds one table row per open installment due today and sums each remaining amount into
    ''' total, with a null PaidAmount read as 0. For example, amount 100000 with 40000 paid shows
    ''' 60000 and adds 60000 to total. With no matching rows the tbody is empty and total is 0.
    ''' </summary>
    Private Function GenerateHtmlFromDatabase() As String
        Dim sb As New StringBuilder()
        Dim total As Decimal = 0

        Using con As New SqlConnection(connectionString)
            con.Open()

            ' Both sides are cast to DATE, so any time part of DueDate is ignored; GETDATE reads
            ' the database server's clock, not the client's.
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
    WHERE {OpenInstallmentCondition}
      AND CAST(i.DueDate AS DATE) = CAST(GETDATE() AS DATE)
"

            Using cmd As New SqlCommand(query, con)
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim customerName As String = reader("CustomerName").ToString()
                        Dim installmentAmount As Decimal = Convert.ToDecimal(reader("InstallmentAmount"))
                        Dim paidAmount As Decimal = Convert.ToDecimal(reader("PaidAmount"))
                        ' This value must equal the server's Amount - ISNULL(PaidAmount, 0)
                        ' exactly, because PayInstallmentInFull only updates the row when the two
                        ' match.
                        Dim remainingAmount As Decimal = installmentAmount - paidAmount
                        Dim dueDate As String = CDate(reader("DueDate")).ToString("yyyy-MM-dd")

                        total += remainingAmount

                        ' Cell order matters: payLoan reads cells[0] for the name and cells[1] for
                        ' the amount, and writes cells[2] and cells[4].
                        sb.AppendLine(OpenRowTag(Convert.ToInt32(reader("InstallmentID")), remainingAmount))
                        sb.AppendLine($"<td>{WebUtility.HtmlEncode(customerName)}</td>")
                        ' The format adds thousands separators and at most two decimals using the
                        ' current culture. This text is for display only; the payment uses
                        ' data-remaining.
                        sb.AppendLine($"<td>{remainingAmount:#,0.##}</td>")
                        sb.AppendLine("<td class='paidInfo'>-</td>")
                        sb.AppendLine($"<td>{dueDate}</td>")
                        sb.AppendLine($"<td>{OpenStatusText(reader("Status").ToString(), installmentAmount, paidAmount)}</td>")
                        sb.AppendLine("<td><button onclick='payLoan(this)'>تسديد قسط</button></td>")
                        sb.AppendLine("</tr>")
                    End While
                End Using
            End Using
        End Using

        Return GetHtmlTemplate(sb.ToString(), total)
    End Function

    ''' <summary>
    ''' Invariant culture always writes the decimal point as ".", so JavaScript Number() and the
    ''' invariant Decimal.Parse in the message handler read it the same way; 1250.5 stays "1250.5"
    ''' whatever the Windows culture.
    ''' </summary>
    Friend Shared Function OpenRowTag(installmentId As Integer, remaining As Decimal) As String
        Return $"<tr data-id='{installmentId}' data-remaining='{remaining.ToString(CultureInfo.InvariantCulture)}'>"
    End Function

    ''' <summary>
    ''' Only the partial status is expanded, for example paid 40000 of 100000 gives "جزئي (مدفوع
    ''' 40,000 من 100,000)". Any other status is returned unchanged.
    ''' </summary>
    Friend Shared Function OpenStatusText(status As String, amount As Decimal, paid As Decimal) As String
        If status = "جزئي" Then
            Return $"جزئي (مدفوع {paid:#,0.##} من {amount:#,0.##})"
        End If
        Return status
    End Function
    Private Sub frmUnpaidLoans_Shown(sender As Object, e As EventArgs) Handles Me.Shown

    End Sub

    ''' <summary>
    ''' Only the "markPaid" action is acted on; messages with any other action are ignored.
    ''' </summary>
    Private Sub WebView2_WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        Dim message = JsonDocument.Parse(e.WebMessageAsJson).RootElement

        Dim action = message.GetProperty("action").GetString()

        If action = "markPaid" Then
            Dim installmentId As Integer = message.GetProperty("installmentId").GetInt32()
            Dim customerName As String = message.GetProperty("name").GetString()
            ' The amount arrives as a string because dataset values are strings, and it is parsed
            ' with the same invariant culture OpenRowTag used to write it.
            Dim remaining As Decimal = Decimal.Parse(message.GetProperty("remaining").GetString(), CultureInfo.InvariantCulture)

            UpdateInstallmentStatus(installmentId, customerName, remaining)
        End If
    End Sub

    ''' <summary>
    ''' Success and failure are both reported in a message box. The refresh runs in either case, so
    ''' the page always ends up showing database state.
    ''' </summary>
    Private Sub UpdateInstallmentStatus(installmentId As Integer, customerName As String, shownRemaining As Decimal)
        Try
            ' If the installment was paid meanwhile or its remaining amount changed, this throws
            ' InvalidOperationException and its message is shown.
            PayInstallmentInFull(connectionString, installmentId, shownRemaining)
            MessageBox.Show($"تم تحديث حالة القسط للزبون ({customerName}) إلى مدفوع", "نجاح", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            MessageBox.Show("حدث خطأ أثناء تحديث حالة القسط: " & ex.Message)
        End Try

        ' تحديث الصفحة بعد تغيير الحالة:
        Try
            ' Rebuilding discards the page's local edits. Paid rows drop out of the listing, and a
            ' row whose payment failed reappears with its database values.
            WebView21.NavigateToString(GenerateHtmlFromDatabase())
        Catch ex As Exception
            MessageBox.Show("فشل في تحميل الصفحة: " & ex.Message)
        End Try
    End Sub

    ' تسديد القسط بمبلغه المتبقي كاملاً داخل معاملة واحدة
    Friend Shared Sub PayInstallmentInFull(connectionString As String, installmentId As Integer, shownRemaining As Decimal)
        ' The WHERE clause requires the row to be open and its remaining amount to equal what was
        ' shown. If not, OUTPUT returns nothing, the exception is thrown, and the transaction is
        ' disposed without commit, which rolls it back. PaidNow uses deleted, the values before
        ' the update. For example, amount 100000 with 40000 already paid gives PaidNow 60000.
        Using con As New SqlConnection(connectionString)
            con.Open()

            Using tran As SqlTransaction = con.BeginTransaction()
                Dim loanId As Integer
                Dim paidAmount As Decimal
                Dim installmentAmount As Decimal

                ' نضع المبلغ المتبقي المعروض في WHERE ليحسب من القيمة التي عرضناها فقط، ولا يسدد بالخطأ مبلغاً لم يراه المستخدم
                Using cmd As New SqlCommand($"
                UPDATE Installments
                SET Status = N'مدفوع', PayDate = GETDATE(), PaidAmount = Amount
                OUTPUT inserted.LoanID, inserted.Amount, inserted.Amount - ISNULL(deleted.PaidAmount, 0) AS PaidNow
                WHERE InstallmentID = @installmentId AND {OpenInstallmentCondition}
                  AND Amount - ISNULL(PaidAmount, 0) = @shownRemaining", con, tran)
                    cmd.Parameters.AddWithValue("@installmentId", installmentId)
                    cmd.Parameters.AddWithValue("@shownRemaining", shownRemaining)

                    ' The reader is closed before the next command runs, since a connection
                    ' without MARS allows only one open reader.
                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        If Not reader.Read() Then
                            Throw New InvalidOperationException("هذا القسط مسدد مسبقاً أو تغير. تم تحديث القائمة.")
                        End If
                        loanId = Convert.ToInt32(reader("LoanID"))
                        paidAmount = Convert.ToDecimal(reader("PaidNow"))
                        installmentAmount = Convert.ToDecimal(reader("Amount"))
                    End Using
                End Using

                ' In a T-SQL UPDATE, the right-hand sides read the values from before the update,
                ' so the addition is repeated to compute RemainingAmount. For example, total
                ' 500000 and received 200000 plus 60000 give received 260000 and remaining 240000.
                Using cmd As New SqlCommand("
                UPDATE Loans
                SET ReceivedAmount = ISNULL(ReceivedAmount, 0) + @paidAmount,
                    RemainingAmount = TotalAmount - (ISNULL(ReceivedAmount, 0) + @paidAmount)
                WHERE LoanID = @loanId", con, tran)
                    cmd.Parameters.AddWithValue("@paidAmount", paidAmount)
                    cmd.Parameters.AddWithValue("@loanId", loanId)
                    cmd.ExecuteNonQuery()
                End Using

                ' The history row records only the money paid now, not the full installment
                ' amount.
                Using cmd As New SqlCommand("
                INSERT INTO PaymentHistory (LoanID, InstallmentID, Amount, PaymentDate, PaymentType, IsExcessPayment)
                VALUES (@loanId, @installmentId, @paidAmount, GETDATE(), @paymentType, 0)", con, tran)
                    cmd.Parameters.AddWithValue("@loanId", loanId)
                    cmd.Parameters.AddWithValue("@installmentId", installmentId)
                    cmd.Parameters.AddWithValue("@paidAmount", paidAmount)
                    ' A payment smaller than the installment (because part was paid earlier) is
                    ' typed partial; otherwise it is full.
                    cmd.Parameters.AddWithValue("@paymentType", If(paidAmount < installmentAmount, "جزئي", "كامل"))
                    cmd.ExecuteNonQuery()
                End Using

                ' Commit is reached only if all three statements succeed; any exception leaves the
                ' transaction uncommitted.
                tran.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Braces in the CSS and script are doubled so the interpolated string emits literal braces.
    ''' data-total keeps an invariant numeric total for the script's arithmetic, while the visible
    ''' span shows the formatted figure.
    ''' </summary>
    Private Function GetHtmlTemplate(rows As String, total As Decimal) As String
        Return $"
<!DOCTYPE html>
<html lang='ar' dir='rtl'>
<head>
  <meta charset='UTF-8'>
  <title>اقساط غير مسددة</title>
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

  <h2>قائمة الاقساط لهذا اليوم</h2>

  <table class='card-table'>
    <thead>
      <tr>
        <th>اسم الزبون</th>
        <th>المبلغ</th>
        <th>تاريخ الدفعة</th>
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
    إجمالي المبالغ غير المسددة: <span id='totalUnpaid' data-total='{total.ToString(CultureInfo.InvariantCulture)}'>{total:#,0.##}</span> د.ع
  </div>

  <script>
    function payLoan(button) {{
      const row = button.closest('tr');
      const name = row.cells[0].innerText;
      const amount = row.cells[1].innerText;

      if (!confirm('هل أنت متأكد من تسديد القسط للزبون: ' + name + '\nبمبلغ: ' + amount + ' د.ع؟')) {{
        return;
      }}

      // المجموع الجديد يحسب من القيم الأصلية لا من النص المعروض، حتى لا تضيع الكسور
      const totalEl = document.getElementById('totalUnpaid');
      const newTotal = Math.round((Number(totalEl.dataset.total) - Number(row.dataset.remaining)) * 100) / 100;

      // تاريخ اليوم بتوقيت الجهاز، لأن toISOString يرجع يوم أمس بعد منتصف الليل
      const now = new Date();
      const payDate = now.getFullYear() + '-' + String(now.getMonth() + 1).padStart(2, '0') + '-' + String(now.getDate()).padStart(2, '0');
      row.cells[2].innerText = payDate + ' (' + amount + ' د.ع)';
      row.cells[4].innerText = 'مدفوع';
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
    ''' CoreWebView2 is null until EnsureCoreWebView2Async completes, so the handler is attached
    ''' after the await. It is attached before navigation so the page's messages are received. A
    ''' missing WebView2 runtime or a database error both end in the same message box.
    ''' </summary>
    Private Async Sub frmUnpaidLoans_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Await WebView21.EnsureCoreWebView2Async()
            AddHandler WebView21.CoreWebView2.WebMessageReceived, AddressOf WebView2_WebMessageReceived
            Dim html As String = GenerateHtmlFromDatabase()
            WebView21.NavigateToString(html)
        Catch ex As Exception
            MessageBox.Show("فشل في تحميل الصفحة: " & ex.Message)
        End Try
    End Sub

End Class
