' Manages stock items in the SQL Server table add_item through an HTML page hosted in a WebView2
' control. On load the form waits for the WebView2 core, subscribes to web messages, and renders
' one page whose table rows are read straight from the database. The page's script posts insert,
' update or delete requests as JSON objects to WebMessageReceived, which validates them into an
' ItemInput and runs InsertItem, UpdateItem or a delete on a fresh connection. After a handled
' message the whole page is rebuilt with LoadItems. User-input errors travel as
' InvalidItemException and are shown as warnings.
Imports System.Text
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core
Imports System.Data.SqlClient

''' <summary>
''' The class declares no fields of its own. State between the page and the host lives in the page
''' (hidden inputs and which button is visible) and in the database, so each message is handled from
''' scratch.
''' </summary>
Public Class frm_add_item
    ''' <summary>
    ''' Marks errors in what the user typed. WebMessageReceived catches it apart from other
    ''' exceptions, so its message is shown as-is in a warning box with no error prefix, and
    ''' LoadItems is skipped.
    ''' </summary>
    Private Class InvalidItemException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>
    ''' Holds the values ReadItem has checked: Name and Barcode trimmed, Name non-empty, prices
    ''' non-negative. The sign of Quantity is checked later by InsertItem and UpdateItem because
    ''' their rules differ.
    ''' </summary>
    Private Class ItemInput
        Public Name As String
        Public Barcode As String
        Public Quantity As Decimal
        Public PurchasePrice As Decimal
        Public CashSalePrice As Decimal
        Public SalePrice As Decimal
        Public Supplier As String
        Public Notes As String
    End Class

    ''' <summary>
    ''' The await must finish before CoreWebView2 is non-null, so the handler is attached only after
    ''' it. The handler is attached before the first navigation, so the page cannot post a message
    ''' before it is subscribed. This is an Async Sub, so a database error thrown by LoadItems here
    ''' is not caught by any Try in this class.
    ''' </summary>
    Private Async Sub frm_add_item_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Await WebView21.EnsureCoreWebView2Async(Nothing)
        AddHandler WebView21.CoreWebView2.WebMessageReceived, AddressOf WebMessageReceived
        LoadItems()
    End Sub

    ''' <summary>
    ''' Rebuilds the page, including a fresh database read, and replaces the current document. This
    ''' clears the form, the search box and edit mode. The new page recomputes its totals on
    ''' DOMContentLoaded.
    ''' </summary>
    Private Sub LoadItems()
        Dim htmlContent As String = GetHtmlContent()
        WebView21.NavigateToString(htmlContent)
    End Sub

    ''' <summary>
    ''' Builds the whole document (CSS, markup and script) as one string. The table body is filled
    ''' by GenerateItemsTable during the build, so a database error propagates to the caller of
    ''' LoadItems.
    ''' </summary>
    Private Function GetHtmlContent() As String
        Dim html As New StringBuilder()

        html.AppendLine("<!DOCTYPE html>")
        html.AppendLine("<html lang='ar' dir='rtl'>")
        html.AppendLine("<head>")
        html.AppendLine("<meta charset='UTF-8'>")
        html.AppendLine("<meta name='viewport' content='width=device-width, initial-scale=1.0'>")
        html.AppendLine("<title>إدارة المواد</title>")
        html.AppendLine("<style>")
        html.AppendLine("body {")
        html.AppendLine("  font-family: Arial, sans-serif;")
        html.AppendLine("  background-color: #f4f4f9;")
        html.AppendLine("  color: #333;")
        html.AppendLine("  margin: 0;")
        html.AppendLine("  padding: 20px;")
        html.AppendLine("  display: flex;")
        html.AppendLine("  justify-content: center;")
        html.AppendLine("  align-items: center;")
        html.AppendLine("  min-height: 100vh;")
        html.AppendLine("}")
        html.AppendLine(".table-style { user-select: none; }")
        html.AppendLine("* {")
        html.AppendLine("  user-select: none;")
        html.AppendLine("  -webkit-user-select: none;")
        html.AppendLine("  -moz-user-select: none;")
        html.AppendLine("  -ms-user-select: none;")
        html.AppendLine("}")
        html.AppendLine(".container {")
        html.AppendLine("  background-color: #fff;")
        html.AppendLine("  padding: 20px;")
        html.AppendLine("  border-radius: 10px;")
        html.AppendLine("  box-shadow: 0 4px 8px rgba(0, 0, 0, 0.1);")
        html.AppendLine("  width: 100%;")
        html.AppendLine("  max-width: 1000px;")
        html.AppendLine("}")
        html.AppendLine("form, .search-bar {")
        html.AppendLine("  display: flex;")
        html.AppendLine("  flex-direction: column;")
        html.AppendLine("  gap: 10px;")
        html.AppendLine("  margin-bottom: 20px;")
        html.AppendLine("}")
        html.AppendLine("input, textarea, button {")
        html.AppendLine("  padding: 10px;")
        html.AppendLine("  border: 1px solid #ccc;")
        html.AppendLine("  border-radius: 5px;")
        html.AppendLine("  font-size: 16px;")
        html.AppendLine("}")
        html.AppendLine("button {")
        html.AppendLine("  background-color: #28a745;")
        html.AppendLine("  color: white;")
        html.AppendLine("  border: none;")
        html.AppendLine("  cursor: pointer;")
        html.AppendLine("}")
        html.AppendLine("button:hover { background-color: #218838; }")
        html.AppendLine("#editBtn {")
        html.AppendLine("  background-color: #ffc107;")
        html.AppendLine("  display: none;")
        html.AppendLine("}")
        html.AppendLine("#editBtn:hover { background-color: #e0a800; }")
        html.AppendLine("table {")
        html.AppendLine("  width: 100%;")
        html.AppendLine("  border-collapse: collapse;")
        html.AppendLine("  margin-top: 20px;")
        html.AppendLine("}")
        html.AppendLine("th, td {")
        html.AppendLine("  padding: 12px;")
        html.AppendLine("  text-align: right;")
        html.AppendLine("  border-bottom: 1px solid #ddd;")
        html.AppendLine("}")
        html.AppendLine("th {")
        html.AppendLine("  background-color: #343a40;")
        html.AppendLine("  color: white;")
        html.AppendLine("  font-weight: bold;")
        html.AppendLine("}")
        html.AppendLine("#searchBox {")
        html.AppendLine("  width: 100%;")
        html.AppendLine("  font-size: 15px;")
        html.AppendLine("  padding: 10px;")
        html.AppendLine("  margin-bottom: 15px;")
        html.AppendLine("  border: 1px solid #ccc;")
        html.AppendLine("  border-radius: 6px;")
        html.AppendLine("}")
        html.AppendLine("tbody tr {")
        html.AppendLine("  transition: transform 0.3s ease, background-color 0.3s ease;")
        html.AppendLine("}")
        html.AppendLine("tbody tr:hover {")
        html.AppendLine("  background-color: #e2f0d9;")
        html.AppendLine("  transform: scale(1.01);")
        html.AppendLine("}")
        html.AppendLine(".action-btn {")
        html.AppendLine("  padding: 5px 10px;")
        html.AppendLine("  margin: 0 5px;")
        html.AppendLine("  border-radius: 4px;")
        html.AppendLine("  cursor: pointer;")
        html.AppendLine("}")
        html.AppendLine(".edit-btn {")
        html.AppendLine("  background-color: #17a2b8;")
        html.AppendLine("  color: white;")
        html.AppendLine("}")
        html.AppendLine(".delete-btn {")
        html.AppendLine("  background-color: #dc3545;")
        html.AppendLine("  color: white;")
        html.AppendLine("}")
        html.AppendLine(".stats-container {")
        html.AppendLine("  display: flex;")
        html.AppendLine("  justify-content: space-between;")
        html.AppendLine("  gap: 20px;")
        html.AppendLine("  margin-bottom: 20px;")
        html.AppendLine("  flex-wrap: wrap;")
        html.AppendLine("}")
        html.AppendLine(".stat-card {")
        html.AppendLine("  flex: 1;")
        html.AppendLine("  min-width: 220px;")
        html.AppendLine("  background: linear-gradient(135deg, #4CAF50, #2E7D32);")
        html.AppendLine("  color: white;")
        html.AppendLine("  padding: 20px;")
        html.AppendLine("  border-radius: 12px;")
        html.AppendLine("  box-shadow: 0 4px 10px rgba(0,0,0,0.15);")
        html.AppendLine("  text-align: center;")
        html.AppendLine("  transition: transform 0.3s ease;")
        html.AppendLine("}")
        html.AppendLine(".stat-card:hover { transform: scale(1.05); }")
        html.AppendLine(".stat-card h3 { margin: 0; font-size: 18px; font-weight: 500; }")
        html.AppendLine(".stat-card p { margin-top: 10px; font-size: 22px; font-weight: bold; }")
        html.AppendLine("</style>")
        html.AppendLine("</head>")
        html.AppendLine("<body>")
        html.AppendLine("<div class='container'>")
        html.AppendLine("<div class='stats-container'>")
        html.AppendLine("  <div class='stat-card'>")
        html.AppendLine("    <h3>💵 إجمالي سعر الشراء</h3>")
        html.AppendLine("    <p id='totalPurchase'>0</p>")
        html.AppendLine("  </div>")
        html.AppendLine("  <div class='stat-card'>")
        html.AppendLine("    <h3>💳 إجمالي البيع بالتقسيط</h3>")
        html.AppendLine("    <p id='totalInstallment'>0</p>")
        html.AppendLine("  </div>")
        html.AppendLine("  <div class='stat-card'>")
        html.AppendLine("    <h3>💰 إجمالي البيع النقدي</h3>")
        html.AppendLine("    <p id='totalCash'>0</p>")
        html.AppendLine("  </div>")
        html.AppendLine("</div>")
        html.AppendLine("<h1>إدارة المواد</h1>")
        html.AppendLine("<form id='materialForm'>")
        ' itemId holds the id of the row being edited, or 0 outside edit mode. originalQuantity
        ' holds the quantity the row had when opened; UpdateItem compares against it to detect a
        ' quantity that was changed by someone else in the meantime.
        html.AppendLine("<input type='hidden' id='itemId' value='0'>")
        html.AppendLine("<input type='hidden' id='originalQuantity' value='0'>")
        html.AppendLine("<label>الباركود</label>")
        html.AppendLine("<input type='text' id='barcode' autocomplete='off' />")
        html.AppendLine("<label>اسم المادة</label>")
        html.AppendLine("<input type='text' id='materialName' required autocomplete='off' />")
        html.AppendLine("<label>الكمية</label>")
        ' Quantity and price fields are plain text, not number inputs, so readNumber can accept
        ' Arabic-Indic or Persian digits and grouping separators.
        html.AppendLine("<input type='text' id='quantity' required autocomplete='off' />")
        html.AppendLine("<label>سعر الشراء</label>")
        html.AppendLine("<input type='text' id='purchasePrice' required autocomplete='off' />")
        html.AppendLine("<label>سعر البيع النقدي</label>")
        html.AppendLine("<input type='text' id='cashSalePrice' required autocomplete='off' />")
        html.AppendLine("<label>سعر البيع</label>")
        html.AppendLine("<input type='text' id='salePrice' required autocomplete='off' />")
        html.AppendLine("<label>المورد</label>")
        html.AppendLine("<input type='text' id='supplier' autocomplete='off' />")
        html.AppendLine("<label>الملاحظة</label>")
        html.AppendLine("<textarea id='notes' autocomplete='off'></textarea>")
        ' Only one of saveBtn and editBtn is visible at a time. submitForm derives the action from
        ' saveBtn being hidden, so editItem and resetForm must keep the two in step.
        html.AppendLine("<button type='submit' id='saveBtn'>إضافة</button>")
        html.AppendLine("<button type='button' id='editBtn'>تعديل</button>")
        html.AppendLine("<button type='button' id='cancelBtn' style='background-color: #6c757d; display: none;'>إلغاء</button>")
        html.AppendLine("</form>")
        html.AppendLine("<h2>بيانات المخزن</h2>")
        html.AppendLine("<label>🔍 البحث عن مادة</label>")
        html.AppendLine("<input type='text' id='searchBox' placeholder='اكتب اسم المادة للبحث...' onkeyup='filterTable()' />")
        html.AppendLine("<table id='itemsTable'>")
        html.AppendLine("<thead>")
        html.AppendLine("<tr>")
        html.AppendLine("<th>#</th>")
        html.AppendLine("<th>اسم المادة</th>")
        html.AppendLine("<th>الباركود</th>")
        html.AppendLine("<th>الكمية</th>")
        html.AppendLine("<th>سعر الشراء</th>")
        html.AppendLine("<th>سعر البيع النقدي</th>")
        html.AppendLine("<th>سعر البيع</th>")
        html.AppendLine("<th>المورد</th>")
        html.AppendLine("<th>الملاحظات</th>")
        html.AppendLine("<th>الإجراءات</th>")
        html.AppendLine("</tr>")
        html.AppendLine("</thead>")
        html.AppendLine("<tbody id='itemsTableBody'>")
        ' Each generated row carries data-* attributes with the raw item values, which editItem
        ' reads back.
        html.AppendLine(GenerateItemsTable())
        html.AppendLine("</tbody>")
        html.AppendLine("</table>")
        html.AppendLine("</div>")
        html.AppendLine("<script>")
        html.AppendLine("const form = document.getElementById('materialForm');")
        html.AppendLine("const saveBtn = document.getElementById('saveBtn');")
        html.AppendLine("const editBtn = document.getElementById('editBtn');")
        html.AppendLine("const cancelBtn = document.getElementById('cancelBtn');")
        html.AppendLine("")
        ' preventDefault keeps the form from navigating away. The browser's required checks apply
        ' only to this submit path; editBtn is type='button', so its click skips them and relies
        ' on readNumber and ReadItem instead.
        html.AppendLine("form.addEventListener('submit', function (e) {")
        html.AppendLine("  e.preventDefault();")
        html.AppendLine("  submitForm();")
        html.AppendLine("});")
        html.AppendLine("")
        html.AppendLine("editBtn.addEventListener('click', function () {")
        html.AppendLine("  submitForm();")
        html.AppendLine("});")
        html.AppendLine("")
        html.AppendLine("cancelBtn.addEventListener('click', function () {")
        html.AppendLine("  resetForm();")
        html.AppendLine("});")
        html.AppendLine("")
        html.AppendLine("// يقرأ الرقم المكتوب بالأرقام العربية أو الفارسية أو اللاتينية، ويرجع null إذا لم يكن رقماً")
        ' Example: '١٢٫٥' maps each digit to its index, turns '٫' into '.' and gives '12.5', then
        ' 12.5. The explicit '' test matters because Number('') is 0, so an empty or
        ' whitespace-only field would otherwise send 0. Text such as '12a' yields null, which is
        ' posted as JSON null and rejected by the server's ReadNumber.
        html.AppendLine("function readNumber(id) {")
        html.AppendLine("  const text = document.getElementById(id).value")
        html.AppendLine("    .replace(/[٠-٩]/g, d => '٠١٢٣٤٥٦٧٨٩'.indexOf(d))")
        html.AppendLine("    .replace(/[۰-۹]/g, d => '۰۱۲۳۴۵۶۷۸۹'.indexOf(d))")
        html.AppendLine("    .replace(/٫/g, '.')")
        html.AppendLine("    .replace(/[,٬\s]/g, '');")
        html.AppendLine("  const value = text === '' ? NaN : Number(text);")
        html.AppendLine("  return Number.isFinite(value) ? value : null;")
        html.AppendLine("}")
        html.AppendLine("")
        html.AppendLine("function submitForm() {")
        html.AppendLine("  const material = {")
        ' parseInt of a missing or non-numeric id gives NaN, which || turns into 0.
        html.AppendLine("    id: parseInt(document.getElementById('itemId').value) || 0,")
        html.AppendLine("    name: document.getElementById('materialName').value,")
        html.AppendLine("    barcode: document.getElementById('barcode').value,")
        html.AppendLine("    quantity: readNumber('quantity'),")
        ' Read with Number rather than readNumber because editItem writes it from the
        ' invariant-format data attribute, for example '10.5'.
        html.AppendLine("    originalQuantity: Number(document.getElementById('originalQuantity').value),")
        html.AppendLine("    purchasePrice: readNumber('purchasePrice'),")
        html.AppendLine("    cashSalePrice: readNumber('cashSalePrice'),")
        html.AppendLine("    salePrice: readNumber('salePrice'),")
        html.AppendLine("    supplier: document.getElementById('supplier').value || '',")
        html.AppendLine("    notes: document.getElementById('notes').value,")
        ' Edit mode is recognised only by saveBtn being hidden, which editItem sets and resetForm
        ' undoes.
        html.AppendLine("    action: saveBtn.style.display === 'none' ? 'update' : 'insert'")
        html.AppendLine("  };")
        ' Posting an object makes WebView2 deliver it as JSON through WebMessageAsJson. A null
        ' from readNumber stays null in that JSON.
        html.AppendLine("  window.chrome.webview.postMessage(material);")
        ' Recomputes from the rows currently shown. When the host handles the message it
        ' re-navigates the page, and DOMContentLoaded recalculates from the new rows anyway.
        html.AppendLine("  setTimeout(calculateStats, 300);")
        html.AppendLine("}")
        html.AppendLine("")
        html.AppendLine("function resetForm() {")
        ' form.reset clears the visible fields. itemId is then set to '0' explicitly so the next
        ' submit does not carry the old id.
        html.AppendLine("  form.reset();")
        html.AppendLine("  document.getElementById('itemId').value = '0';")
        html.AppendLine("  saveBtn.style.display = 'block';")
        html.AppendLine("  editBtn.style.display = 'none';")
        html.AppendLine("  cancelBtn.style.display = 'none';")
        html.AppendLine("  calculateStats();")
        html.AppendLine("}")
        html.AppendLine("")
        html.AppendLine("// بيانات المادة محفوظة على سطرها، فلا تتأثر بعلامات التنصيص أو تعدد الأسطر")
        html.AppendLine("function editItem(button) {")
        ' dataset maps data-purchase to item.purchase, data-cash to item.cash and so on, and
        ' returns the HTML-decoded text written by GenerateItemsTable.
        html.AppendLine("  const item = button.closest('tr').dataset;")
        html.AppendLine("  document.getElementById('itemId').value = item.id;")
        html.AppendLine("  document.getElementById('barcode').value = item.barcode;")
        html.AppendLine("  document.getElementById('materialName').value = item.name;")
        ' Number turns '12.50' into 12.5 for display. originalQuantity keeps the raw attribute
        ' string, which submitForm later converts with Number.
        html.AppendLine("  document.getElementById('quantity').value = Number(item.quantity);")
        html.AppendLine("  document.getElementById('originalQuantity').value = item.quantity;")
        html.AppendLine("  document.getElementById('purchasePrice').value = Number(item.purchase);")
        html.AppendLine("  document.getElementById('cashSalePrice').value = Number(item.cash);")
        html.AppendLine("  document.getElementById('salePrice').value = Number(item.sale);")
        html.AppendLine("  document.getElementById('supplier').value = item.supplier;")
        html.AppendLine("  document.getElementById('notes').value = item.notes;")
        html.AppendLine("")
        html.AppendLine("  saveBtn.style.display = 'none';")
        html.AppendLine("  editBtn.style.display = 'block';")
        html.AppendLine("  cancelBtn.style.display = 'block';")
        html.AppendLine("}")
        html.AppendLine("")
        ' id arrives as a numeric literal written into the onclick attribute by
        ' GenerateItemsTable.
        html.AppendLine("function deleteItem(id) {")
        html.AppendLine("  if (confirm('هل أنت متأكد من حذف هذه المادة؟')) {")
        html.AppendLine("    window.chrome.webview.postMessage({ action: 'delete', id: id });")
        html.AppendLine("    setTimeout(calculateStats, 300);")
        html.AppendLine("  }")
        html.AppendLine("}")
        html.AppendLine("")
        html.AppendLine("function filterTable() {")
        html.AppendLine("  const input = document.getElementById('searchBox');")
        ' Does a case-insensitive substring match on the name column, cells[1]; cells[0] is the
        ' row counter. An empty filter matches every row and shows them all again.
        html.AppendLine("  const filter = input.value.toLowerCase();")
        html.AppendLine("  const rows = document.querySelectorAll('#itemsTableBody tr');")
        html.AppendLine("")
        html.AppendLine("  rows.forEach(row => {")
        html.AppendLine("    const materialName = row.cells[1].innerText.toLowerCase();")
        html.AppendLine("    row.style.display = materialName.includes(filter) ? '' : 'none';")
        html.AppendLine("  });")
        html.AppendLine("}")
        html.AppendLine("")
        html.AppendLine("// تعطيل زر الماوس الأيمن")
        html.AppendLine("document.addEventListener('contextmenu', function (e) {")
        html.AppendLine("  e.preventDefault();")
        html.AppendLine("});")
        html.AppendLine("")
        html.AppendLine("// تعطيل اختصارات لوحة المفاتيح")
        html.AppendLine("document.addEventListener('keydown', function (e) {")
        html.AppendLine("  // قائمة الأزرار الممنوعة")
        html.AppendLine("  if (")
        html.AppendLine("    e.key === 'F12' ||")
        html.AppendLine("    (e.ctrlKey && e.shiftKey && e.key === 'I') ||")
        html.AppendLine("    (e.ctrlKey && e.shiftKey && e.key === 'J') ||")
        html.AppendLine("    (e.ctrlKey && e.key === 'U') ||")
        html.AppendLine("    (e.ctrlKey && e.key === 'S') ||")
        html.AppendLine("    (e.ctrlKey && e.key === 'P')")
        html.AppendLine("  ) {")
        html.AppendLine("    e.preventDefault();")
        html.AppendLine("  }")
        html.AppendLine("});")
        ' Example: a row with quantity 2, purchase 10, cash 12 and sale 15 adds 20, 24 and 30 to
        ' the three totals. Indexes 3 to 6 follow the header order, so reordering columns means
        ' updating them. Rows hidden by the filter still count. An empty cell, from a NULL in the
        ' database, counts as 0 through || '0'. The sale price column feeds totalInstallment.
        html.AppendLine("function calculateStats() {")
        html.AppendLine("  let totalPurchase = 0, totalCash = 0, totalInstallment = 0;")
        html.AppendLine("  document.querySelectorAll('#itemsTableBody tr').forEach(row => {")
        html.AppendLine("    const qty = parseFloat(row.cells[3].innerText || '0');")
        html.AppendLine("    const purchase = parseFloat(row.cells[4].innerText || '0');")
        html.AppendLine("    const cash = parseFloat(row.cells[5].innerText || '0');")
        html.AppendLine("    const installment = parseFloat(row.cells[6].innerText || '0');")
        html.AppendLine("    totalPurchase += qty * purchase;")
        html.AppendLine("    totalCash += qty * cash;")
        html.AppendLine("    totalInstallment += qty * installment;")
        html.AppendLine("  });")
        ' Formatted with the browser's locale, with at most two fraction digits.
        html.AppendLine("  document.getElementById('totalPurchase').innerText = totalPurchase.toLocaleString(undefined, { maximumFractionDigits: 2 });")
        html.AppendLine("  document.getElementById('totalCash').innerText = totalCash.toLocaleString(undefined, { maximumFractionDigits: 2 });")
        html.AppendLine("  document.getElementById('totalInstallment').innerText = totalInstallment.toLocaleString(undefined, { maximumFractionDigits: 2 });")
        html.AppendLine("}")
        html.AppendLine("window.addEventListener('DOMContentLoaded', () => { calculateStats(); });")
        html.AppendLine("</script>")
        html.AppendLine("</body>")
        html.AppendLine("</html>")

        Return html.ToString()
    End Function


    Private Function GenerateItemsTable() As String
        Dim tableContent As New StringBuilder()
        ' Server=. points at the local default SQL Server instance, and Trusted_Connection logs in
        ' with the current Windows account. The same string appears again in WebMessageReceived,
        ' so the two must be changed together.
        Dim connStr As String = "Server=.;Database=Welbedor_pro;Trusted_Connection=True;"

        Using conn As New SqlConnection(connStr)
            conn.Open()

            ' Newest ids come first. rowIndex gives display numbers 1 to n, which are not the ids.
            Dim sql As String = "SELECT id, materialName, barcode, quantity, purchasePrice, cashSalePrice, salePrice, supplier, notes FROM add_item ORDER BY id DESC"
            Dim cmd As New SqlCommand(sql, conn)
            Dim reader As SqlDataReader = cmd.ExecuteReader()

            ' قيم كنصوص آمنة لاستخدامها داخل وسوم HTML (رفض لأي أكواد تنفيذية)
            Dim safeText = Function(column As String) System.Net.WebUtility.HtmlEncode(reader(column).ToString())
            ' قيم كنصوص بصيغة لاتينية ثابتة (سعر نصي) لمنع خطأ الفصلة العشرية
            Dim invariantNumber = Function(column As String)
                                      ' A NULL becomes "0" so the form shows 0. Otherwise the
                                      ' decimal is written with InvariantCulture: a stored 12.5
                                      ' always gives "12.5", even under a culture whose decimal
                                      ' separator is a comma, so Number in editItem can parse it.
                                      If Not IsDBNull(reader(column)) Then
                                          Return Convert.ToDecimal(reader(column)).ToString(System.Globalization.CultureInfo.InvariantCulture)
                                      End If
                                      Return "0"
                                  End Function

            ' Counts rows for the first column only; nothing else depends on it.
            Dim rowIndex As Integer = 1

            While reader.Read()
                ' The integer id is written unencoded. Text columns go through safeText, so a
                ' quote inside a name cannot end the attribute early, and the browser decodes it
                ' back for dataset.
                tableContent.Append($"<tr data-id=""{reader("id")}"" data-name=""{safeText("materialName")}"" data-barcode=""{safeText("barcode")}""")
                tableContent.Append($" data-quantity=""{invariantNumber("quantity")}"" data-purchase=""{invariantNumber("purchasePrice")}"" data-cash=""{invariantNumber("cashSalePrice")}"" data-sale=""{invariantNumber("salePrice")}""")
                tableContent.Append($" data-supplier=""{safeText("supplier")}"" data-notes=""{safeText("notes")}"">")
                tableContent.Append($"<td>{rowIndex}</td>")
                tableContent.Append($"<td>{safeText("materialName")}</td>")
                tableContent.Append($"<td>{safeText("barcode")}</td>")
                ' Cell text uses the invariant format so parseFloat in calculateStats reads the
                ' values correctly. A NULL gives an empty cell, which calculateStats treats as 0.
                tableContent.Append($"<td>{Convert.ToString(reader("quantity"), System.Globalization.CultureInfo.InvariantCulture)}</td>")
                tableContent.Append($"<td>{Convert.ToString(reader("purchasePrice"), System.Globalization.CultureInfo.InvariantCulture)}</td>")
                tableContent.Append($"<td>{Convert.ToString(reader("cashSalePrice"), System.Globalization.CultureInfo.InvariantCulture)}</td>")
                tableContent.Append($"<td>{Convert.ToString(reader("salePrice"), System.Globalization.CultureInfo.InvariantCulture)}</td>")
                tableContent.Append($"<td>{safeText("supplier")}</td>")
                tableContent.Append($"<td>{safeText("notes")}</td>")
                ' editItem(this) finds its row through closest('tr') and reads the row's data-*
                ' attributes. deleteItem receives the raw numeric id.
                tableContent.Append($"<td><button type='button' class='action-btn edit-btn' onclick='editItem(this)'>تعديل</button><button type='button' class='action-btn delete-btn' onclick='deleteItem({reader("id")})'>حذف</button></td>")
                tableContent.Append("</tr>")
                rowIndex += 1
            End While
        End Using

        Return tableContent.ToString()
    End Function



    ' قراءة رقم من المرسل ويرفض أي قيمة ليست رقماً
    Private Function ReadNumber(ByVal doc As JsonElement, ByVal field As String, ByVal label As String) As Decimal
        ' GetProperty throws KeyNotFoundException for an absent field, which lands in the general
        ' handler. The ValueKind test rejects JSON null (sent by the page for unreadable input)
        ' and strings such as "12". TryGetDecimal fails for numbers outside Decimal's range, such
        ' as 1e30. Both cases give a message naming label.
        Dim value As JsonElement = doc.GetProperty(field)
        Dim result As Decimal
        If value.ValueKind <> JsonValueKind.Number OrElse Not value.TryGetDecimal(result) Then
            Throw New InvalidItemException($"اكتب رقماً صحيحاً في حقل ({label}).")
        End If
        Return result
    End Function

    Private Function ReadItem(ByVal doc As JsonElement) As ItemInput
        ' GetString on a JSON null returns Nothing, and Trim would then throw
        ' NullReferenceException, handled as a general error. Supplier and Notes are stored
        ' without trimming.
        Dim item As New ItemInput With {
            .Name = doc.GetProperty("name").GetString().Trim(),
            .Barcode = doc.GetProperty("barcode").GetString().Trim(),
            .Supplier = doc.GetProperty("supplier").GetString(),
            .Notes = doc.GetProperty("notes").GetString()
        }
        ' Whitespace-only names are already "" after Trim. The name is checked before the numbers,
        ' so it is the first problem reported.
        If item.Name = "" Then
            Throw New InvalidItemException("اكتب اسم المادة.")
        End If
        ' Each ReadNumber call can throw, so the fields are checked in this order and only the
        ' first bad one is reported.
        item.Quantity = ReadNumber(doc, "quantity", "الكمية")
        item.PurchasePrice = ReadNumber(doc, "purchasePrice", "سعر الشراء")
        item.CashSalePrice = ReadNumber(doc, "cashSalePrice", "سعر البيع النقدي")
        item.SalePrice = ReadNumber(doc, "salePrice", "سعر البيع")
        ' Zero prices pass. Quantity is left to the callers because UpdateItem accepts a negative
        ' quantity as long as it was not changed.
        If item.PurchasePrice < 0 OrElse item.CashSalePrice < 0 OrElse item.SalePrice < 0 Then
            Throw New InvalidItemException("الأسعار لا تكون بالسالب.")
        End If
        Return item
    End Function

    ''' <summary>
    ''' AddWithValue infers SQL types from the .NET values: String as nvarchar and Decimal as
    ''' decimal. Both insert and update statements share this helper, so its parameter names must
    ''' match their SQL text.
    ''' </summary>
    Private Sub AddItemParameters(ByVal cmd As SqlCommand, ByVal item As ItemInput)
        cmd.Parameters.AddWithValue("@barcode", item.Barcode)
        cmd.Parameters.AddWithValue("@name", item.Name)
        cmd.Parameters.AddWithValue("@quantity", item.Quantity)
        cmd.Parameters.AddWithValue("@purchasePrice", item.PurchasePrice)
        cmd.Parameters.AddWithValue("@cashSalePrice", item.CashSalePrice)
        cmd.Parameters.AddWithValue("@salePrice", item.SalePrice)
        cmd.Parameters.AddWithValue("@supplier", item.Supplier)
        cmd.Parameters.AddWithValue("@notes", item.Notes)
    End Sub

    ' إضافة مادة جديدة
    ' القاعدة الصارمة: المادة تتحدد باسمها. لا تكرار للاسم أبداً. الباركود لمادة واحدة.
    ' إذا كان الباركود لمادة أخرى، يُرفض الحفظ ولا يُسمح بنقل الباركود تلقائياً.
    Private Sub InsertItem(ByVal conn As SqlConnection, ByVal item As ItemInput)
        ' A new or added quantity may not be negative; zero is accepted.
        If item.Quantity < 0 Then
            Throw New InvalidItemException("الكمية لا تكون بالسالب.")
        End If

        ' 1) التحقق من الباركود قبل أي تغيير
        If item.Barcode <> "" Then
            ' Example: barcode X belongs to Tea. Saving Coffee with X returns "Tea" and is
            ' rejected. Saving Tea with X passes, because NOT EXISTS finds Tea's own row with X,
            ' even if some other row also uses X.
            Using checkCmd As New SqlCommand("
                SELECT TOP 1 materialName FROM add_item
                WHERE barcode = @barcode AND materialName <> @name
                  AND NOT EXISTS (SELECT 1 FROM add_item WHERE barcode = @barcode AND materialName = @name)", conn)
                checkCmd.Parameters.AddWithValue("@barcode", item.Barcode)
                checkCmd.Parameters.AddWithValue("@name", item.Name)
                ' ExecuteScalar returns Nothing when no row matches, meaning the barcode is free
                ' for this name.
                Dim usedBy = checkCmd.ExecuteScalar()
                If usedBy IsNot Nothing Then
                    Throw New InvalidItemException($"الباركود مستخدم للمادة ({usedBy}). إذا هي نفس المادة اكتب اسمها نفسه، وإلا غير الباركود. لم يحفظ شيء.")
                End If
            End Using
        End If

        ' 2) البحث عن المادة باسمها نفسه
        Dim existingId As Integer = 0
        ' existingId stays 0 when no row has this name, and 0 is the new-item marker tested below.
        Dim existingQty As Decimal = 0
        ' If several rows share the name, the one with the same barcode is preferred, then the
        ' lowest id.
        Using searchCmd As New SqlCommand("
            SELECT TOP 1 id, quantity FROM add_item WHERE materialName = @name
            ORDER BY CASE WHEN barcode = @barcode THEN 0 ELSE 1 END, id", conn)
            searchCmd.Parameters.AddWithValue("@name", item.Name)
            searchCmd.Parameters.AddWithValue("@barcode", item.Barcode)
            Using reader As SqlDataReader = searchCmd.ExecuteReader()
                If reader.Read() Then
                    existingId = Convert.ToInt32(reader("id"))
                    existingQty = Convert.ToDecimal(reader("quantity"))
                End If
            End Using
        End Using

        ' 3) مادة جديدة: إضافة مباشرة
        If existingId = 0 Then
            ' Nothing is changed before this point, so a rejected barcode leaves the table
            ' untouched.
            Using insertCmd As New SqlCommand("INSERT INTO add_item (barcode, materialName, quantity, purchasePrice, cashSalePrice, salePrice, supplier, notes) VALUES (@barcode, @name, @quantity, @purchasePrice, @cashSalePrice, @salePrice, @supplier, @notes)", conn)
                AddItemParameters(insertCmd, item)
                insertCmd.ExecuteNonQuery()
            End Using
            MessageBox.Show("✅ تمت إضافة المادة بنجاح", "نجاح", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' 4) المادة موجودة: الكمية تضاف للقديمة عند الموافقة فقط
        If MessageBox.Show($"⚠️ المادة ({item.Name}) موجودة مسبقًا وكميتها {existingQty:0.##}، هل تريد تحديث السعر وإضافة الكمية إلى القديمة؟", "تنبيه", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            ' Any answer but Yes returns without writing. WebMessageReceived still calls LoadItems
            ' afterwards, so the form is cleared.
            MessageBox.Show("❌ لم يتم تنفيذ أي عملية.", "إلغاء", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Adds to the stored quantity instead of replacing it: 5 in stock plus 3 entered gives 8.
        ' Prices, supplier and notes are overwritten, while barcode and name are left as they are
        ' on the existing row.
        Using updateCmd As New SqlCommand("UPDATE add_item SET quantity = quantity + @quantity, purchasePrice = @purchasePrice, cashSalePrice = @cashSalePrice, salePrice = @salePrice, supplier = @supplier, notes = @notes WHERE id = @id", conn)
            AddItemParameters(updateCmd, item)
            updateCmd.Parameters.AddWithValue("@id", existingId)
            updateCmd.ExecuteNonQuery()
        End Using
        MessageBox.Show("✅ تم تحديث المادة وإضافة الكمية.", "نجاح", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ' تعديل مادة موجودة
    ' تمنع تكرار الاسم أو الباركود لمادة أخرى، ولا تغير الكمية إذا تغيرت بعد فتح المادة
    Private Function UpdateItem(ByVal conn As SqlConnection, ByVal item As ItemInput, ByVal id As Integer, ByVal originalQuantity As Decimal) As Boolean
        ' Example: the row opened with 10. Sending 10 leaves the stored quantity alone, while
        ' sending 12 asks to set it to 12.
        Dim quantityChanged As Boolean = (item.Quantity <> originalQuantity)
        ' An unchanged quantity is accepted even when negative, so other fields of such a row can
        ' still be edited.
        If quantityChanged AndAlso item.Quantity < 0 Then
            Throw New InvalidItemException("الكمية لا تكون بالسالب.")
        End If

        ' منع التكرار: اسم أو باركود لمادة أخرى
        Using dupCmd As New SqlCommand("
            SELECT CASE
              WHEN EXISTS (SELECT 1 FROM add_item o JOIN add_item m ON m.id = @id
                           WHERE o.id <> @id AND o.materialName = @name AND m.materialName <> @name) THEN 'name'
              WHEN @barcode <> '' AND EXISTS (SELECT 1 FROM add_item o JOIN add_item m ON m.id = @id
                           WHERE o.id <> @id AND o.barcode = @barcode AND ISNULL(m.barcode, '') <> @barcode) THEN 'barcode'
            END", conn)
            ' 'name' means another row already has the new name and this row's current name
            ' differs, so renaming onto an existing item is refused while keeping a name that is
            ' already shared is allowed. 'barcode' applies the same rule to a non-empty barcode,
            ' with ISNULL treating a NULL barcode as empty. If @id matches no row, the JOIN is
            ' empty and neither case fires.
            dupCmd.Parameters.AddWithValue("@id", id)
            dupCmd.Parameters.AddWithValue("@name", item.Name)
            dupCmd.Parameters.AddWithValue("@barcode", item.Barcode)
            ' When neither case matches, CASE yields NULL, ExecuteScalar returns DBNull, and its
            ' ToString is "", which passes both tests.
            Dim result As String = dupCmd.ExecuteScalar().ToString()
            ' Name is tested first, so when both clash only the name message is shown.
            If result = "name" Then
                Throw New InvalidItemException("توجد مادة أخرى بنفس الاسم. لم يحفظ شيء.")
            ElseIf result = "barcode" Then
                Throw New InvalidItemException("الباركود مستخدم لمادة أخرى. لم يحفظ شيء.")
            End If
        End Using

        ' حفظ التعديل: الكمية تحفظ فقط إذا لم تتغير منذ فتح المادة
        Using saveCmd As New SqlCommand("
            UPDATE add_item SET barcode = @barcode, materialName = @name,
                   quantity = CASE WHEN @quantityChanged = 1 THEN @quantity ELSE quantity END,
                   purchasePrice = @purchasePrice, cashSalePrice = @cashSalePrice, salePrice = @salePrice, supplier = @supplier, notes = @notes
            WHERE id = @id AND (@quantityChanged = 0 OR quantity = @originalQuantity)", conn)
            ' When quantityChanged is true, the row is written only if its stored quantity still
            ' equals originalQuantity. Example: opened at 10 and typed 12 while a sale took the
            ' stock to 8; no row matches, nothing is saved, and the code below reports 8. When
            ' quantity is unchanged the column keeps its current value, so a concurrent change to
            ' it survives.
            AddItemParameters(saveCmd, item)
            saveCmd.Parameters.AddWithValue("@id", id)
            ' The Boolean is sent as a bit, 1 or 0, matching the comparisons in the SQL.
            saveCmd.Parameters.AddWithValue("@quantityChanged", quantityChanged)
            saveCmd.Parameters.AddWithValue("@originalQuantity", originalQuantity)
            ' One affected row means the save happened.
            If saveCmd.ExecuteNonQuery() > 0 Then
                MessageBox.Show("✅ تم تحديث المادة بنجاح", "نجاح", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return True
            End If
        End Using

        ' لم يتغير شيء: الكمية تغيرت بعد فتح المادة
        Using checkCmd As New SqlCommand("SELECT quantity FROM add_item WHERE id = @id", conn)
            ' Reaching this point means either the id no longer exists or the quantity changed
            ' after the item was opened.
            checkCmd.Parameters.AddWithValue("@id", id)
            Dim freshQuantity As Object = checkCmd.ExecuteScalar()
            ' ExecuteScalar returns Nothing only when no row has this id.
            If freshQuantity Is Nothing Then
                Throw New InvalidItemException("المادة غير موجودة.")
            End If
            ' The current quantity is formatted with 0.##, so 8.50 shows as 8.5.
            MessageBox.Show($"كمية المادة تغيرت بعد فتحها، والمتوفر الآن {Convert.ToDecimal(freshQuantity):0.##}. لم يحفظ شيء. افتح المادة من جديد.", "تنبيه", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Using
        ' Returns False without throwing, so WebMessageReceived still reloads the page and the
        ' user must reopen the item.
        Return False
    End Function

    ''' <summary>
    ''' Handles every message the page posts and turns each one into a single database action.
    ''' </summary>
    Private Sub WebMessageReceived(sender As Object, args As CoreWebView2WebMessageReceivedEventArgs)
        Try
            ' WebMessageAsJson carries the object posted by the page. A missing action property
            ' throws and is reported by the general handler.
            Dim jsonDoc As JsonElement = JsonDocument.Parse(args.WebMessageAsJson).RootElement
            Dim action As String = jsonDoc.GetProperty("action").GetString()
            Dim connStr As String = "Server=.;Database=Welbedor_pro;Trusted_Connection=True;"

            ' A new connection is opened for each message and disposed at End Using.
            Using conn As New SqlConnection(connStr)
                conn.Open()

                ' An unrecognised action does nothing here but still falls through to LoadItems.
                If action = "insert" Then
                    InsertItem(conn, ReadItem(jsonDoc))
                ElseIf action = "update" Then
                    Dim item As ItemInput = ReadItem(jsonDoc)
                    ' ReadItem runs first, so field errors are reported before the id and
                    ' originalQuantity are read. GetInt32 and GetDecimal throw if those are not
                    ' JSON numbers.
                    UpdateItem(conn, item, jsonDoc.GetProperty("id").GetInt32(), jsonDoc.GetProperty("originalQuantity").GetDecimal())
                ElseIf action = "delete" Then
                    ' Deletes by id alone; the page asks for confirmation before posting this.
                    Dim deleteCmd As New SqlCommand("DELETE FROM add_item WHERE id = @id", conn)
                    deleteCmd.Parameters.AddWithValue("@id", jsonDoc.GetProperty("id").GetInt32())
                    deleteCmd.ExecuteNonQuery()
                    MessageBox.Show("✅ تم حذف المادة بنجاح", "نجاح", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End Using

            ' Runs only when no exception was thrown. After a validation error the page is not
            ' rebuilt, so the user's typed values stay in the form.
            LoadItems()

        Catch ex As InvalidItemException
            ' Shows the validation text as a warning with no prefix.
            MessageBox.Show(ex.Message, "تنبيه", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Catch ex As Exception
            ' Any other failure, such as SQL, JSON or null errors, is shown with the error prefix
            ' and the exception's own message.
            MessageBox.Show("❌ خطأ أثناء العملية: " & ex.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
