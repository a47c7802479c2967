' Shows installment loans as HTML cards inside a WebView2 control and handles the page's button
' actions back in VB. On load the form initializes WebView2, attaches the message handler, and
' navigates to a shell page built by GetHtml that holds a placeholder instead of cards. The page
' script posts JSON messages, and WebView2_WebMessageReceived dispatches on their action field.
' For a search or show-all it rebuilds card markup with GetCardsHtml, injects it through
' ExecuteScriptAsync after EscapeForJsTemplate, and refreshes the totals bar with
' UpdateSummaryValues. Deletion runs DeleteLoan in one database transaction, and bulk printing
' builds one page per loan through BuildInvoicePageHtml and WrapPrintDocument; each database
' method opens its own connection from the shared connectionString field.
Imports Microsoft.Web.WebView2.WinForms
Imports System.Text
Imports System.Data.SqlClient
Imports System.Net
Imports System.Security
Imports System.Text.Json

''' <summary>
''' The name and purchase-date filter is written out separately in GetCardsHtml,
''' GetPrintHtmlForInvoices and UpdateSummaryValues, so any change to how filtering works has to be
''' repeated in each of them.
''' </summary>
Public Class Accounts_Guide

    ''' <summary>
    ''' Points to the local default SQL Server instance with Windows authentication.
    ''' </summary>
    Private connectionString As String = "Server=.;Database=Welbedor_pro;Integrated Security=True;"

    ' --- دوال مساعدة إضافية ---
    Private Function EscapeForJsTemplate(input As String) As String
        ' Null becomes an empty string, so the caller still produces a valid, empty template
        ' literal.
        If input Is Nothing Then Return ""
        ' Backslashes are doubled first; doing it later would double the backslashes just added
        ' before backticks and ${. Example: a`b becomes a\`b and ${x} becomes \${x}, so the text
        ' can neither close the template literal nor open an interpolation.
        Dim s = input.Replace("\", "\\") _
                     .Replace("`", "\`") _
                     .Replace("${", "\${")
        ' CRLF is replaced before a lone LF or CR, so a Windows line ending turns into one \n
        ' escape rather than two.
        s = s.Replace(vbCrLf, "\n").Replace(vbLf, "\n").Replace(vbCr, "\n")
        Return s
    End Function

    ''' <summary>
    ''' Removes one loan and returns its item quantities to stock as a single transaction, then
    ''' reports the outcome in a message box. Errors are shown, not rethrown, so the caller carries
    ''' on either way.
    ''' </summary>
    Private Sub DeleteLoan(loanId As Integer)
        ' Ids of zero or below are rejected before any connection is opened.
        If loanId <= 0 Then
            MessageBox.Show("معرف الفاتورة غير صحيح.")
            Return
        End If

        Using con As New SqlConnection(connectionString)
            con.Open()
            ' All reads, stock updates and deletes below share this transaction, so a failure at
            ' any step leaves stock and loan rows as they were after the rollback.
            Dim tran As SqlTransaction = con.BeginTransaction()
            Try
                ' 1) قراءة أصناف الفاتورة وكمياتها
                Dim qSelect = "
                SELECT ItemID, Quantity
                FROM LoanItems
                WHERE LoanID = @LoanID
            "
                ' Rows are buffered in a list because the reader must be closed before other
                ' commands can run on the same connection.
                Dim itemsToRestore As New List(Of (ItemID As Integer, Quantity As Decimal))
                Using cmdSel As New SqlCommand(qSelect, con, tran)
                    cmdSel.Parameters.AddWithValue("@LoanID", loanId)
                    Using rdr = cmdSel.ExecuteReader()
                        While rdr.Read()
                            ' NULL item ids and quantities become 0, and the restore loop below
                            ' then skips them.
                            Dim itemId As Integer = If(IsDBNull(rdr("ItemID")), 0, Convert.ToInt32(rdr("ItemID")))
                            Dim qty As Decimal = If(IsDBNull(rdr("Quantity")), 0D, Convert.ToDecimal(rdr("Quantity")))
                            itemsToRestore.Add((itemId, qty))
                        End While
                        ' Closing here frees the connection for the UPDATE commands that follow,
                        ' even though they still sit inside the reader's Using block.
                        rdr.Close()

                        ' 2) إرجاع الكميات إلى المخزن
                        For Each it In itemsToRestore
                            ' Only positive ids and quantities are restored. ISNULL treats a NULL
                            ' stock quantity as 0, so stock 5 plus a returned 3 gives 8, and NULL
                            ' plus 3 gives 3. Duplicate lines for the same item each add their own
                            ' quantity.
                            If it.ItemID > 0 AndAlso it.Quantity > 0D Then
                                Dim qUpdate = "
                                UPDATE add_item
                                SET quantity = ISNULL(quantity, 0) + @Qty
                                WHERE id = @ItemID
                            "
                                Using cmdUpd As New SqlCommand(qUpdate, con, tran)
                                    cmdUpd.Parameters.AddWithValue("@Qty", it.Quantity)
                                    cmdUpd.Parameters.AddWithValue("@ItemID", it.ItemID)
                                    cmdUpd.ExecuteNonQuery()
                                End Using
                            End If
                        Next
                    End Using
                End Using

                ' 3) حذف أصناف الفاتورة من LoanItems
                Dim qDeleteItems As String = "DELETE FROM LoanItems WHERE LoanID = @LoanID"
                ' Item rows of the loan are removed before the loan row itself.
                Using cmdDelItems As New SqlCommand(qDeleteItems, con, tran)
                    cmdDelItems.Parameters.AddWithValue("@LoanID", loanId)
                    cmdDelItems.ExecuteNonQuery()
                End Using

                ' 4) حذف الفاتورة نفسها من Loans
                Dim qDeleteLoan As String = "DELETE FROM Loans WHERE LoanID = @LoanID"
                Using cmdDelLoan As New SqlCommand(qDeleteLoan, con, tran)
                    cmdDelLoan.Parameters.AddWithValue("@LoanID", loanId)
                    Dim affected As Integer = cmdDelLoan.ExecuteNonQuery()
                    ' Zero affected rows means the loan id did not exist. Throwing sends control
                    ' to the rollback, which undoes the stock increases and item deletions made
                    ' above.
                    If affected = 0 Then
                        Throw New Exception("لم يتم العثور على الفاتورة المحددة للحذف.")
                    End If
                End Using

                ' Commit runs only after every step succeeded, and the success message appears
                ' only after it.
                tran.Commit()
                MessageBox.Show("تم حذف الفاتورة وإرجاع المواد إلى المخزن بنجاح.", "نجاح", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                ' Rollback has its own Try because it can itself fail, for example on a broken
                ' connection, and that must not hide the original error shown next.
                Try
                    tran.Rollback()
                Catch
                    ' تجاهل أي خطأ أثناء التراجع
                End Try
                MessageBox.Show("حدث خطأ أثناء حذف الفاتورة وإرجاع المواد: " & ex.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    '=============================
    ' بناء كامل HTML للصفحة الأولية
    '=============================
    Private Function GetHtml(initialCardsHtml As String) As String
        ' Builds the full shell page: styles, the hidden summary bar, the search bar, the cards
        ' container and the script that talks to VB through window.chrome.webview.postMessage. The
        ' element ids written here are the ones the host later targets by name, so renaming any of
        ' them breaks the injected scripts.
        Dim html As New StringBuilder()

        html.AppendLine("<!DOCTYPE html>")
        html.AppendLine("<html lang='ar' dir='rtl'>")
        html.AppendLine("<head>")
        html.AppendLine("  <meta charset='UTF-8'>")
        html.AppendLine("  <meta name='viewport' content='width=device-width, initial-scale=1.0'>")
        html.AppendLine("  <title>بطاقات الاقساط</title>")
        html.AppendLine("  <style>")
        html.AppendLine("    body {")
        html.AppendLine("      font-family: 'Segoe UI', sans-serif;")
        html.AppendLine("      background: linear-gradient(135deg, #e3f2fd, #fff3e0);")
        html.AppendLine("      padding: 20px;")
        html.AppendLine("      margin: 0;")
        html.AppendLine("    }")
        ' summary bar styles
        html.AppendLine("    .summary-bar {")
        html.AppendLine("      background: #ffffff;")
        html.AppendLine("      border-radius: 10px;")
        html.AppendLine("      padding: 12px;")
        html.AppendLine("      margin-bottom: 16px;")
        html.AppendLine("      display: flex;")
        html.AppendLine("      justify-content: flex-end;")
        html.AppendLine("      gap: 12px;")
        html.AppendLine("      flex-wrap: wrap;")
        html.AppendLine("      align-items: center;")
        html.AppendLine("      box-shadow: 0 0 10px rgba(0, 0, 0, 0.05);")
        html.AppendLine("    }")
        html.AppendLine("    .summary-item {")
        html.AppendLine("      text-align: center;")
        html.AppendLine("      padding: 10px 14px;")
        html.AppendLine("      min-width: 170px;")
        html.AppendLine("      background: #f8f9fa;")
        html.AppendLine("      border-radius: 10px;")
        html.AppendLine("      box-shadow: 0 2px 8px rgba(15,23,42,0.04);")
        html.AppendLine("      border:1px solid rgba(0,0,0,0.03);")
        html.AppendLine("    }")
        html.AppendLine("    .summary-label { font-size: 13px; color: #495057; margin-bottom: 6px; }")
        html.AppendLine("    .summary-value { font-size: 18px; font-weight: 700; color: #0b5ed7; }")
        html.AppendLine("    .summary-small { font-size: 12px; color: #6c757d; margin-top: 6px; }")
        html.AppendLine("")
        ' search bar
        html.AppendLine("    .search-bar { display: flex; flex-wrap: wrap; gap: 10px; margin-bottom: 20px; align-items: center; justify-content: center; }")
        html.AppendLine("    .search-bar input[type='text'], .search-bar input[type='date'] { padding: 10px; font-size: 16px; border: 1px solid #ccc; border-radius: 5px; }")
        html.AppendLine("    .search-bar button { padding: 10px 20px; background: #007bff; color: white; border: none; border-radius: 5px; cursor: pointer; font-size: 16px; }")
        html.AppendLine("")
        ' cards container
        html.AppendLine("    .cards-container { display: flex; flex-wrap: wrap; gap: 20px; justify-content: center; }")
        html.AppendLine("    .card { background: #ffffff; border-radius: 15px; padding: 20px; width: 300px; transition: transform 0.3s ease, box-shadow 0.3s ease; position: relative; box-shadow: 0 0 5px rgba(0, 0, 0, 0.2); }")
        html.AppendLine("    .card h3 { margin-top: 0; font-size: 20px; }")
        html.AppendLine("    .card p { margin: 5px 0; font-size: 16px; }")
        html.AppendLine("    .actions { display: flex; flex-direction: column; gap: 8px; margin-top: 15px; }")
        html.AppendLine("    .actions button { padding: 10px; border: none; border-radius: 5px; cursor: pointer; color: white; font-size: 15px; width: 100%; }")
        html.AppendLine("    .actions .delete-btn { background: #e53935; }")
        html.AppendLine("    .actions .print-btn { background: #007bff; }")
        html.AppendLine("    .hidden { display: none; }")
        ' The two-class selector outranks the display:flex of .summary-bar regardless of rule
        ' order, keeping the bar hidden until updateSummary removes the class.
        html.AppendLine("    .summary-bar.hidden { display: none; }")
        html.AppendLine("  </style>")
        html.AppendLine("</head>")
        html.AppendLine("<body>")

        ' --- summaryBar مع أيدي الـ values ---
        html.AppendLine("  <div class='summary-bar hidden' id='summaryBar'>")
        html.AppendLine("    <div class='summary-item'>")
        html.AppendLine("      <div class='summary-label'>المبالغ الكلية</div>")
        ' totalAmount, paidAmount and remainingAmount are the ids that updateSummary writes the
        ' host's formatted values into.
        html.AppendLine("      <div id='totalAmount' class='summary-value'>0</div>")
        html.AppendLine("      <div class='summary-small'>إجمالي المبالغ للنتائج الحالية</div>")
        html.AppendLine("    </div>")
        html.AppendLine("    <div class='summary-item'>")
        html.AppendLine("      <div class='summary-label'>المبالغ المدفوعة</div>")
        html.AppendLine("      <div id='paidAmount' class='summary-value'>0</div>")
        html.AppendLine("      <div class='summary-small'>ما تم دفعه فعلاً</div>")
        html.AppendLine("    </div>")
        html.AppendLine("    <div class='summary-item'>")
        html.AppendLine("      <div class='summary-label'>المبالغ المتبقية</div>")
        html.AppendLine("      <div id='remainingAmount' class='summary-value'>0</div>")
        html.AppendLine("      <div class='summary-small'>ما لم يُدفع بعد</div>")
        html.AppendLine("    </div>")
        html.AppendLine("  </div>")
        html.AppendLine("")

        ' Each of the three buttons calls one of the script functions below, and each of those
        ' posts a message to the host.
        html.AppendLine("  <div class='search-bar'>")
        html.AppendLine("    <input type='text' id='searchInput' placeholder='ابحث باسم الزبون او رقم الهاتف...'>")
        html.AppendLine("    <label><input type='checkbox' id='toggleDate'> تفعيل البحث عن تاريخ</label>")
        ' Date labels and inputs start hidden and are revealed by the change handler on
        ' toggleDate.
        html.AppendLine("    <label id='labelStart' class='hidden'>من:</label>")
        html.AppendLine("    <input type='date' id='startDate' class='hidden'>")
        html.AppendLine("    <label id='labelEnd' class='hidden'>إلى:</label>")
        html.AppendLine("    <input type='date' id='endDate' class='hidden'>")
        html.AppendLine("    <button onclick='searchCards()'>بحث</button>")
        html.AppendLine("    <button onclick='showAllCards()'>عرض جميع البطاقات</button>")
        html.AppendLine("    <button onclick='printAllCards()'>طباعة الكل</button>")
        html.AppendLine("  </div>")
        html.AppendLine("")
        ' cardsContainer is the element whose innerHTML the host replaces after every search,
        ' show-all and delete.
        html.AppendLine("  <div class='cards-container' id='cardsContainer'>")
        ' Blank or whitespace-only card markup is replaced by a placeholder prompting the user to
        ' search or show all. The load handler passes an empty string, so the first view is always
        ' this placeholder.
        If String.IsNullOrWhiteSpace(initialCardsHtml) Then
            html.AppendLine("    <div style='background:#fff;border-radius:12px;padding:20px;text-align:center;max-width:700px;margin:20px auto;box-shadow:0 2px 8px rgba(0,0,0,0.06)'>")
            html.AppendLine("      <h3>لا توجد نتائج حالياً</h3>")
            html.AppendLine("      <p>اضغط على زر <strong>بحث</strong> لإظهار نتائج محددة أو <strong>عرض جميع البطاقات</strong> لعرض كل السجلات.</p>")
            html.AppendLine("    </div>")
        Else
            html.AppendLine(initialCardsHtml)
        End If
        html.AppendLine("  </div>")
        html.AppendLine("")

        '=============================
        ' JavaScript المطلوب لتفاعل البحث والأزرار
        '=============================
        html.AppendLine("  <script>")
        ' These lookups run once, when the script executes; the elements already exist then
        ' because the script sits at the end of body.
        html.AppendLine("    const toggleDate = document.getElementById('toggleDate');")
        html.AppendLine("    const startDate = document.getElementById('startDate');")
        html.AppendLine("    const endDate = document.getElementById('endDate');")
        html.AppendLine("    const labelStart = document.getElementById('labelStart');")
        html.AppendLine("    const labelEnd = document.getElementById('labelEnd');")
        html.AppendLine("    const summaryBar = document.getElementById('summaryBar');")
        html.AppendLine("")
        html.AppendLine("    function setupDateFields() {")
        html.AppendLine("      const today = new Date();")
        html.AppendLine("      // تاريخ اليوم بتوقيت الجهاز. toISOString يعطي توقيت غرينتش فيرجع يوم أمس بعد منتصف الليل")
        html.AppendLine("      const formattedDate = today.getFullYear() + '-' + String(today.getMonth() + 1).padStart(2, '0') + '-' + String(today.getDate()).padStart(2, '0');")
        ' Both bounds start as the same local date, so enabling the date filter without editing it
        ' gives a range of today to today.
        html.AppendLine("      startDate.value = formattedDate;")
        html.AppendLine("      endDate.value = formattedDate;")
        html.AppendLine("    }")
        html.AppendLine("")
        html.AppendLine("    toggleDate.addEventListener('change', () => {")
        html.AppendLine("      const show = toggleDate.checked;")
        html.AppendLine("      startDate.classList.toggle('hidden', !show);")
        html.AppendLine("      endDate.classList.toggle('hidden', !show);")
        html.AppendLine("      labelStart.classList.toggle('hidden', !show);")
        html.AppendLine("      labelEnd.classList.toggle('hidden', !show);")
        ' The dates are reset to today each time the box is checked, discarding any earlier picks.
        html.AppendLine("      if (show) setupDateFields();")
        html.AppendLine("    });")
        html.AppendLine("")
        ' Sends the text filter plus the date state. The host ignores the dates unless dateEnabled
        ' is true and both are non-blank.
        html.AppendLine("    function searchCards() {")
        html.AppendLine("      const name = document.getElementById('searchInput').value;")
        html.AppendLine("      const dateEnabled = document.getElementById('toggleDate').checked;")
        html.AppendLine("      const startDate = document.getElementById('startDate').value;")
        html.AppendLine("      const endDate = document.getElementById('endDate').value;")
        html.AppendLine("      window.chrome.webview.postMessage({ action: 'search', name: name, dateEnabled: dateEnabled, startDate: startDate, endDate: endDate });")
        html.AppendLine("    }")
        html.AppendLine("")
        ' Like searchCards but sends no name, so only the date filter can narrow the list.
        html.AppendLine("    function showAllCards() {")
        html.AppendLine("      const dateEnabled = document.getElementById('toggleDate').checked;")
        html.AppendLine("      const startDate = document.getElementById('startDate').value;")
        html.AppendLine("      const endDate = document.getElementById('endDate').value;")
        html.AppendLine("      window.chrome.webview.postMessage({ action: 'showAll', dateEnabled: dateEnabled, startDate: startDate, endDate: endDate });")
        html.AppendLine("    }")
        html.AppendLine("")
        ' Sends the same fields as a search, so the printed set matches what the current filter
        ' would show.
        html.AppendLine("    function printAllCards() {")
        html.AppendLine("      const dateEnabled = document.getElementById('toggleDate').checked;")
        html.AppendLine("      const startDate = document.getElementById('startDate').value;")
        html.AppendLine("      const endDate = document.getElementById('endDate').value;")
        html.AppendLine("      const name = document.getElementById('searchInput').value;")
        html.AppendLine("      window.chrome.webview.postMessage({ action: 'printAll', name: name, dateEnabled: dateEnabled, startDate: startDate, endDate: endDate });")
        html.AppendLine("    }")
        html.AppendLine("")
        ' Confirmation happens here in the page before posting; the VB side does not ask again.
        html.AppendLine("    function deleteLoan(loanId) {")
        html.AppendLine("      if (confirm('هل أنت متأكد من أنك تريد حذف هذا القسط؟')) {")
        html.AppendLine("        window.chrome.webview.postMessage({ action: 'delete', loanId: loanId });")
        html.AppendLine("      }")
        html.AppendLine("    }")
        html.AppendLine("")
        html.AppendLine("    function printLoan(loanId) {")
        html.AppendLine("      window.chrome.webview.postMessage({ action: 'print', loanId: loanId });")
        html.AppendLine("    }")
        html.AppendLine("")
        ' --- updateSummary يطابق الـ IDs ---
        html.AppendLine("    function updateSummary(total, paid, remaining, count) {")
        html.AppendLine("      const totalEl = document.getElementById('totalAmount');")
        html.AppendLine("      const paidEl = document.getElementById('paidAmount');")
        html.AppendLine("      const remainingEl = document.getElementById('remainingAmount');")
        html.AppendLine("      if (totalEl) totalEl.textContent = total + ' د.ع';")
        html.AppendLine("      if (paidEl) paidEl.textContent = paid + ' د.ع';")
        html.AppendLine("      if (remainingEl) remainingEl.textContent = remaining + ' د.ع';")
        html.AppendLine("      // إظهار شريط الملخّص عند وجود نتيجة (أو عند تحديثه أول مرة)")
        html.AppendLine("      if (summaryBar) summaryBar.classList.remove('hidden');")
        html.AppendLine("    }")
        html.AppendLine("")
        ' Suppresses the right-click menu and the F12, Ctrl+Shift+I/J and Ctrl+U/S/P shortcuts
        ' inside this page.
        html.AppendLine("    document.addEventListener('contextmenu', function (e) { e.preventDefault(); });")
        html.AppendLine("    document.addEventListener('keydown', function (e) {")
        html.AppendLine("      if ( e.key === 'F12' || (e.ctrlKey && e.shiftKey && (e.key === 'I' || e.key === 'J')) || (e.ctrlKey && (e.key === 'U' || e.key === 'S' || e.key === 'P')) ) { e.preventDefault(); }")
        html.AppendLine("    });")
        html.AppendLine("  </script>")
        html.AppendLine("</body>")
        html.AppendLine("</html>")

        Return html.ToString()
    End Function

    '=============================
    ' GetCardsHtml - يقوم ببناء HTML للبطاقات بناءً على الفلتر
    '=============================
    Private Function GetCardsHtml(Optional name As String = "", Optional dateEnabled As Boolean = False, Optional startDate As String = "", Optional endDate As String = "") As String
        ' Queries loans joined to their customer and guarantor, filtered by the optional name and
        ' date arguments, and returns concatenated card divs. It returns an empty string when
        ' nothing matches, which leaves the container blank once injected. Each card carries
        ' delete and print buttons that call back into the page script with the loan id.
        Dim cards As New StringBuilder()
        Using con As New SqlConnection(connectionString)
            con.Open()

            ' WHERE 1=1 lets each optional condition be appended as an AND clause. PaidAmount sums
            ' every installment's PaidAmount whatever its status. UnpaidCount and FirstUnpaidDate
            ' look only at installments whose status is not the paid literal, and a NULL status
            ' counts as unpaid. A loan with no installments therefore gets UnpaidCount 0 and a
            ' NULL FirstUnpaidDate.
            Dim query As New StringBuilder("
            SELECT 
                c.Name AS CustomerName, c.Phone AS CustomerPhone, c.NationalID AS CustomerID, c.Address AS CustomerAddress,
                g.Name AS GuarantorName, g.Phone AS GuarantorPhone, g.NationalID AS GuarantorID, g.Address AS GuarantorAddress,
                l.TotalAmount, l.MonthlyValue, l.MonthsCount, l.PurchaseDate, l.DueDate, l.EndDate, l.LoanID,
                ISNULL((
                    SELECT SUM(PaidAmount) FROM Installments i
                    WHERE i.LoanID = l.LoanID
                ), 0) AS PaidAmount,
                (SELECT COUNT(*) FROM Installments i WHERE i.LoanID = l.LoanID AND ISNULL(i.Status, N'') <> N'مدفوع') AS UnpaidCount,
                (SELECT MIN(DueDate) FROM Installments i WHERE i.LoanID = l.LoanID AND ISNULL(i.Status, N'') <> N'مدفوع') AS FirstUnpaidDate
            FROM Loans l
            INNER JOIN Customers c ON l.CustomerID = c.CustomerID
            INNER JOIN Guarantors g ON l.GuarantorID = g.GuarantorID
            WHERE 1=1
            ")

            ' The name matches anywhere in the customer name or phone: typing 077 becomes the
            ' pattern %077%. Any % or _ the user types acts as a LIKE wildcard.
            If Not String.IsNullOrWhiteSpace(name) Then
                query.Append(" AND (c.Name LIKE @name OR c.Phone LIKE @name)")
            End If

            ' The date filter applies only when it is enabled and both bounds are non-blank; a
            ' single date on its own is ignored. BETWEEN includes both ends, and SQL Server
            ' converts the yyyy-MM-dd strings from the date inputs for the comparison.
            If dateEnabled AndAlso Not String.IsNullOrWhiteSpace(startDate) AndAlso Not String.IsNullOrWhiteSpace(endDate) Then
                query.Append(" AND l.PurchaseDate BETWEEN @startDate AND @endDate")
            End If

            query.Append(" ORDER BY l.LoanID ASC")

            Using cmd As New SqlCommand(query.ToString(), con)
                ' Parameters are added under exactly the same conditions as their clauses. If the
                ' two drift apart, the command either fails on an undeclared parameter or carries
                ' an unused one.
                If Not String.IsNullOrWhiteSpace(name) Then
                    cmd.Parameters.AddWithValue("@name", "%" & name & "%")
                End If
                If dateEnabled AndAlso Not String.IsNullOrWhiteSpace(startDate) AndAlso Not String.IsNullOrWhiteSpace(endDate) Then
                    cmd.Parameters.AddWithValue("@startDate", startDate)
                    cmd.Parameters.AddWithValue("@endDate", endDate)
                End If

                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim customerNameStr As String = If(IsDBNull(reader("CustomerName")), "", reader("CustomerName").ToString())

                        Dim paidAmount As Decimal = 0D
                        Dim totalAmount As Decimal = 0D
                        Dim unpaidCount As Integer = 0

                        ' TryParse sets the value to 0 when parsing fails, so a bad value shows as
                        ' 0 rather than failing the whole list.
                        If Not IsDBNull(reader("PaidAmount")) Then Decimal.TryParse(reader("PaidAmount").ToString(), paidAmount)
                        If Not IsDBNull(reader("TotalAmount")) Then Decimal.TryParse(reader("TotalAmount").ToString(), totalAmount)
                        If Not IsDBNull(reader("UnpaidCount")) Then Integer.TryParse(reader("UnpaidCount").ToString(), unpaidCount)

                        ' Example: a total of 1,500,000 with 600,000 paid gives a remaining
                        ' 900,000. Remaining goes negative if payments exceed the total.
                        Dim remaining As Decimal = totalAmount - paidAmount
                        ' The status depends only on the count of unpaid installments, not on the
                        ' remaining amount.
                        Dim paymentStatus As String = If(unpaidCount = 0, "مدفوع بالكامل", "غير مدفوع بالكامل")

                        ' Kept as text because it is written straight into the card and into the
                        ' onclick calls below.
                        Dim loanId As String = If(IsDBNull(reader("LoanID")), "0", reader("LoanID").ToString())

                        Dim delayText As String
                        ' The delay counts whole days from the earliest unpaid due date to today.
                        ' A date ten days ago gives 10; today or a future date gives 0 or less and
                        ' the no-delay text.
                        If Not reader.IsDBNull(reader.GetOrdinal("FirstUnpaidDate")) Then
                            Dim firstUnpaidDate As DateTime = Convert.ToDateTime(reader("FirstUnpaidDate"))
                            Dim daysDelay As Integer = (DateTime.Today - firstUnpaidDate.Date).Days
                            delayText = If(daysDelay > 0, String.Format("{0} يوم/أيام", daysDelay), "لا يوجد تأخير")
                        Else
                            delayText = "لا يوجد تأخير"
                        End If

                        cards.AppendLine("<div class='card'>")
                        ' Text fields are HTML-escaped here. The whole markup is escaped again
                        ' later for a JavaScript template literal before injection, and both
                        ' layers are needed.
                        cards.AppendLine(String.Format("<h3>{0}</h3>", SecurityElement.Escape(customerNameStr)))
                        cards.AppendLine(String.Format("<p>🧾 رقم الفاتورة: {0}</p>", loanId))
                        cards.AppendLine(String.Format("<p>📞 هاتف الزبون: {0}</p>", WebUtility.HtmlEncode(reader("CustomerPhone").ToString())))
                        cards.AppendLine(String.Format("<p>🆔 الهوية الوطنية: {0}</p>", WebUtility.HtmlEncode(If(IsDBNull(reader("CustomerID")), "", reader("CustomerID").ToString()))))
                        cards.AppendLine(String.Format("<p>🏠 العنوان: {0}</p>", WebUtility.HtmlEncode(If(IsDBNull(reader("CustomerAddress")), "", reader("CustomerAddress").ToString()))))
                        cards.AppendLine(String.Format("<p>👤 اسم الكفيل: {0}</p>", WebUtility.HtmlEncode(reader("GuarantorName").ToString())))
                        cards.AppendLine(String.Format("<p>📞 هاتف الكفيل: {0}</p>", WebUtility.HtmlEncode(If(IsDBNull(reader("GuarantorPhone")), "", reader("GuarantorPhone").ToString()))))
                        cards.AppendLine(String.Format("<p>🆔 بطاقة الكفيل: {0}</p>", WebUtility.HtmlEncode(If(IsDBNull(reader("GuarantorID")), "", reader("GuarantorID").ToString()))))
                        cards.AppendLine(String.Format("<p>🏠 عنوان الكفيل: {0}</p>", WebUtility.HtmlEncode(If(IsDBNull(reader("GuarantorAddress")), "", reader("GuarantorAddress").ToString()))))
                        ' #,0.## groups thousands and shows up to two decimals, dropping trailing
                        ' zeros: 1234567.5 becomes 1,234,567.5 and 2500 becomes 2,500, with the
                        ' current culture's separators.
                        cards.AppendLine(String.Format("<p>💵 المبلغ الكلي: {0} د.ع</p>", String.Format("{0:#,0.##}", totalAmount)))
                        ' MonthlyValue and MonthsCount are formatted straight from the reader
                        ' object, with 0 substituted for NULL.
                        cards.AppendLine(String.Format("<p>💳 القسط الشهري: {0} د.ع</p>", String.Format("{0:#,0.##}", (If(IsDBNull(reader("MonthlyValue")), 0, reader("MonthlyValue"))))))
                        cards.AppendLine(String.Format("<p>📅 عدد الأشهر: {0}</p>", (If(IsDBNull(reader("MonthsCount")), 0, reader("MonthsCount")))))
                        cards.AppendLine(String.Format("<p>🛒 تاريخ الشراء: {0}</p>", If(IsDBNull(reader("PurchaseDate")), "", CDate(reader("PurchaseDate")).ToString("yyyy-MM-dd"))))
                        cards.AppendLine(String.Format("<p>📆 أول قسط: {0}</p>", If(IsDBNull(reader("DueDate")), "", CDate(reader("DueDate")).ToString("yyyy-MM-dd"))))
                        cards.AppendLine(String.Format("<p>📆 آخر قسط: {0}</p>", If(IsDBNull(reader("EndDate")), "", CDate(reader("EndDate")).ToString("yyyy-MM-dd"))))
                        cards.AppendLine(String.Format("<p>💰 المبلغ المدفوع: {0} د.ع</p>", String.Format("{0:#,0.##}", paidAmount)))
                        cards.AppendLine(String.Format("<p>💸 المبلغ المتبقي: {0} د.ع</p>", String.Format("{0:#,0.##}", remaining)))
                        cards.AppendLine(String.Format("<p>⏱️ التأخير: {0}</p>", delayText))
                        cards.AppendLine(String.Format("<p>📌 حالة السداد: {0}</p>", paymentStatus))

                        cards.AppendLine("<div class='actions'>")
                        ' The loan id goes unquoted into the call, so deleteLoan and printLoan
                        ' receive a number, which the message handler requires when it reads
                        ' loanId.
                        cards.AppendLine(String.Format("<button class='delete-btn' onclick='deleteLoan({0})'>🗑️ حذف</button>", loanId))
                        cards.AppendLine(String.Format("<button class='print-btn' onclick='printLoan({0})'>🖨️ طباعة</button>", loanId))
                        cards.AppendLine("</div>")
                        cards.AppendLine("</div>")
                    End While
                End Using
            End Using
        End Using

        Return cards.ToString()
    End Function

    '=============================
    ' GetPrintHtmlForInvoices - يبني HTML صفحات مخصَّصة للطباعة (فقط أيقونات ثابتة) — كل فاتورة في صفحة A4 عمودية
    '=============================
    Private Function GetPrintHtmlForInvoices(Optional name As String = "", Optional dateEnabled As Boolean = False, Optional startDate As String = "", Optional endDate As String = "") As String
        ' Runs the same loan query and filter as GetCardsHtml but produces print pages. Each row
        ' becomes one invoice page from BuildInvoicePageHtml, and WrapPrintDocument wraps the
        ' pages into a complete document. With no matching rows the result is a document with an
        ' empty body.
        Dim pages As New StringBuilder()
        Using con As New SqlConnection(connectionString)
            con.Open()

            Dim q As New StringBuilder("
            SELECT 
                l.LoanID, l.TotalAmount, l.MonthlyValue, l.MonthsCount, l.PurchaseDate, l.DueDate, l.EndDate,
                c.Name AS CustomerName, c.Phone AS CustomerPhone, c.NationalID AS CustomerID, c.Address AS CustomerAddress,
                g.Name AS GuarantorName, g.Phone AS GuarantorPhone, g.NationalID AS GuarantorID, g.Address AS GuarantorAddress,
                ISNULL((SELECT SUM(PaidAmount) FROM Installments i WHERE i.LoanID = l.LoanID), 0) AS PaidAmount,
                (SELECT COUNT(*) FROM Installments i WHERE i.LoanID = l.LoanID AND ISNULL(i.Status, N'') <> N'مدفوع') AS UnpaidCount,
                (SELECT MIN(DueDate) FROM Installments i WHERE i.LoanID = l.LoanID AND ISNULL(i.Status, N'') <> N'مدفوع') AS FirstUnpaidDate
            FROM Loans l
            INNER JOIN Customers c ON l.CustomerID = c.CustomerID
            INNER JOIN Guarantors g ON l.GuarantorID = g.GuarantorID
            WHERE 1=1
            ")

            ' The filter clauses and their parameter additions below follow the same rules as in
            ' GetCardsHtml and must stay paired in the same way.
            If Not String.IsNullOrWhiteSpace(name) Then
                q.Append(" AND (c.Name LIKE @name OR c.Phone LIKE @name)")
            End If
            If dateEnabled AndAlso Not String.IsNullOrWhiteSpace(startDate) AndAlso Not String.IsNullOrWhiteSpace(endDate) Then
                q.Append(" AND l.PurchaseDate BETWEEN @startDate AND @endDate")
            End If

            q.Append(" ORDER BY l.LoanID ASC")

            Using cmd As New SqlCommand(q.ToString(), con)
                If Not String.IsNullOrWhiteSpace(name) Then cmd.Parameters.AddWithValue("@name", "%" & name & "%")
                If dateEnabled AndAlso Not String.IsNullOrWhiteSpace(startDate) AndAlso Not String.IsNullOrWhiteSpace(endDate) Then
                    cmd.Parameters.AddWithValue("@startDate", startDate)
                    cmd.Parameters.AddWithValue("@endDate", endDate)
                End If

                Using r = cmd.ExecuteReader()
                    While r.Read()
                        Dim loanID As Integer = If(IsDBNull(r("LoanID")), 0, CInt(r("LoanID")))
                        Dim customerNameStr As String = If(IsDBNull(r("CustomerName")), "", r("CustomerName").ToString())
                        Dim customerPhone As String = If(IsDBNull(r("CustomerPhone")), "", r("CustomerPhone").ToString())
                        Dim customerID As String = If(IsDBNull(r("CustomerID")), "", r("CustomerID").ToString())
                        Dim customerAddress As String = If(IsDBNull(r("CustomerAddress")), "", r("CustomerAddress").ToString())

                        Dim guarantorName As String = If(IsDBNull(r("GuarantorName")), "", r("GuarantorName").ToString())
                        Dim guarantorPhone As String = If(IsDBNull(r("GuarantorPhone")), "", r("GuarantorPhone").ToString())
                        Dim guarantorID As String = If(IsDBNull(r("GuarantorID")), "", r("GuarantorID").ToString())
                        Dim guarantorAddress As String = If(IsDBNull(r("GuarantorAddress")), "", r("GuarantorAddress").ToString())

                        ' Numeric and date fields start at 0 or empty, so a NULL or unparsable
                        ' column prints as 0 or a blank.
                        Dim totalAmount As Decimal = 0D
                        Dim paidAmount As Decimal = 0D
                        Dim monthlyValue As Decimal = 0D
                        Dim monthsCount As Integer = 0
                        Dim purchaseDate As String = ""
                        Dim dueDate As String = ""
                        Dim endDateStr As String = ""
                        Dim unpaidCount As Integer = 0

                        If Not IsDBNull(r("TotalAmount")) Then Decimal.TryParse(r("TotalAmount").ToString(), totalAmount)
                        If Not IsDBNull(r("PaidAmount")) Then Decimal.TryParse(r("PaidAmount").ToString(), paidAmount)
                        If Not IsDBNull(r("MonthlyValue")) Then Decimal.TryParse(r("MonthlyValue").ToString(), monthlyValue)
                        If Not IsDBNull(r("MonthsCount")) Then Integer.TryParse(r("MonthsCount").ToString(), monthsCount)
                        ' Dates are preformatted as yyyy-MM-dd strings, which BuildInvoicePageHtml
                        ' prints as given.
                        If Not IsDBNull(r("PurchaseDate")) Then purchaseDate = CDate(r("PurchaseDate")).ToString("yyyy-MM-dd")
                        If Not IsDBNull(r("DueDate")) Then dueDate = CDate(r("DueDate")).ToString("yyyy-MM-dd")
                        If Not IsDBNull(r("EndDate")) Then endDateStr = CDate(r("EndDate")).ToString("yyyy-MM-dd")
                        If Not IsDBNull(r("UnpaidCount")) Then Integer.TryParse(r("UnpaidCount").ToString(), unpaidCount)

                        ' Same derivation as the cards: remaining is total minus paid, and the
                        ' status depends only on whether any installment is still unpaid.
                        Dim remaining As Decimal = totalAmount - paidAmount
                        Dim paymentStatus As String = If(unpaidCount = 0, "مدفوع بالكامل", "غير مدفوع")

                        pages.AppendLine(BuildInvoicePageHtml(loanID, customerNameStr, customerPhone, customerID, customerAddress,
                                                         guarantorName, guarantorPhone, guarantorID, guarantorAddress,
                                                         totalAmount, paidAmount, remaining, monthlyValue, monthsCount,
                                                         purchaseDate, dueDate, endDateStr, paymentStatus))
                    End While
                End Using
            End Using
        End Using

        Return WrapPrintDocument(pages.ToString())
    End Function

    Private Function BuildInvoicePageHtml(loanID As Integer,
                                      custName As String, custPhone As String, custID As String, custAddress As String,
                                      guarantorName As String, guarantorPhone As String, guarantorID As String, guarantorAddress As String,
                                      totalAmount As Decimal, paidAmount As Decimal, remainingAmount As Decimal,
                                      monthlyValue As Decimal, monthsCount As Integer,
                                      purchaseDate As String, dueDate As String, endDateStr As String,
                                      paymentStatus As String) As String
        ' Builds one invoice-page div from values already extracted and does no database access.
        ' Text values are escaped with SecurityElement.Escape, amounts are formatted with #,0.##,
        ' and the id is written as an integer. The CSS for these classes lives in
        ' WrapPrintDocument, so the class names here and there must match.
        Dim sb As New StringBuilder()

        ' واجهة الصفحة
        sb.AppendLine("<div class='invoice-page'>")
        sb.AppendLine("  <header class='inv-header'>")
        sb.AppendLine("    <div class='inv-brand'>")
        sb.AppendLine("      <div class='inv-logo' aria-hidden='true'></div>")
        sb.AppendLine("      <div class='inv-title'>")
        sb.AppendLine("        <div class='inv-name'>فاتورة أقساط</div>")
        sb.AppendLine("        <div class='inv-sub'>رقم الفاتورة: <strong>" & loanID.ToString() & "</strong></div>")
        sb.AppendLine("      </div>")
        sb.AppendLine("    </div>")
        sb.AppendLine("    <div class='inv-meta'>")
        ' Each page is stamped with the local time at which it was built, to the minute.
        sb.AppendLine("      <div>تاريخ الإنشاء: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm") & "</div>")
        sb.AppendLine("    </div>")
        sb.AppendLine("  </header>")

        sb.AppendLine("  <section class='inv-body'>")
        sb.AppendLine("    <div class='inv-columns'>")
        sb.AppendLine("      <div class='inv-col right'>")
        sb.AppendLine("        <div class='field'><div class='label'>الزبون</div><div class='value'>" & SecurityElement.Escape(custName) & "</div></div>")
        sb.AppendLine("        <div class='field'><div class='label'>هاتف الزبون</div><div class='value'>" & SecurityElement.Escape(custPhone) & "</div></div>")
        sb.AppendLine("        <div class='field'><div class='label'>الهوية</div><div class='value'>" & SecurityElement.Escape(custID) & "</div></div>")
        sb.AppendLine("        <div class='field'><div class='label'>العنوان</div><div class='value'>" & SecurityElement.Escape(custAddress) & "</div></div>")
        sb.AppendLine("      </div>")
        sb.AppendLine("      <div class='inv-col left'>")
        sb.AppendLine("        <div class='field'><div class='label'>المبلغ الكلي</div><div class='value'>" & String.Format("{0:#,0.##}", totalAmount) & " د.ع</div></div>")
        sb.AppendLine("        <div class='field'><div class='label'>المبلغ المدفوع</div><div class='value'>" & String.Format("{0:#,0.##}", paidAmount) & " د.ع</div></div>")
        sb.AppendLine("        <div class='field'><div class='label'>المبلغ المتبقي</div><div class='value'>" & String.Format("{0:#,0.##}", remainingAmount) & " د.ع</div></div>")
        ' Example: a monthly value of 125000 over 12 months prints 125,000 with the currency, then
        ' 12 with the month word.
        sb.AppendLine("        <div class='field'><div class='label'>القسط الشهري / عدد الأشهر</div><div class='value'>" & String.Format("{0:#,0.##}", monthlyValue) & " د.ع / " & monthsCount.ToString() & " شهر</div></div>")
        sb.AppendLine("        <div class='field'><div class='label'>تاريخ الشراء</div><div class='value'>" & SecurityElement.Escape(purchaseDate) & "</div></div>")
        sb.AppendLine("        <div class='field'><div class='label'>أول قسط / آخر قسط</div><div class='value'>" & SecurityElement.Escape(dueDate) & " / " & SecurityElement.Escape(endDateStr) & "</div></div>")
        sb.AppendLine("      </div>")
        sb.AppendLine("    </div>")

        sb.AppendLine("    <div class='guarantor-section'>")
        sb.AppendLine("      <div class='field'><div class='label'>الكفيل</div><div class='value'>" & SecurityElement.Escape(guarantorName) & "</div></div>")
        sb.AppendLine("      <div class='field'><div class='label'>هاتف الكفيل</div><div class='value'>" & SecurityElement.Escape(guarantorPhone) & "</div></div>")
        sb.AppendLine("      <div class='field'><div class='label'>هوية الكفيل</div><div class='value'>" & SecurityElement.Escape(guarantorID) & "</div></div>")
        sb.AppendLine("    </div>")
        sb.AppendLine("  </section>")

        sb.AppendLine("  <footer class='inv-footer'>")
        sb.AppendLine("    <div class='footer-left'>حالة السداد: <strong>" & SecurityElement.Escape(paymentStatus) & "</strong></div>")
        sb.AppendLine("    <div class='footer-right'>المبلغ الكلي: <strong>" & String.Format("{0:#,0.##}", totalAmount) & " د.ع</strong></div>")
        sb.AppendLine("  </footer>")
        sb.AppendLine("</div>")

        Return sb.ToString()
    End Function

    Private Function WrapPrintDocument(pagesHtml As String) As String
        ' Wraps the concatenated pages in a full HTML document whose stylesheet sets A4 portrait
        ' with 12 mm margins and lays out each invoice-page.
        Dim sb As New StringBuilder()
        sb.AppendLine("<!doctype html>")
        sb.AppendLine("<html lang='ar' dir='rtl'>")
        sb.AppendLine("<head>")
        sb.AppendLine("  <meta charset='utf-8'/>")
        sb.AppendLine("  <meta name='viewport' content='width=device-width,initial-scale=1'/>")
        sb.AppendLine("  <title>طباعة الفواتير</title>")
        sb.AppendLine("  <style>")
        ' صفحة A4 عمودية
        sb.AppendLine("    :root { --accent:#0b5ed7; --muted:#6c757d; --text:#111; }")
        sb.AppendLine("    html,body{height:100%;margin:0;padding:0;font-family:'Segoe UI','Noto Kufi Arabic',Tahoma,Arial; color:var(--text); background:#fff}")
        sb.AppendLine("    @page { size:A4 portrait; margin:12mm; }")
        ' كل فاتورة في صفحة A4 عمودية (height 297mm)
        sb.AppendLine("    .invoice-page { width:100%; height: calc(297mm - 24mm); box-sizing:border-box; page-break-after:always; display:flex; flex-direction:column; padding:16mm; }")
        sb.AppendLine("    .inv-header{display:flex;justify-content:space-between;align-items:center;margin-bottom:8px}")
        sb.AppendLine("    .inv-brand{display:flex;gap:12px;align-items:center}")
        sb.AppendLine("    .inv-logo{width:72px;height:72px;border-radius:10px;background:linear-gradient(135deg,var(--accent),#60a5fa)}")
        sb.AppendLine("    .inv-title .inv-name{font-size:22px;font-weight:800}")
        sb.AppendLine("    .inv-title .inv-sub{color:var(--muted);font-size:13px}")
        sb.AppendLine("    .inv-meta{font-size:12px;color:var(--muted)}")
        sb.AppendLine("    .inv-body{flex:1;display:flex;flex-direction:column;justify-content:flex-start}")
        sb.AppendLine("    .inv-columns{display:grid;grid-template-columns: 1fr 1fr;gap:12px 28px;margin-top:6mm}")
        sb.AppendLine("    .inv-col{display:flex;flex-direction:column;gap:8px}")
        sb.AppendLine("    .label{font-size:13px;color:var(--muted);margin-bottom:4px}")
        sb.AppendLine("    .value{font-size:18px;font-weight:700;color:#222}")
        sb.AppendLine("    .guarantor-section{margin-top:10px;border-top:1px dashed rgba(0,0,0,0.08);padding-top:10px;display:flex;gap:18px}")
        sb.AppendLine("    .inv-footer{display:flex;justify-content:space-between;align-items:center;margin-top:14px;border-top:1px solid rgba(0,0,0,0.06);padding-top:10px;font-size:14px;color:var(--muted)}")
        sb.AppendLine("    /* إخفاء كامل عناصر الويب التفاعلية */")
        sb.AppendLine("    .actions, .search-bar, .summary-bar, button, .delete-btn, .print-btn{display:none !important}")
        sb.AppendLine("    /* تحسينات للطباعة */")
        ' Exact color adjustment keeps background colours such as the logo gradient when printing,
        ' which browsers otherwise tend to drop.
        sb.AppendLine("    @media print { *{-webkit-print-color-adjust:exact;color-adjust:exact} .invoice-page{padding:12mm} }")
        sb.AppendLine("  </style>")
        sb.AppendLine("</head>")
        sb.AppendLine("<body>")
        sb.AppendLine(pagesHtml)
        sb.AppendLine("</body>")
        sb.AppendLine("</html>")
        Return sb.ToString()
    End Function

    '=============================
    ' InitializeWebView - تهيئة الـ WebView2 مع البيئة الصحيحة
    '=============================
    Private Async Function InitializeWebView() As Task
        ' Creates a default environment and waits for CoreWebView2 to exist before attaching the
        ' handler, because CoreWebView2 is null until initialization finishes. Callers must await
        ' this before touching CoreWebView2.
        Dim env = Await Microsoft.Web.WebView2.Core.CoreWebView2Environment.CreateAsync()
        Await WebView21.EnsureCoreWebView2Async(env)
        ' The handler is attached here only. Calling InitializeWebView a second time would add
        ' another handler, and every message would then be processed twice.
        AddHandler WebView21.CoreWebView2.WebMessageReceived, AddressOf WebView2_WebMessageReceived
    End Function

    '=============================
    ' WebView2_WebMessageReceived - يستقبل الرسائل من الـ HTML
    '=============================
    Private Async Sub WebView2_WebMessageReceived(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2WebMessageReceivedEventArgs)
        ' As an Async Sub event handler, anything thrown inside the Try, including after an Await,
        ' lands in the catch below and is shown in a message box rather than escaping to the UI
        ' thread.
        Try
            ' postMessage was given a JavaScript object, so WebMessageAsJson is that object's JSON
            ' text and RootElement is a JSON object.
            Dim doc = JsonDocument.Parse(e.WebMessageAsJson)
            Dim root = doc.RootElement

            Dim action As String = ""
            ' Each field is read only when it is present and of the expected kind; a missing or
            ' mistyped field keeps its default. An unknown or missing action matches no Case and
            ' does nothing. The output of TryGetProperty is discarded, and the property is fetched
            ' again by name.
            If root.TryGetProperty("action", Nothing) AndAlso root.GetProperty("action").ValueKind = JsonValueKind.String Then
                action = root.GetProperty("action").GetString()
            End If

            Select Case action
                Case "search"
                    Dim name As String = ""
                    Dim dateEnabled As Boolean = False
                    Dim startDate As String = ""
                    Dim endDate As String = ""

                    If root.TryGetProperty("name", Nothing) AndAlso root.GetProperty("name").ValueKind = JsonValueKind.String Then name = root.GetProperty("name").GetString()
                    ' dateEnabled is accepted only as a JSON true or false; any other kind leaves
                    ' it False.
                    If root.TryGetProperty("dateEnabled", Nothing) AndAlso (root.GetProperty("dateEnabled").ValueKind = JsonValueKind.True Or root.GetProperty("dateEnabled").ValueKind = JsonValueKind.False) Then dateEnabled = root.GetProperty("dateEnabled").GetBoolean()
                    If root.TryGetProperty("startDate", Nothing) AndAlso root.GetProperty("startDate").ValueKind = JsonValueKind.String Then startDate = root.GetProperty("startDate").GetString()
                    If root.TryGetProperty("endDate", Nothing) AndAlso root.GetProperty("endDate").ValueKind = JsonValueKind.String Then endDate = root.GetProperty("endDate").GetString()

                    ' The card markup is escaped for a backtick template literal and assigned to
                    ' the container's innerHTML, replacing whatever was shown before.
                    Dim newCards As String = GetCardsHtml(name, dateEnabled, startDate, endDate)
                    Dim escapedCards As String = EscapeForJsTemplate(newCards)
                    Await WebView21.CoreWebView2.ExecuteScriptAsync($"document.getElementById('cardsContainer').innerHTML = `{escapedCards}`;")

                    ' تحديث شريط الملخّص بالسيرفر باستخدام نفس العوامل
                    Await UpdateSummaryValues(name, dateEnabled, startDate, endDate)

                Case "showAll"
                    Dim dateEnabled As Boolean = False
                    Dim startDate As String = ""
                    Dim endDate As String = ""
                    If root.TryGetProperty("dateEnabled", Nothing) AndAlso (root.GetProperty("dateEnabled").ValueKind = JsonValueKind.True Or root.GetProperty("dateEnabled").ValueKind = JsonValueKind.False) Then dateEnabled = root.GetProperty("dateEnabled").GetBoolean()
                    If root.TryGetProperty("startDate", Nothing) AndAlso root.GetProperty("startDate").ValueKind = JsonValueKind.String Then startDate = root.GetProperty("startDate").GetString()
                    If root.TryGetProperty("endDate", Nothing) AndAlso root.GetProperty("endDate").ValueKind = JsonValueKind.String Then endDate = root.GetProperty("endDate").GetString()

                    ' Show-all passes an empty name, so only the date filter, if enabled, narrows
                    ' the list.
                    Dim allCards As String = GetCardsHtml("", dateEnabled, startDate, endDate)
                    Dim escapedAll As String = EscapeForJsTemplate(allCards)
                    Await WebView21.CoreWebView2.ExecuteScriptAsync($"document.getElementById('cardsContainer').innerHTML = `{escapedAll}`;")

                    ' تحديث شريط الملخّص ليطابق حالة عرض الكل
                    Await UpdateSummaryValues("", dateEnabled, startDate, endDate)

                Case "delete"
                    Dim loanId As Integer = 0
                    ' GetInt32 throws for a number that is not a 32-bit integer, and that ends in
                    ' the catch below.
                    If root.TryGetProperty("loanId", Nothing) AndAlso root.GetProperty("loanId").ValueKind = JsonValueKind.Number Then loanId = root.GetProperty("loanId").GetInt32()
                    ' The list is refreshed without any filter whether or not the delete ran or
                    ' succeeded, so an active search is cleared. DeleteLoan shows its own success
                    ' or error message first.
                    If loanId > 0 Then DeleteLoan(loanId)
                    Dim allCards As String = GetCardsHtml("", False, "", "")
                    Dim escapedAll As String = EscapeForJsTemplate(allCards)
                    Await WebView21.CoreWebView2.ExecuteScriptAsync($"document.getElementById('cardsContainer').innerHTML = `{escapedAll}`;")

                    ' تحديث الشريط بعد الحذف بدون فلتر (نتائج الكل)
                    Await UpdateSummaryValues("", False, "", "")

                Case "print"
                    Dim loanId As Integer = 0
                    If root.TryGetProperty("loanId", Nothing) AndAlso root.GetProperty("loanId").ValueKind = JsonValueKind.Number Then loanId = root.GetProperty("loanId").GetInt32()
                    ' A positive id opens a separate frmPrintLoanReport window for that loan,
                    ' shown without blocking this form.
                    If loanId > 0 Then
                        Dim frm As New frmPrintLoanReport(loanId)
                        frm.Show()
                    End If

                Case "printAll"
                    Dim name As String = ""
                    Dim dateEnabled As Boolean = False
                    Dim startDate As String = ""
                    Dim endDate As String = ""
                    If root.TryGetProperty("name", Nothing) AndAlso root.GetProperty("name").ValueKind = JsonValueKind.String Then name = root.GetProperty("name").GetString()
                    If root.TryGetProperty("dateEnabled", Nothing) AndAlso (root.GetProperty("dateEnabled").ValueKind = JsonValueKind.True Or root.GetProperty("dateEnabled").ValueKind = JsonValueKind.False) Then dateEnabled = root.GetProperty("dateEnabled").GetBoolean()
                    If root.TryGetProperty("startDate", Nothing) AndAlso root.GetProperty("startDate").ValueKind = JsonValueKind.String Then startDate = root.GetProperty("startDate").GetString()
                    If root.TryGetProperty("endDate", Nothing) AndAlso root.GetProperty("endDate").ValueKind = JsonValueKind.String Then endDate = root.GetProperty("endDate").GetString()

                    ' The full print document is queried and assembled before the window opens, so
                    ' a large result set is fully built first.
                    Dim printHtml As String = GetPrintHtmlForInvoices(name, dateEnabled, startDate, endDate)
                    ' استخدام فورم الطباعة الشاملة
                    Dim frmAll As New frmPrintAll(printHtml)
                    ' frmPrintAll receives the finished HTML and is shown non-modally.
                    frmAll.Show()

            End Select

        Catch ex As Exception
            MessageBox.Show("حدث خطأ أثناء تنفيذ الأمر من WebView: " & ex.Message)
        End Try
    End Sub

    '=============================
    ' UpdateSummaryValues - يحسب قيمة المبالغ ويرسلها إلى الـ WebView عبر دالة JavaScript
    ' ويجعل شريط الملخّص يظهر.
    '=============================
    Private Async Function UpdateSummaryValues(Optional name As String = "", Optional dateEnabled As Boolean = False, Optional startDate As String = "", Optional endDate As String = "") As Task
        ' Re-queries totals for the same filter and pushes them to the page's updateSummary
        ' function. The decimals start at 0, so with no matching rows the bar shows 0 for all
        ' three values. A query failure stops the accumulation at whatever was summed so far.
        Dim totalSum, paidSum, remainingSum As Decimal
        Dim cardsCount As Integer = 0

        Try
            Using con As New SqlConnection(connectionString)
                con.Open()
                ' Only the customer join is needed here because the filter reads customer name and
                ' phone. Paid amounts come from the same per-loan installment sum the cards use.
                Dim q As New StringBuilder("
                    SELECT 
                        l.TotalAmount,
                        ISNULL((
                            SELECT SUM(PaidAmount) FROM Installments i 
                            WHERE i.LoanID = l.LoanID
                        ), 0) AS PaidAmount
                    FROM Loans l
                    INNER JOIN Customers c ON l.CustomerID = c.CustomerID
                    WHERE 1=1
                ")

                If Not String.IsNullOrWhiteSpace(name) Then
                    q.Append(" AND (c.Name LIKE @name OR c.Phone LIKE @name)")
                End If
                If dateEnabled AndAlso Not String.IsNullOrWhiteSpace(startDate) AndAlso Not String.IsNullOrWhiteSpace(endDate) Then
                    q.Append(" AND l.PurchaseDate BETWEEN @startDate AND @endDate")
                End If

                Using cmd As New SqlCommand(q.ToString(), con)
                    If Not String.IsNullOrWhiteSpace(name) Then cmd.Parameters.AddWithValue("@name", "%" & name & "%")
                    If dateEnabled AndAlso Not String.IsNullOrWhiteSpace(startDate) AndAlso Not String.IsNullOrWhiteSpace(endDate) Then
                        cmd.Parameters.AddWithValue("@startDate", startDate)
                        cmd.Parameters.AddWithValue("@endDate", endDate)
                    End If

                    Using r = cmd.ExecuteReader()
                        ' Remaining is summed per loan, so it equals total minus paid overall.
                        ' Example: loans of 1,000 with 400 paid and 500 with 500 paid give totals
                        ' 1,500, 900 and 600.
                        While r.Read()
                            Dim totalAmount As Decimal = 0D, paidAmount As Decimal = 0D
                            If Not IsDBNull(r("TotalAmount")) Then Decimal.TryParse(r("TotalAmount").ToString(), totalAmount)
                            If Not IsDBNull(r("PaidAmount")) Then Decimal.TryParse(r("PaidAmount").ToString(), paidAmount)
                            totalSum += totalAmount
                            paidSum += paidAmount
                            remainingSum += totalAmount - paidAmount
                            cardsCount += 1
                        End While
                    End Using
                End Using
            End Using

        Catch

        End Try

        ' Amounts are formatted with #,0.## and passed as quoted strings so their group separators
        ' survive. The typeof check makes the script do nothing if updateSummary is not defined on
        ' the page.
        Try
            ' نرسل القيم الى WebView
            Dim js = $"
                (function(){{
                    if(typeof window.updateSummary === 'function') {{
                        window.updateSummary('{String.Format("{0:#,0.##}", totalSum)}','{String.Format("{0:#,0.##}", paidSum)}','{String.Format("{0:#,0.##}", remainingSum)}',{cardsCount});
                    }}
                }})();"
            ' ExecuteScriptAsync needs CoreWebView2 to be initialized, which the load handler
            ' ensures by awaiting InitializeWebView before anything else.
            Await WebView21.CoreWebView2.ExecuteScriptAsync(js)

        Catch

        End Try
    End Function

    '=============================
    ' Accounts_Guide_Load - حدث تحميل الفورم
    '=============================
    Private Async Sub Accounts_Guide_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Initialization is awaited before navigation, so the message handler is already attached
        ' when the page's buttons can first post messages. A failure in either step is reported in
        ' a message box.
        Try
            Await InitializeWebView()

            Dim initialCards As String = ""

            ' بناء HTML مع صفحة فارغة (سيظهر الرسالة الافتراضية)
            Dim finalHtml As String = GetHtml(initialCards)

            ' NavigateToString loads the shell page straight from memory; no cards are fetched
            ' until the user searches or shows all.
            WebView21.NavigateToString(finalHtml)

        Catch ex As Exception
            MessageBox.Show("فشل في تحميل البطاقات: " & ex.Message)
        End Try
    End Sub

End Class
