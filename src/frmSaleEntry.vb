' Runs a sale-invoice entry screen inside a WebView2 control. The form builds a right-to-left HTML
' page whose stock table comes from the add_item table, and the page's JavaScript keeps the sale
' list, the running total and the displayed stock in step as the user double-clicks items and
' edits prices. Saving posts a JSON message to the host, which passes it to SaveSaleData or
' SaveSaleAndPrint; both call PersistSale, which writes Sales and SalesItems and deducts stock
' inside one transaction. The page keeps its buttons locked until the host answers with resetForm
' or saveFailed. When a sale id above zero is given, LoadSaleData fills the page after navigation
' completes, and the next save updates that sale instead of inserting a new one.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Text
Imports System.Text.Json
Imports Microsoft.Web.WebView2.WinForms

Public Class frmSaleEntry
    ''' <summary>
    ''' Local default instance with Windows authentication. PersistSale is Shared, so this string is
    ''' passed to it explicitly rather than read from the instance.
    ''' </summary>
    Private connectionString As String = "Server=.;Database=Welbedor_pro;Integrated Security=True;"
    ''' <summary>
    ''' -1 marks a new invoice. Any value above zero means the form edits that sale: it decides
    ''' whether LoadSaleData runs at load time and makes PersistSale update instead of insert. It is
    ''' set back to -1 after each successful save.
    ''' </summary>
    Private currentSaleId As Integer = -1
    ''' <summary>
    ''' Only read together with currentSaleId &gt; 0. An edited sale opened from the sales list
    ''' closes the form after saving instead of leaving a blank invoice open.
    ''' </summary>
    Private openedFromSalesView As Boolean = False

    ' Constructor to accept saleId and whether it was opened from the sales view
    Public Sub New(saleId As Integer, openedFromSalesView As Boolean)
        InitializeComponent()
        ' Storing the id is enough here; frmSaleEntry_Load reads it later to decide whether to
        ' attach the handler that loads the sale.
        currentSaleId = saleId
        ' The parameter has the same name as the field, so Me. is needed to assign the field
        ' rather than assigning the parameter to itself.
        Me.openedFromSalesView = openedFromSalesView
    End Sub

    ' Constructor for a new sale (without saleId)
    Public Sub New()
        InitializeComponent()
    End Sub

    ' Overload constructor to accept saleId
    Public Sub New(saleId As Integer)
        Me.New(saleId, False) ' Default to False if not provided
    End Sub

    ' HTML builder (إضافة فاتورة) with modern UI
    Private Function GetHtml() As String
        ' Builds the whole page as one string for NavigateToString: styles, three cards, the
        ' action buttons and the script. The stock rows are queried from the database partway
        ' through the build, so a database error surfaces as an exception from here and reaches
        ' the catch in frmSaleEntry_Load.
        Dim sb As New StringBuilder()

        sb.AppendLine("<!DOCTYPE html>")
        sb.AppendLine("<html lang='ar' dir='rtl'>")
        sb.AppendLine("<head>")
        sb.AppendLine("<meta charset='UTF-8'>")
        sb.AppendLine("<meta name='viewport' content='width=device-width, initial-scale=1.0'>")
        sb.AppendLine("<title>نظام المبيعات - فاتورة بيع</title>")
        sb.AppendLine("<link href='https://fonts.googleapis.com/css2?family=Tajawal:wght@400;500;700&display=swap' rel='stylesheet'>")
        sb.AppendLine("<style>")

        ' Colour variables referenced through var() by the rules below; changing one value
        ' recolours every rule that uses it.
        sb.AppendLine(":root {")
        sb.AppendLine("  --primary: #4361ee;")
        sb.AppendLine("  --primary-dark: #3a56d4;")
        sb.AppendLine("  --secondary: #3f37c9;")
        sb.AppendLine("  --danger: #f72585;")
        sb.AppendLine("  --success: #4cc9f0;")
        sb.AppendLine("  --warning: #f8961e;")
        sb.AppendLine("  --light: #f8f9fa;")
        sb.AppendLine("  --dark: #212529;")
        sb.AppendLine("  --gray: #6c757d;")
        sb.AppendLine("}")

        sb.AppendLine("* { box-sizing: border-box; margin: 0; padding: 0; }")
        sb.AppendLine("body {")
        sb.AppendLine("  font-family: 'Tajawal', sans-serif;")
        sb.AppendLine("  background: #f5f7fa;")
        sb.AppendLine("  color: var(--dark);")
        sb.AppendLine("  line-height: 1.6;")
        sb.AppendLine("  padding: 20px;")
        sb.AppendLine("}")

        sb.AppendLine(".container {")
        sb.AppendLine("  max-width: 1200px;")
        sb.AppendLine("  margin: 0 auto;")
        sb.AppendLine("}")

        sb.AppendLine(".card {")
        sb.AppendLine("  background: white;")
        sb.AppendLine("  border-radius: 12px;")
        sb.AppendLine("  padding: 25px;")
        sb.AppendLine("  margin-bottom: 25px;")
        sb.AppendLine("  box-shadow: 0 4px 20px rgba(0,0,0,0.05);")
        sb.AppendLine("  border: 1px solid rgba(0,0,0,0.05);")
        sb.AppendLine("  transition: transform 0.3s ease, box-shadow 0.3s ease;")
        sb.AppendLine("}")

        sb.AppendLine(".card:hover {")
        sb.AppendLine("  transform: translateY(-2px);")
        sb.AppendLine("  box-shadow: 0 6px 25px rgba(0,0,0,0.1);")
        sb.AppendLine("}")

        sb.AppendLine(".card-title {")
        sb.AppendLine("  font-size: 1.25rem;")
        sb.AppendLine("  font-weight: 700;")
        sb.AppendLine("  color: var(--primary);")
        sb.AppendLine("  margin-bottom: 20px;")
        sb.AppendLine("  padding-bottom: 10px;")
        sb.AppendLine("  border-bottom: 2px solid rgba(67, 97, 238, 0.1);")
        sb.AppendLine("}")

        sb.AppendLine(".form-group {")
        sb.AppendLine("  margin-bottom: 20px;")
        sb.AppendLine("}")

        sb.AppendLine(".form-label {")
        sb.AppendLine("  display: block;")
        sb.AppendLine("  margin-bottom: 8px;")
        sb.AppendLine("  font-weight: 500;")
        sb.AppendLine("  color: var(--gray);")
        sb.AppendLine("}")

        sb.AppendLine(".form-control {")
        sb.AppendLine("  width: 100%;")
        sb.AppendLine("  padding: 12px 15px;")
        sb.AppendLine("  border: 1px solid #e0e0e0;")
        sb.AppendLine("  border-radius: 8px;")
        sb.AppendLine("  font-family: 'Tajawal', sans-serif;")
        sb.AppendLine("  font-size: 14px;")
        sb.AppendLine("  transition: border 0.3s ease, box-shadow 0.3s ease;")
        sb.AppendLine("}")

        sb.AppendLine(".form-control:focus {")
        sb.AppendLine("  outline: none;")
        sb.AppendLine("  border-color: var(--primary);")
        sb.AppendLine("  box-shadow: 0 0 0 3px rgba(67, 97, 238, 0.2);")
        sb.AppendLine("}")

        sb.AppendLine(".grid {")
        sb.AppendLine("  display: grid;")
        ' Each column is at least 250px wide. Inside the 1200px container less 50px of card
        ' padding, 1150px fits four tracks (4×250 + 3×20 gap = 1060) but not five (1330). auto-fit
        ' collapses the unused fourth track, so the three customer fields share the width.
        sb.AppendLine("  grid-template-columns: repeat(auto-fit, minmax(250px, 1fr));")
        sb.AppendLine("  gap: 20px;")
        sb.AppendLine("}")

        sb.AppendLine(".btn {")
        sb.AppendLine("  display: inline-flex;")
        sb.AppendLine("  align-items: center;")
        sb.AppendLine("  justify-content: center;")
        sb.AppendLine("  padding: 12px 24px;")
        sb.AppendLine("  border: none;")
        sb.AppendLine("  border-radius: 8px;")
        sb.AppendLine("  font-family: 'Tajawal', sans-serif;")
        sb.AppendLine("  font-weight: 500;")
        sb.AppendLine("  font-size: 14px;")
        sb.AppendLine("  cursor: pointer;")
        sb.AppendLine("  transition: all 0.3s ease;")
        sb.AppendLine("  box-shadow: 0 2px 5px rgba(0,0,0,0.1);")
        sb.AppendLine("}")

        ' Applies while setSaving(true) has disabled the action buttons, so a pending save shows
        ' as faded buttons with a wait cursor.
        sb.AppendLine(".btn:disabled {")
        sb.AppendLine("  opacity: 0.5;")
        sb.AppendLine("  cursor: wait;")
        sb.AppendLine("}")

        sb.AppendLine(".btn-primary {")
        sb.AppendLine("  background-color: var(--primary);")
        sb.AppendLine("  color: white;")
        sb.AppendLine("}")

        sb.AppendLine(".btn-primary:hover {")
        sb.AppendLine("  background-color: var(--primary-dark);")
        sb.AppendLine("  box-shadow: 0 4px 8px rgba(67, 97, 238, 0.3);")
        sb.AppendLine("}")

        sb.AppendLine(".btn-danger {")
        sb.AppendLine("  background-color: var(--danger);")
        sb.AppendLine("  color: white;")
        sb.AppendLine("}")

        sb.AppendLine(".btn-danger:hover {")
        sb.AppendLine("  background-color: #e5177a;")
        sb.AppendLine("  box-shadow: 0 4px 8px rgba(247, 37, 133, 0.3);")
        sb.AppendLine("}")

        sb.AppendLine(".table-responsive {")
        sb.AppendLine("  width: 100%;")
        sb.AppendLine("  overflow-x: auto;")
        sb.AppendLine("}")

        sb.AppendLine(".table {")
        sb.AppendLine("  width: 100%;")
        sb.AppendLine("  border-collapse: separate;")
        sb.AppendLine("  border-spacing: 0;")
        sb.AppendLine("  border-radius: 12px;")
        sb.AppendLine("  overflow: hidden;")
        sb.AppendLine("  background: white;")
        sb.AppendLine("  box-shadow: 0 2px 10px rgba(0,0,0,0.05);")
        sb.AppendLine("}")

        sb.AppendLine(".table th {")
        sb.AppendLine("  background-color: var(--primary);")
        sb.AppendLine("  color: white;")
        sb.AppendLine("  padding: 15px;")
        sb.AppendLine("  text-align: center;")
        sb.AppendLine("  font-weight: 500;")
        sb.AppendLine("}")

        sb.AppendLine(".table td {")
        sb.AppendLine("  padding: 12px 15px;")
        sb.AppendLine("  text-align: center;")
        sb.AppendLine("  border-bottom: 1px solid #f0f0f0;")
        sb.AppendLine("}")

        sb.AppendLine(".table tr:last-child td {")
        sb.AppendLine("  border-bottom: none;")
        sb.AppendLine("}")

        sb.AppendLine(".table tr:hover td {")
        sb.AppendLine("  background-color: rgba(67, 97, 238, 0.05);")
        sb.AppendLine("}")

        sb.AppendLine(".table tbody tr {")
        sb.AppendLine("  transition: all 0.2s ease-in-out;")
        sb.AppendLine("}")

        sb.AppendLine(".table tbody tr:hover {")
        sb.AppendLine("  background-color: rgba(76, 201, 240, 0.15);")
        sb.AppendLine("  transform: scale(1.01);")
        sb.AppendLine("  cursor: pointer;")
        sb.AppendLine("}")

        sb.AppendLine(".badge {")
        sb.AppendLine("  display: inline-block;")
        sb.AppendLine("  padding: 4px 8px;")
        sb.AppendLine("  border-radius: 50px;")
        sb.AppendLine("  font-size: 12px;")
        sb.AppendLine("  font-weight: 500;")
        sb.AppendLine("}")

        sb.AppendLine(".badge-success {")
        sb.AppendLine("  background-color: rgba(76, 201, 240, 0.1);")
        sb.AppendLine("  color: #4cc9f0;")
        sb.AppendLine("}")

        sb.AppendLine(".scrollable {")
        sb.AppendLine("  max-height: 400px;")
        sb.AppendLine("  overflow-y: auto;")
        sb.AppendLine("  margin-top: 15px;")
        sb.AppendLine("}")

        sb.AppendLine(".scrollable::-webkit-scrollbar {")
        sb.AppendLine("  width: 6px;")
        sb.AppendLine("}")

        sb.AppendLine(".scrollable::-webkit-scrollbar-track {")
        sb.AppendLine("  background: #f1f1f1;")
        sb.AppendLine("  border-radius: 10px;")
        sb.AppendLine("}")

        sb.AppendLine(".scrollable::-webkit-scrollbar-thumb {")
        sb.AppendLine("  background: #c1c1c1;")
        sb.AppendLine("  border-radius: 10px;")
        sb.AppendLine("}")

        sb.AppendLine(".scrollable::-webkit-scrollbar-thumb:hover {")
        sb.AppendLine("  background: #a8a8a8;")
        sb.AppendLine("}")

        sb.AppendLine(".search-box {")
        sb.AppendLine("  position: relative;")
        sb.AppendLine("  margin-bottom: 20px;")
        sb.AppendLine("}")

        sb.AppendLine(".search-box input {")
        sb.AppendLine("  padding-left: 40px;")
        sb.AppendLine("}")

        ' The page is right-to-left, so this icon sits at the left edge, which is the end side.
        ' The 40px left padding on the input keeps typed text from running under it.
        sb.AppendLine(".search-box::before {")
        sb.AppendLine("  content: '🔍';")
        sb.AppendLine("  position: absolute;")
        sb.AppendLine("  left: 15px;")
        sb.AppendLine("  top: 50%;")
        sb.AppendLine("  transform: translateY(-50%);")
        sb.AppendLine("  color: var(--gray);")
        sb.AppendLine("}")

        sb.AppendLine(".total-amount {")
        sb.AppendLine("  font-size: 1.2rem;")
        sb.AppendLine("  font-weight: 700;")
        sb.AppendLine("  color: var(--primary);")
        sb.AppendLine("  margin-top: 20px;")
        sb.AppendLine("  text-align: left;")
        sb.AppendLine("  padding: 15px;")
        sb.AppendLine("  background: rgba(67, 97, 238, 0.05);")
        sb.AppendLine("  border-radius: 8px;")
        sb.AppendLine("}")

        sb.AppendLine(".action-buttons {")
        sb.AppendLine("  display: flex;")
        sb.AppendLine("  justify-content: flex-end;")
        sb.AppendLine("  gap: 15px;")
        sb.AppendLine("  margin-top: 20px;")
        sb.AppendLine("}")

        sb.AppendLine("</style>")
        sb.AppendLine("</head>")
        sb.AppendLine("<body>")
        sb.AppendLine("<div class='container'>")

        ' Customer Information Card
        sb.AppendLine("  <div class='card'>")
        sb.AppendLine("    <h3 class='card-title'>بيانات الزبون</h3>")
        sb.AppendLine("    <div class='grid'>")
        sb.AppendLine("      <div class='form-group'>")
        sb.AppendLine("        <label class='form-label'>الاسم</label>")
        ' The same default name is restored by resetForm and substituted by PersistSale when the
        ' name arrives blank.
        sb.AppendLine("        <input type='text' id='customerName' class='form-control' value='زبون نقدي' placeholder='أدخل اسم الزبون'>")
        sb.AppendLine("      </div>")
        sb.AppendLine("      <div class='form-group'>")
        sb.AppendLine("        <label class='form-label'>رقم الهاتف</label>")
        sb.AppendLine("        <input type='text' id='customerPhone' class='form-control' placeholder='أدخل رقم الهاتف'>")
        sb.AppendLine("      </div>")
        sb.AppendLine("      <div class='form-group'>")
        sb.AppendLine("        <label class='form-label'>تاريخ البيع</label>")
        ' Left empty in the markup; the DOMContentLoaded handler and resetForm fill it with the
        ' local date through dateText.
        sb.AppendLine("        <input type='date' id='saleDate' class='form-control'>")
        sb.AppendLine("      </div>")
        sb.AppendLine("    </div>")
        sb.AppendLine("  </div>")

        ' Items Selection Card
        sb.AppendLine("  <div class='card'>")
        sb.AppendLine("    <h3 class='card-title'>مواد المخزن</h3>")
        sb.AppendLine("    <div class='search-box'>")
        sb.AppendLine("      <input type='text' id='searchBox' class='form-control' placeholder='ابحث عن اسم المادة أو رقم الباركود...'>")
        sb.AppendLine("    </div>")
        sb.AppendLine("    <div class='scrollable'>")
        ' Stock rows are injected server-side into this tbody, and after a save replaceStockRows
        ' swaps them for a fresh query. Each row carries data-id and data-barcode, and a
        ' double-click calls addToSale.
        sb.AppendLine("      <table class='table' id='itemsTable'>")
        sb.AppendLine("        <thead>")
        sb.AppendLine("          <tr>")
        sb.AppendLine("            <th>المادة</th>")
        sb.AppendLine("            <th>الكمية</th>")
        sb.AppendLine("            <th>السعر</th>")
        sb.AppendLine("          </tr>")
        sb.AppendLine("        </thead>")
        sb.AppendLine("        <tbody>")

        ' Fetch and add product rows
        sb.AppendLine(GetProductsHtml())

        sb.AppendLine("        </tbody>")
        sb.AppendLine("      </table>")
        sb.AppendLine("    </div>")
        sb.AppendLine("  </div>")

        ' Sale List Card
        sb.AppendLine("  <div class='card'>")
        sb.AppendLine("    <h3 class='card-title'>قائمة البيع</h3>")
        sb.AppendLine("    <div class='table-responsive'>")
        ' Rows added by addToSaleFromData use this column order, and every script function indexes
        ' cells by it: 0 name, 1 quantity, 2 editable price input, 3 line total, 4 remove buttons.
        sb.AppendLine("      <table class='table' id='saleItemsTable'>")
        sb.AppendLine("        <thead>")
        sb.AppendLine("          <tr>")
        sb.AppendLine("            <th>المادة</th>")
        sb.AppendLine("            <th>الكمية</th>")
        sb.AppendLine("            <th>السعر</th>")
        sb.AppendLine("            <th>الإجمالي</th>")
        sb.AppendLine("            <th>حذف</th>")
        sb.AppendLine("          </tr>")
        sb.AppendLine("        </thead>")
        sb.AppendLine("        <tbody></tbody>")
        sb.AppendLine("      </table>")
        sb.AppendLine("    </div>")
        sb.AppendLine("    <div class='total-amount'>")
        ' Written by updateTotalAmount and recalculateTotalAmount with ar-IQ formatting. The total
        ' posted on save is recomputed from the rows, not read from this span.
        sb.AppendLine("      الإجمالي: <span id='totalAmount'>0.00</span> د.ع")
        sb.AppendLine("    </div>")
        sb.AppendLine("  </div>")

        ' Action Buttons
        sb.AppendLine("  <div class='action-buttons'>")
        ' Both buttons sit inside .action-buttons, the selector setSaving uses to disable and
        ' re-enable them together.
        sb.AppendLine("    <button class='btn btn-primary' onclick='submitSale()'>")
        sb.AppendLine("      <i class='fas fa-save'></i> حفظ الفاتورة")
        sb.AppendLine("    </button>")
        sb.AppendLine("    <button class='btn btn-success' onclick='submitSaleAndPrint()'>")
        sb.AppendLine("      <i class='fas fa-print'></i> حفظ وطباعة")
        sb.AppendLine("    </button>")
        sb.AppendLine("  </div>")

        sb.AppendLine("</div>")

        ' JavaScript
        sb.AppendLine("<script>")
        sb.AppendLine("// تاريخ اليوم بتوقيت الجهاز. toISOString يعطي توقيت غرينتش فيرجع يوم أمس بعد منتصف الليل")
        ' Builds yyyy-MM-dd from local getters, the format a date input accepts. Example: at 00:30
        ' on the 5th in a UTC+3 zone the result is the 5th, while toISOString would report 21:30
        ' on the 4th.
        sb.AppendLine("function dateText(d) {")
        sb.AppendLine("  return d.getFullYear() + '-' + String(d.getMonth() + 1).padStart(2, '0') + '-' + String(d.getDate()).padStart(2, '0');")
        sb.AppendLine("}")
        sb.AppendLine("let items = [];")
        ' Running total kept up to date by the deltas passed to updateTotalAmount.
        ' recalculateTotalAmount discards it and rebuilds it from the line-total cells.
        sb.AppendLine("let totalAmount = 0;")

        sb.AppendLine("function decreaseQty(btn, id) {")
        sb.AppendLine("  const row = btn.closest('tr');")
        sb.AppendLine("  let qty = parseInt(row.cells[1].innerText);")
        sb.AppendLine("  const price = parseFloat(row.cells[2].innerText);")
        sb.AppendLine("")
        sb.AppendLine("  if (qty > 1) {")
        sb.AppendLine("    qty -= 1;")
        sb.AppendLine("    row.cells[1].innerText = qty;")
        sb.AppendLine("    row.cells[3].innerText = (qty * price).toFixed(2);")
        sb.AppendLine("    updateTotalAmount(-price);")
        sb.AppendLine("  } else {")
        sb.AppendLine("    removeRowCompletely(btn, id);")
        sb.AppendLine("  }")
        sb.AppendLine("")
        sb.AppendLine("  // زيادة الكمية في جدول المخزن")
        sb.AppendLine("  const itemRow = [...document.querySelectorAll('#itemsTable tbody tr')].find(r => r.dataset.id == id);")
        sb.AppendLine("  if (itemRow) {")
        sb.AppendLine("    itemRow.cells[1].innerText = parseInt(itemRow.cells[1].innerText) + 1;")
        sb.AppendLine("  }")
        sb.AppendLine("}")

        ' Barcode-aware search, shared by live filtering and stock restoration
        sb.AppendLine("function matchesSearch(row) {")
        sb.AppendLine("  const filter = document.getElementById('searchBox').value.toLowerCase();")
        sb.AppendLine("  const name = row.cells[0].innerText.toLowerCase();")
        sb.AppendLine("  const barcode = row.dataset.barcode ? row.dataset.barcode.toString().toLowerCase() : '';")
        sb.AppendLine("  return name.includes(filter) || barcode.includes(filter);")
        sb.AppendLine("}")
        sb.AppendLine("// إرجاع كمية إلى جدول المخزن وإظهار المادة من جديد إذا كانت مخفية")
        ' Example: an item hidden at stock 0 gets 3 units back; newQty is 3, and the row reappears
        ' only if it also matches the current search. This function only ever un-hides rows, and a
        ' missing row (no matching data-id) is ignored.
        sb.AppendLine("function restoreStock(id, qty) {")
        sb.AppendLine("  const itemRow = [...document.querySelectorAll('#itemsTable tbody tr')].find(r => r.dataset.id == id);")
        sb.AppendLine("  if (!itemRow) return;")
        sb.AppendLine("  const newQty = parseInt(itemRow.cells[1].innerText) + qty;")
        sb.AppendLine("  const visible = newQty > 0 && matchesSearch(itemRow);")
        sb.AppendLine("  if (visible) itemRow.style.display = '';")
        sb.AppendLine("  itemRow.cells[1].innerText = newQty;")
        sb.AppendLine("}")
        ' The quantity is read before row.remove(). The total is then rebuilt from the remaining
        ' rows, and the whole quantity is handed back to the stock table.
        sb.AppendLine("function removeRowCompletely(btn, id) {")
        sb.AppendLine("  const row = btn.closest('tr');")
        sb.AppendLine("  const qty = parseInt(row.cells[1].innerText);")
        sb.AppendLine("  row.remove();")
        sb.AppendLine("  recalculateTotalAmount();")
        sb.AppendLine("  restoreStock(id, qty);")
        sb.AppendLine("}")
        ' Removes one unit. Example: quantity 3 at price 2000 becomes quantity 2 with line total
        ' 4000.00, the total is rebuilt, and one unit returns to stock. At quantity 1 it falls
        ' through to removeRowCompletely, so a row never shows quantity 0. An unparsable price
        ' counts as 0.
        sb.AppendLine("function removeRow(btn, id) {")
        sb.AppendLine("  const row = btn.closest('tr');")
        sb.AppendLine("  let qty = parseInt(row.cells[1].innerText);")
        sb.AppendLine("")
        sb.AppendLine("  if (qty > 1) {")
        sb.AppendLine("    const price = parseFloat(row.cells[2].querySelector('input').value) || 0;")
        sb.AppendLine("    qty -= 1;")
        sb.AppendLine("    row.cells[1].innerText = qty;")
        sb.AppendLine("    row.cells[3].innerText = (qty * price).toFixed(2);")
        sb.AppendLine("    recalculateTotalAmount();")
        sb.AppendLine("    restoreStock(id, 1);")
        sb.AppendLine("  } else {")
        sb.AppendLine("    removeRowCompletely(btn, id);")
        sb.AppendLine("  }")
        sb.AppendLine("}")

        ' Adds a signed delta, so callers pass the new total minus the old one. Example: a line
        ' going from 3000 to 4500 calls updateTotalAmount(1500).
        sb.AppendLine("function updateTotalAmount(amount) {")
        sb.AppendLine("  totalAmount += amount;")
        sb.AppendLine("  document.getElementById('totalAmount').innerText = totalAmount.toLocaleString('ar-IQ', { minimumFractionDigits: 2, maximumFractionDigits: 2 });")
        sb.AppendLine("}")

        ' Live filter. Each keystroke shows or hides every stock row by the same test as
        ' matchesSearch, including rows at stock 0. replaceStockRows fires this event again so
        ' that freshly loaded rows follow the current filter.
        sb.AppendLine("document.getElementById('searchBox').addEventListener('input', function() {")
        sb.AppendLine("  const filter = this.value.toLowerCase();")
        sb.AppendLine("  document.querySelectorAll('#itemsTable tbody tr').forEach(row => {")
        sb.AppendLine("    const name = row.cells[0].innerText.toLowerCase();")
        sb.AppendLine("    const barcode = row.dataset.barcode ? row.dataset.barcode.toString().toLowerCase() : '';")
        sb.AppendLine("    row.style.display = (name.includes(filter) || barcode.includes(filter)) ? '' : 'none';")
        sb.AppendLine("  });")
        sb.AppendLine("});")

        ' Alert functions
        sb.AppendLine("function showAlert(message, type = 'success') {")
        sb.AppendLine("  window.chrome.webview.postMessage({action: 'showAlert', data: {message, type}});")
        sb.AppendLine("}")
        sb.AppendLine("// قفل الحفظ حتى يرد البرنامج، حتى لا تنحفظ نفس الفاتورة مرتين وينخصم المخزن مرتين")
        sb.AppendLine("let isSaving = false;")
        ' Cleared only when the host replies with resetForm or saveFailed; until then every action
        ' button stays disabled.
        sb.AppendLine("function setSaving(value) {")
        sb.AppendLine("  isSaving = value;")
        sb.AppendLine("  document.querySelectorAll('.action-buttons button').forEach(b => b.disabled = value);")
        sb.AppendLine("}")
        ' A second click while a save is pending returns without posting, so each host reply
        ' answers exactly one posted invoice.
        sb.AppendLine("function postSave(action, data) {")
        sb.AppendLine("  if (isSaving) return;")
        sb.AppendLine("  setSaving(true);")
        sb.AppendLine("  window.chrome.webview.postMessage({ action, data });")
        sb.AppendLine("}")

        ' Replaces the stock tbody with rows built by the host, then dispatches a synthetic input
        ' event so the search filter also applies to the new rows.
        sb.AppendLine("function replaceStockRows(rowsHtml) {")
        sb.AppendLine("  document.querySelector('#itemsTable tbody').innerHTML = rowsHtml;")
        sb.AppendLine("  document.getElementById('searchBox').dispatchEvent(new Event('input'));")
        sb.AppendLine("}")

        sb.AppendLine("document.addEventListener('DOMContentLoaded', () => {")
        sb.AppendLine("  const today = dateText(new Date());")
        sb.AppendLine("  document.getElementById('saleDate').value = today;")
        sb.AppendLine("});")

        ' Host replies arrive as strings from PostWebMessageAsString, hence the parse; an object
        ' payload is used as it is. For resetForm, the form is cleared and the stock refreshed
        ' before the buttons unlock, and the alert comes last. Every host message also reaches the
        ' second listener further down.
        sb.AppendLine("window.chrome.webview.addEventListener('message', event => {")
        sb.AppendLine("  const msg = typeof event.data === 'string' ? JSON.parse(event.data) : event.data;")
        sb.AppendLine("  if (msg.action === 'resetForm') {")
        sb.AppendLine("    resetForm();")
        sb.AppendLine("    if (msg.stockRows) replaceStockRows(msg.stockRows);")
        sb.AppendLine("    setSaving(false);")
        sb.AppendLine("    if (msg.message) showAlert(msg.message);")
        sb.AppendLine("  } else if (msg.action === 'saveFailed') {")
        sb.AppendLine("    setSaving(false);")
        sb.AppendLine("  }")
        sb.AppendLine("});")

        ' السعر صفر مسموح (هدية مثلاً) لكن بعد تأكيد المستخدم
        sb.AppendLine("// السعر صفر مسموح (هدية مثلاً) لكن بعد تأكيد المستخدم")
        ' Example: lines priced 0 for A and 1500 for B produce a prompt that names only A.
        ' Cancelling returns false, and the caller then posts nothing and leaves the buttons
        ' enabled. With no zero-priced lines the prompt is skipped.
        sb.AppendLine("function confirmZeroPrices(items) {")
        sb.AppendLine("  const free = items.filter(i => i.price <= 0).map(i => i.name);")
        sb.AppendLine("  return free.length === 0 || confirm('مواد بسعر صفر: ' + free.join('، ') + '\nهل تريد حفظ الفاتورة هكذا؟');")
        sb.AppendLine("}")

        ' submitSale handles NaN values in prices and totals
        sb.AppendLine("function submitSale() {")
        sb.AppendLine("  const customerName = document.getElementById('customerName').value;")
        sb.AppendLine("  const customerPhone = document.getElementById('customerPhone').value;")
        sb.AppendLine("  const saleDate = document.getElementById('saleDate').value;")
        sb.AppendLine("  const rows = document.querySelectorAll('#saleItemsTable tbody tr');")
        sb.AppendLine("")
        sb.AppendLine("  if (rows.length === 0) return showAlert('لم تقم بإضافة أي مواد للفاتورة', 'warning');")
        sb.AppendLine("  if (!customerName) return showAlert('يرجى إدخال اسم الزبون', 'warning');")
        sb.AppendLine("")
        sb.AppendLine("  let dataItems = [];")
        sb.AppendLine("  let total = 0;")
        sb.AppendLine("")
        sb.AppendLine("  rows.forEach(row => {")
        sb.AppendLine("    const name = row.cells[0].textContent;")
        sb.AppendLine("    const qty = parseInt(row.cells[1].innerText);")
        sb.AppendLine("    const priceCell = row.cells[2];")
        sb.AppendLine("    const priceInput = priceCell.querySelector('input');")
        sb.AppendLine("    let price = priceInput ? parseFloat(priceInput.value) : parseFloat(priceCell.innerText);")
        sb.AppendLine("    price = isNaN(price) ? 0 : price;")
        sb.AppendLine("    const itemId = row.dataset.id;")
        sb.AppendLine("    dataItems.push({ id: parseInt(itemId), name: name, quantity: qty, price: price });")
        sb.AppendLine("    total += qty * price;")
        sb.AppendLine("  });")
        sb.AppendLine("")
        sb.AppendLine("  if (isNaN(total)) total = 0;")
        sb.AppendLine("  if (!confirmZeroPrices(dataItems)) return;")
        sb.AppendLine("  postSave('saveSale', { customerName, customerPhone, saleDate, items: dataItems, totalAmount: total });")
        sb.AppendLine("}")

        ' Same collection and checks as submitSale. Only the action name differs, and it routes
        ' the host to SaveSaleAndPrint, so any change to one copy needs the same change in the
        ' other.
        sb.AppendLine("function submitSaleAndPrint() {")
        sb.AppendLine("  const customerName = document.getElementById('customerName').value;")
        sb.AppendLine("  const customerPhone = document.getElementById('customerPhone').value;")
        sb.AppendLine("  const saleDate = document.getElementById('saleDate').value;")
        sb.AppendLine("  const rows = document.querySelectorAll('#saleItemsTable tbody tr');")
        sb.AppendLine("  if (rows.length === 0) return showAlert('لم تقم بإضافة أي مواد للفاتورة', 'warning');")
        sb.AppendLine("  if (!customerName) return showAlert('يرجى إدخال اسم الزبون', 'warning');")
        sb.AppendLine("  let dataItems = [];")
        sb.AppendLine("  let total = 0;")
        sb.AppendLine("  rows.forEach(row => {")
        sb.AppendLine("    const name = row.cells[0].textContent;")
        sb.AppendLine("    const qty = parseInt(row.cells[1].innerText);")
        sb.AppendLine("    const priceCell = row.cells[2];")
        sb.AppendLine("    const priceInput = priceCell.querySelector('input');")
        sb.AppendLine("    let price = priceInput ? parseFloat(priceInput.value) : parseFloat(priceCell.innerText);")
        sb.AppendLine("    price = isNaN(price) ? 0 : price;")
        sb.AppendLine("    const itemId = row.dataset.id;")
        sb.AppendLine("    dataItems.push({ id: parseInt(itemId), name: name, quantity: qty, price: price });")
        sb.AppendLine("    total += qty * price;")
        sb.AppendLine("  });")
        sb.AppendLine("  if (isNaN(total)) total = 0;")
        sb.AppendLine("  if (!confirmZeroPrices(dataItems)) return;")
        sb.AppendLine("  postSave('saveAndPrintSale', { customerName, customerPhone, saleDate, items: dataItems, totalAmount: total });")
        sb.AppendLine("}")

        ' Restores the empty-invoice state but leaves the stock table and the saving lock alone.
        ' The resetForm message handler deals with those after calling this.
        sb.AppendLine("function resetForm() {")
        sb.AppendLine("  document.getElementById('customerName').value = 'زبون نقدي';")
        sb.AppendLine("  document.getElementById('customerPhone').value = '';")
        sb.AppendLine("  const today = dateText(new Date());")
        sb.AppendLine("  document.getElementById('saleDate').value = today;")
        sb.AppendLine("  document.querySelector('#saleItemsTable tbody').innerHTML = '';")
        sb.AppendLine("  document.getElementById('totalAmount').innerText = '0';")
        sb.AppendLine("  totalAmount = 0;")
        sb.AppendLine("}")

        ' Adds a line to the sale list, or raises the quantity of an existing one
        sb.AppendLine("function addToSaleFromData(id, name, quantity, price) {")
        sb.AppendLine("  const existingRow = [...document.querySelectorAll('#saleItemsTable tbody tr')].find(r => r.dataset.id == id);")
        sb.AppendLine("  if (existingRow) {")
        sb.AppendLine("    let currentQty = parseInt(existingRow.cells[1].innerText);")
        sb.AppendLine("    let newQty = currentQty + quantity;")
        sb.AppendLine("    existingRow.cells[1].innerText = newQty;")
        sb.AppendLine("    const editedPriceInput = existingRow.querySelector('input');")
        sb.AppendLine("    const updatedPrice = parseFloat(editedPriceInput.value);")
        sb.AppendLine("    const previousTotal = parseFloat(existingRow.cells[3].innerText);")
        sb.AppendLine("    let newTotal = newQty * (isNaN(updatedPrice) || updatedPrice < 0 ? price : updatedPrice);")
        sb.AppendLine("    existingRow.cells[3].innerText = newTotal.toFixed(2);")
        sb.AppendLine("    updateTotalAmount(newTotal - previousTotal);")
        sb.AppendLine("    return;")
        sb.AppendLine("  }")
        sb.AppendLine("  const table = document.querySelector('#saleItemsTable tbody');")
        sb.AppendLine("  const tr = document.createElement('tr');")
        sb.AppendLine("  const total = quantity * price;")
        ' submitSale sends data-id as the item id, and PersistSale uses it for the stock deduction
        ' and the purchase cost.
        sb.AppendLine("  tr.dataset.id = id;")

        ' Row template with modern buttons
        sb.AppendLine("  tr.innerHTML = `")
        sb.AppendLine("    <td></td>")
        sb.AppendLine("    <td>${quantity}</td>")
        ' data-last holds the last accepted price so that updateEditedPrice can roll back an
        ' invalid entry.
        sb.AppendLine("    <td><input type='number' class='form-control' style='width:100px; font-size:16px; text-align:center;' value='${price.toFixed(2)}' data-last='${price.toFixed(2)}' onchange='updateEditedPrice(this, ${id})'></td>")
        sb.AppendLine("    <td>${total.toFixed(2)}</td>")
        sb.AppendLine("    <td>")
        sb.AppendLine("      <button class='btn btn-danger' onclick='removeRow(this, ${id})'>✖ حذف</button>")
        sb.AppendLine("      <button class='btn btn-warning' style='margin-right:5px' onclick='removeRowCompletely(this, ${id})'>🗑 حذف المادة بالكامل</button>")
        sb.AppendLine("    </td>")
        sb.AppendLine("  `;")
        ' The name is set with textContent after the template is built, so a material name that
        ' contains markup characters shows as text instead of being parsed into the cell.
        sb.AppendLine("  tr.cells[0].textContent = name;")
        sb.AppendLine("  table.appendChild(tr);")
        sb.AppendLine("  updateTotalAmount(total);")
        sb.AppendLine("}")

        sb.AppendLine("function updatePrice(input, id) {")
        sb.AppendLine("  const row = input.closest('tr');")
        sb.AppendLine("  const qty = parseInt(row.cells[1].innerText);")
        sb.AppendLine("  const newPrice = parseFloat(input.value);")
        sb.AppendLine("  const oldTotal = parseFloat(row.cells[3].innerText);")
        sb.AppendLine("  const newTotal = qty * newPrice;")
        sb.AppendLine("  row.cells[3].innerText = newTotal.toFixed(2);")
        sb.AppendLine("  updateTotalAmount(newTotal - oldTotal);")
        sb.AppendLine("}")

        ' Second listener, for loadSale messages: it fills the header fields and adds each item
        ' with id 0. It always calls JSON.parse, and any error, including one from a message meant
        ' for the first listener, is only logged to the console.
        sb.AppendLine("window.chrome.webview.addEventListener('message', event => {")
        sb.AppendLine("  try {")
        sb.AppendLine("    const msg = JSON.parse(event.data);")
        sb.AppendLine("    if (msg.action === 'loadSale') {")
        sb.AppendLine("      document.getElementById('customerName').value = msg.data.customerName;")
        sb.AppendLine("      document.getElementById('customerPhone').value = msg.data.customerPhone;")
        sb.AppendLine("      document.getElementById('saleDate').value = msg.data.saleDate;")
        sb.AppendLine("")
        sb.AppendLine("      msg.data.items.forEach(item => {")
        sb.AppendLine("        addToSaleFromData(0, item.name, item.quantity, item.price);")
        sb.AppendLine("      });")
        sb.AppendLine("    }")
        sb.AppendLine("  } catch (e) {")
        sb.AppendLine("    console.error('فشل في تحليل الرسالة:', e);")
        sb.AppendLine("  }")
        sb.AppendLine("});")

        ' Runs on a double-click of a stock row. Example: at stock 1 the item is added with
        ' quantity 1, the stock shows 0 and the row is hidden until restoreStock brings it back.
        ' Stock of 0 or less is refused with a warning, and an unparsable price becomes 0.
        sb.AppendLine("function addToSale(row, id) {")
        sb.AppendLine("  let stockQty = parseInt(row.cells[1].innerText);")
        sb.AppendLine("  if (stockQty <= 0) {")
        sb.AppendLine("    showAlert('❌ لا يمكن إضافة المادة لأن الكمية في المخزن صفر', 'warning');")
        sb.AppendLine("    return;")
        sb.AppendLine("  }")
        sb.AppendLine("  const name = row.cells[0].textContent;")
        sb.AppendLine("  const priceCell = row.cells[2];")
        sb.AppendLine("  const priceInput = priceCell.querySelector('input');")
        sb.AppendLine("  let price = priceInput ? parseFloat(priceInput.value) : parseFloat(priceCell.innerText);")
        sb.AppendLine("  price = isNaN(price) ? 0 : price;")
        sb.AppendLine("  const qty = 1;")
        sb.AppendLine("  addToSaleFromData(id, name, qty, price);")
        sb.AppendLine("  stockQty -= 1;")
        sb.AppendLine("  row.cells[1].innerText = stockQty;")
        sb.AppendLine("  if (stockQty <= 0) row.style.display = 'none';")
        sb.AppendLine("}")

        ' Rejects NaN or negative input by restoring data-last. Example: quantity 4 with the price
        ' changed from 1000 to 1250 sets data-last to 1250, moves the line total from 4000.00 to
        ' 5000.00 and adds 1000 to the grand total. Zero is accepted here and questioned later by
        ' confirmZeroPrices.
        sb.AppendLine("function updateEditedPrice(input, id) {")
        sb.AppendLine("  const row = input.closest('tr');")
        sb.AppendLine("  const qty = parseInt(row.cells[1].innerText);")
        sb.AppendLine("  const newPrice = parseFloat(input.value);")
        sb.AppendLine("  if (isNaN(newPrice) || newPrice < 0) {")
        sb.AppendLine("    input.value = input.dataset.last;")
        sb.AppendLine("    showAlert('السعر غير صالح، رجع السعر السابق', 'warning');")
        sb.AppendLine("    return;")
        sb.AppendLine("  }")
        sb.AppendLine("  input.dataset.last = input.value;")
        sb.AppendLine("  const oldTotal = parseFloat(row.cells[3].innerText);")
        sb.AppendLine("  const newTotal = qty * newPrice;")
        sb.AppendLine("  row.cells[3].innerText = newTotal.toFixed(2);")
        sb.AppendLine("  updateTotalAmount(newTotal - oldTotal);")
        sb.AppendLine("}")

        ' Rebuilds the total from every line-total cell and skips unparsable ones, replacing
        ' whatever the delta updates had accumulated.
        sb.AppendLine("function recalculateTotalAmount() {")
        sb.AppendLine("  totalAmount = 0;")
        sb.AppendLine("  document.querySelectorAll('#saleItemsTable tbody tr').forEach(row => {")
        sb.AppendLine("    const totalCell = parseFloat(row.cells[3].innerText);")
        sb.AppendLine("    if (!isNaN(totalCell)) totalAmount += totalCell;")
        sb.AppendLine("  });")
        sb.AppendLine("  document.getElementById('totalAmount').innerText = totalAmount.toLocaleString('ar-IQ', { minimumFractionDigits: 2, maximumFractionDigits: 2 });")
        sb.AppendLine("}")

        sb.AppendLine("</script>")

        sb.AppendLine("</body>")
        sb.AppendLine("</html>")

        Return sb.ToString()
    End Function

    ' HTML builder for products (rows)
    Private Function GetProductsHtml() As String
        ' Emits one row per add_item record. The query has no WHERE clause, so items at zero stock
        ' are listed too. Names and barcodes are HTML-encoded, while id and quantity are written
        ' as the reader returns them. Used both for the first page build and for the refresh after
        ' a save.
        Dim sb As New StringBuilder()
        Using conn As New SqlConnection(connectionString)
            conn.Open()
            ' Select the 'cashSalePrice' column and always show items even if quantity is zero
            Dim cmd As New SqlCommand("SELECT id, materialName, quantity, cashSalePrice, barcode FROM add_item", conn)
            Dim reader As SqlDataReader = cmd.ExecuteReader()
            While reader.Read()
                ' data-id links this stock row to sale rows (compared with ==) and to
                ' restoreStock, and the same id is passed to addToSale on a double-click.
                sb.AppendLine("<tr ondblclick=""addToSale(this, " & reader("id") & ")"" data-id='" & reader("id") & "' data-barcode='" & WebUtility.HtmlEncode(reader("barcode").ToString()) & "'>")
                sb.AppendLine("<td>" & WebUtility.HtmlEncode(reader("materialName").ToString()) & "</td>")
                ' Written as the reader value's default text; addToSale reads it back with
                ' parseInt.
                sb.AppendLine("<td>" & reader("quantity") & "</td>")
                ' Use the cash sale price column
                sb.AppendLine("<td>" & Convert.ToString(reader("cashSalePrice"), Globalization.CultureInfo.InvariantCulture) & "</td>")
                sb.AppendLine("</tr>")
            End While
        End Using
        Return sb.ToString()
    End Function

    ' Event handler for receiving messages from WebView2
    Private Sub WebView21_WebMessageReceived(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2WebMessageReceivedEventArgs)
        ' Every message posted by the page arrives here. Unknown actions fall through the Select
        ' without effect, and a missing action or data property throws into the catch below.
        Try
            Dim message As JsonElement = JsonDocument.Parse(e.WebMessageAsJson).RootElement
            Dim action As String = message.GetProperty("action").GetString()

            Select Case action
                Case "saveSale"
                    ' Both save actions carry the same data shape, built by submitSale and
                    ' submitSaleAndPrint.
                    SaveSaleData(message.GetProperty("data"))
                Case "saveAndPrintSale"
                    SaveSaleAndPrint(message.GetProperty("data"))
                Case "showAlert"
                    ' Handle alerts from JavaScript
                    Dim alertData = message.GetProperty("data")
                    Dim alertMessage As String = alertData.GetProperty("message").GetString()
                    Dim alertType As String = alertData.GetProperty("type").GetString()

                    ' Maps the page's alert type onto a MessageBox icon. Only warning and error
                    ' are told apart; every other type shows Information.
                    Dim icon As MessageBoxIcon
                    Select Case alertType
                        Case "warning"
                            icon = MessageBoxIcon.Warning
                        Case "error"
                            icon = MessageBoxIcon.Error
                        Case Else
                            icon = MessageBoxIcon.Information
                    End Select

                    MessageBox.Show(alertMessage, "تنبيه", MessageBoxButtons.OK, icon)
            End Select
        Catch ex As Exception
            ' Catches malformed messages so that one bad post does not escape the WebView event
            ' handler.
            MessageBox.Show("حدث خطأ في استقبال البيانات: " & ex.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Runs PersistSale and answers the page either way: saveFailed after an error so the buttons
    ''' unlock, resetForm after success. The failure path returns early, so currentSaleId keeps its
    ''' value and a retry still targets the same sale.
    ''' </summary>
    Private Sub SaveSaleData(data As JsonElement)
        Try
            PersistSale(connectionString, currentSaleId, data)
        Catch ex As Exception
            NotifySaveFailed()
            MessageBox.Show("❌ فشل في الحفظ: " & ex.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' Sent even when the form is about to close; the message text is passed on to the page's
        ' showAlert.
        ResetSaleForm("✅ تم حفظ الفاتورة بنجاح")
        ' Only an edit started from the sales list closes here. New invoices, and edits opened any
        ' other way, stay on a cleared page ready for the next sale.
        If currentSaleId > 0 AndAlso openedFromSalesView Then Me.Close()
        ' The cleared page is a new invoice, so the next save inserts instead of updating this sale.
        currentSaleId = -1
    End Sub

    ' A line's purchase cost: when a kept cost exists for the item it wins,
    ' otherwise the material's current purchase price is used.
    Friend Const LineCostSql As String = "CASE WHEN @keepCost = 1 THEN @keptCost ELSE (SELECT purchasePrice FROM add_item WHERE id = @costItemId) END"

    Friend Shared Sub AddLineCostParameters(command As SqlCommand, itemId As Integer,
                                            keptCosts As Dictionary(Of Integer, Object))
        Dim keptCost As Object = Nothing
        Dim hasKeptCost As Boolean = keptCosts.TryGetValue(itemId, keptCost)
        command.Parameters.AddWithValue("@keepCost", hasKeptCost)
        ' Typed explicitly as decimal(18,2) so the parameter has the same type whether it carries
        ' a kept cost or DBNull.
        command.Parameters.Add(New SqlParameter("@keptCost", SqlDbType.Decimal) With {
            .Precision = 18,
            .Scale = 2,
            .Value = If(hasKeptCost, keptCost, DBNull.Value)
        })
        command.Parameters.AddWithValue("@costItemId", itemId)
    End Sub

    ' Persists the sale data parsed from the WebView2 form. An invoice being
    ' edited (editingSaleId > 0) updates that sale in place: stock returns first
    ' and items are re-validated on a transaction so nothing is deducted twice.
    ' Returns the saved sale id so we can print it.
    Private Shared Function PersistSale(connectionString As String, editingSaleId As Integer, data As JsonElement) As Integer
        ' data is the payload from submitSale. A missing property throws KeyNotFoundException
        ' here, before any connection is opened.
        Dim customerName As String = data.GetProperty("customerName").GetString()
        ' Blank or whitespace-only names fall back to the page's default name, so Sales never
        ' stores an empty customer.
        If String.IsNullOrWhiteSpace(customerName) Then customerName = "زبون نقدي"
        Dim customerPhone As String = data.GetProperty("customerPhone").GetString()
        ' The page sends the date input's yyyy-MM-dd value, and the invariant culture parses it
        ' the same way whatever the machine's regional settings. An empty date throws
        ' FormatException before anything is written.
        Dim saleDate As DateTime = DateTime.Parse(data.GetProperty("saleDate").GetString(), Globalization.CultureInfo.InvariantCulture)
        Dim items As JsonElement = data.GetProperty("items")
        ' Stored exactly as the page sent it; the line totals are not summed again here.
        Dim totalAmount As Decimal = data.GetProperty("totalAmount").GetDecimal()
        Dim savedSaleId As Integer

        Using conn As New SqlConnection(connectionString)
            conn.Open()
            ' Every write below shares this transaction. Any exception leaves Commit unreached,
            ' and disposing the transaction rolls everything back, including stock returned for an
            ' edited sale.
            Using tran As SqlTransaction = conn.BeginTransaction()
                ' Per item, the number of units the edited sale's old lines gave back. It stays
                ' empty for a new sale, which makes @already 0 in the stock check.
                Dim returnedByItem As New Dictionary(Of Integer, Decimal)()

                ' While editing, remember each old line's purchase price before
                ' deleting it, so the re-saved lines keep their original cost.
                Dim keptCosts As New Dictionary(Of Integer, Object)()
                ' Edit order: read the old lines, return their stock, update the header, delete
                ' the old lines. Only after that are the new lines inserted and deducted below.
                If editingSaleId > 0 Then
                    ' The old lines are buffered first because the reader must be closed before
                    ' another command can run on this connection, and the connection string does
                    ' not enable MARS.
                    Dim oldLines As New List(Of (Integer, Decimal))()
                    Using cmd As New SqlCommand("SELECT ItemID, Quantity, PurchasePrice FROM SalesItems WHERE SaleID = @saleId", conn, tran)
                        cmd.Parameters.AddWithValue("@saleId", editingSaleId)
                        Using reader As SqlDataReader = cmd.ExecuteReader()
                            While reader.Read()
                                oldLines.Add((CInt(reader("ItemID")), CDec(reader("Quantity"))))
                                ' If the old sale had the same item on several lines, the last
                                ' line's cost is the one kept.
                                keptCosts(CInt(reader("ItemID"))) = reader("PurchasePrice")
                            End While
                        End Using
                    End Using
                    For Each line In oldLines
                        ' Adds the old quantity back before any new deduction, so saving an edit
                        ' unchanged leaves the stock where it was.
                        Using cmd As New SqlCommand("UPDATE add_item SET quantity = quantity + @qty WHERE id = @id", conn, tran)
                            cmd.Parameters.AddWithValue("@qty", line.Item2)
                            cmd.Parameters.AddWithValue("@id", line.Item1)
                            cmd.ExecuteNonQuery()
                        End Using
                        Dim already As Decimal = 0
                        returnedByItem.TryGetValue(line.Item1, already)
                        ' Accumulates across lines of the same item. Example: old lines of 2 and 3
                        ' units of item 7 give returnedByItem(7) = 5.
                        returnedByItem(line.Item1) = already + line.Item2
                    Next
                    Using cmd As New SqlCommand("UPDATE Sales SET CustomerName = @name, CustomerPhone = @phone, SaleDate = @date, TotalAmount = @total WHERE SaleID = @saleId", conn, tran)
                        cmd.Parameters.AddWithValue("@name", customerName)
                        cmd.Parameters.AddWithValue("@phone", customerPhone)
                        cmd.Parameters.AddWithValue("@date", saleDate)
                        cmd.Parameters.AddWithValue("@total", totalAmount)
                        cmd.Parameters.AddWithValue("@saleId", editingSaleId)
                        ' Zero affected rows means the sale no longer exists. Throwing here rolls
                        ' back the stock already returned above.
                        If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("الفاتورة غير موجودة، ربما حذفت من قائمة الفواتير. لم يحفظ شيء.")
                    End Using
                    ' The old lines are removed so the loop below can insert the whole list again;
                    ' their costs survive only in keptCosts.
                    Using cmd As New SqlCommand("DELETE FROM SalesItems WHERE SaleID = @saleId", conn, tran)
                        cmd.Parameters.AddWithValue("@saleId", editingSaleId)
                        cmd.ExecuteNonQuery()
                    End Using
                    savedSaleId = editingSaleId
                Else
                    ' SCOPE_IDENTITY returns the new SaleID from this batch as a decimal, hence
                    ' Convert.ToInt32.
                    Using cmd As New SqlCommand("INSERT INTO Sales (CustomerName, CustomerPhone, SaleDate, TotalAmount) VALUES (@name, @phone, @date, @total); SELECT SCOPE_IDENTITY();", conn, tran)
                        cmd.Parameters.AddWithValue("@name", customerName)
                        cmd.Parameters.AddWithValue("@phone", customerPhone)
                        cmd.Parameters.AddWithValue("@date", saleDate)
                        cmd.Parameters.AddWithValue("@total", totalAmount)
                        savedSaleId = Convert.ToInt32(cmd.ExecuteScalar())
                    End Using
                End If

                ' Each line is inserted and then deducted. The first invalid line or stock
                ' shortage throws and rolls the whole invoice back, so no partial invoice is
                ' committed.
                For Each item As JsonElement In items.EnumerateArray()
                    Dim itemId As Integer = item.GetProperty("id").GetInt32()
                    Dim itemName As String = item.GetProperty("name").GetString()
                    Dim quantity As Decimal = item.GetProperty("quantity").GetDecimal()
                    Dim price As Decimal = item.GetProperty("price").GetDecimal()

                    ' The UI already blocks selling 0 units, but the web message
                    ' arrives from JavaScript and can be tampered with: a
                    ' forged quantity 0 would create a sales-history ghost row,
                    ' a negative one would void the stock check below.
                    If quantity <= 0 OrElse price < 0 Then Throw New InvalidOperationException($"كمية أو سعر المادة ({itemName}) غير صالح.")

                    ' LineCostSql is inserted into the statement text, and the values it refers to
                    ' arrive as parameters from AddLineCostParameters.
                    Using cmd As New SqlCommand("INSERT INTO SalesItems (SaleID, ItemID, MaterialName, Quantity, UnitPrice, PurchasePrice) VALUES (@saleId, @itemId, @name, @qty, @price, " & LineCostSql & ")", conn, tran)
                        cmd.Parameters.AddWithValue("@saleId", savedSaleId)
                        cmd.Parameters.AddWithValue("@itemId", itemId)
                        cmd.Parameters.AddWithValue("@name", itemName)
                        cmd.Parameters.AddWithValue("@qty", quantity)
                        cmd.Parameters.AddWithValue("@price", price)
                        AddLineCostParameters(cmd, itemId, keptCosts)
                        cmd.ExecuteNonQuery()
                    End Using
                    ' Re-validate after re-adding the item's previous quantity: in
                    ' edit mode the same item may be asked for more than before,
                    ' but it can never be asked for more than the stock allows.
                    Dim already As Decimal = 0
                    returnedByItem.TryGetValue(itemId, already)
                    ' Deducts only if the stock covers the request or the request is within what
                    ' this edit returned. New sale: stock 4, request 5, @already 0 → no row is
                    ' updated and the error below reports 4 available. Edit: 5 units were returned
                    ' and the stock now reads 3; for a request of 4, 3 ≥ 4 fails but 4 ≤ 5 passes,
                    ' so an edit may keep up to its old quantity.
                    Using cmd As New SqlCommand("UPDATE add_item SET quantity = quantity - @qty WHERE id = @id AND (quantity >= @qty OR @qty <= @already)", conn, tran)
                        cmd.Parameters.AddWithValue("@qty", quantity)
                        cmd.Parameters.AddWithValue("@id", itemId)
                        cmd.Parameters.AddWithValue("@already", already)
                        ' Zero rows also happens when the item id does not exist. ExecuteScalar
                        ' then returns Nothing, and Convert.ToDecimal turns that into 0 for the
                        ' message.
                        If cmd.ExecuteNonQuery() = 0 Then
                            Using stockCmd As New SqlCommand("SELECT quantity FROM add_item WHERE id = @id", conn, tran)
                                stockCmd.Parameters.AddWithValue("@id", itemId)
                                Dim available As Decimal = Convert.ToDecimal(stockCmd.ExecuteScalar())
                                Throw New InvalidOperationException($"الكمية في المخزن لا تكفي للمادة ({itemName}). المتوفر: {available:0.##}، المطلوب: {quantity:0.##}")
                            End Using
                        End If
                    End Using
                Next
                ' The invoice, its lines and the stock changes all become visible together at this
                ' single point.
                tran.Commit()
            End Using
        End Using
        ' For a new sale this is the SCOPE_IDENTITY value; for an edit it is the edited id.
        ' SaveSaleAndPrint opens the report with it.
        Return savedSaleId
    End Function

    ' Re-enables the form's Save buttons when a save attempt failed, so the user
    ' can correct the problem and try again without reopening the form.
    Private Sub NotifySaveFailed()
        ' Without this reply the page's isSaving flag would stay set and both buttons would stay
        ' disabled. The message is sent as a JSON string, which the page's first listener parses.
        WebView21.CoreWebView2.PostWebMessageAsString(JsonSerializer.Serialize(New With {Key .action = "saveFailed"}))
    End Sub

    ' Clears the sale list after a successful save and refreshes the stock table
    ' straight from the database, so stock that was just deducted shows its real
    ' remaining quantity (and exhausted items stay visible at 0).
    Private Sub ResetSaleForm(message As String)
        Dim stockRows As String = ""
        Try
            ' A failed stock query is swallowed so that the page still receives resetForm and
            ' unlocks its buttons.
            stockRows = GetProductsHtml()
        Catch ex As Exception
        End Try
        ' stockRows carries raw row markup, which the page puts straight into the stock tbody
        ' through replaceStockRows.
        WebView21.CoreWebView2.PostWebMessageAsString(JsonSerializer.Serialize(New With {Key .action = "resetForm", Key .message = message, Key .stockRows = stockRows}))
    End Sub

    ''' <summary>
    ''' CoreWebView2 is null until EnsureCoreWebView2Async completes, so the handler and the
    ''' navigation wait for it. The message handler is attached before the page loads so that no
    ''' post from the page is missed.
    ''' </summary>
    Private Async Sub frmSaleEntry_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Await WebView21.EnsureCoreWebView2Async()
            AddHandler WebView21.CoreWebView2.WebMessageReceived, AddressOf WebView21_WebMessageReceived
            ' GetHtml runs first, stock query included. A database error goes to the catch, and
            ' NavigateToString is then never called.
            WebView21.NavigateToString(GetHtml())

            ' If a saleId is provided, load the sale data
            If currentSaleId > 0 Then
                ' Attached only for an existing sale, because the script functions that
                ' LoadSaleData calls exist only after navigation finishes.
                AddHandler WebView21.CoreWebView2.NavigationCompleted, AddressOf WebView21_NavigationCompleted
            End If
        Catch ex As Exception
            MessageBox.Show("حدث خطأ عند تحميل الشاشة: " & ex.Message)
        End Try
    End Sub

    ' The NavigationCompleted event handler here ensures that the DOM is fully loaded before executing LoadSaleData.
    Private Async Sub WebView21_NavigationCompleted(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2NavigationCompletedEventArgs)
        ' Checks the id again because it is reset to -1 after each save, so the handler does
        ' nothing once the loaded sale has been saved.
        If currentSaleId > 0 Then
            Await LoadSaleData(currentSaleId)
        End If
    End Sub

    ' Loads an existing sale into the form
    Private Async Function LoadSaleData(saleId As Integer) As Task
        ' Runs the header query and pushes it as a script, then the line query, pushing all lines
        ' as one script followed by recalculateTotalAmount. The sale's lines are added without
        ' touching the stock table, whose quantities are those read from the database at page
        ' build.
        Using conn As New SqlConnection(connectionString)
            conn.Open()
            Dim headerCmd As New SqlCommand("SELECT CustomerName, CustomerPhone, SaleDate FROM Sales WHERE SaleID = @id", conn)
            headerCmd.Parameters.AddWithValue("@id", saleId)

            ' The header reader is closed before itemsCmd runs, because this connection can hold
            ' only one open reader.
            Dim reader As SqlDataReader = headerCmd.ExecuteReader()
            If reader.Read() Then
                ' JsonSerializer.Serialize turns each text value into a quoted JavaScript string
                ' literal, so quotes or line breaks in a name cannot split the script. The date is
                ' formatted yyyy-MM-dd for the date input.
                Dim script As String = "
                document.getElementById('customerName').value = " & JsonSerializer.Serialize(reader("CustomerName").ToString()) & ";
                document.getElementById('customerPhone').value = " & JsonSerializer.Serialize(reader("CustomerPhone").ToString()) & ";
                document.getElementById('saleDate').value = '" & CDate(reader("SaleDate")).ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & "';
            "
                Await WebView21.CoreWebView2.ExecuteScriptAsync(script)
            End If
            reader.Close()

            Dim itemsCmd As New SqlCommand("SELECT ItemID, MaterialName, Quantity, UnitPrice FROM SalesItems WHERE SaleID = @id", conn)
            itemsCmd.Parameters.AddWithValue("@id", saleId)
            reader = itemsCmd.ExecuteReader()

            Dim scriptItems As New StringBuilder()
            While reader.Read()
                Dim itemId = reader("ItemID")
                Dim itemName = JsonSerializer.Serialize(reader("MaterialName").ToString())
                ' Converted to Int32 because the page treats quantities as whole numbers through
                ' parseInt.
                Dim qty = Convert.ToInt32(reader("Quantity"))
                Dim price = Convert.ToDecimal(reader("UnitPrice"))

                ' Invariant formatting keeps the decimal point in the price. Under a comma-decimal
                ' culture 1250.5 would print as 1250,5, and JavaScript would read it as two
                ' arguments. The id is the add_item id, so a later double-click on the same stock
                ' item merges into this line.
                scriptItems.AppendLine(FormattableString.Invariant($"addToSaleFromData({itemId}, {itemName}, {qty}, {price});"))
            End While

            reader.Close()

            Await WebView21.CoreWebView2.ExecuteScriptAsync(scriptItems.ToString())
            ' Rebuilds the total from the cells once all lines are in, replacing the sum of the
            ' per-line deltas.
            Await WebView21.CoreWebView2.ExecuteScriptAsync("recalculateTotalAmount();")
        End Using
    End Function

    ' Same persist path as a plain save, but it also opens the report viewer and
    ' waits for the report to be ready before showing it.
    Private Async Sub SaveSaleAndPrint(data As JsonElement)
        ' Same failure handling as SaveSaleData. Once PersistSale returns, the sale is committed,
        ' and every later failure concerns printing only.
        Dim savedSaleId As Integer
        Try
            savedSaleId = PersistSale(connectionString, currentSaleId, data)
        Catch ex As Exception
            NotifySaveFailed()
            MessageBox.Show("❌ فشل في الحفظ: " & ex.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' Computed before currentSaleId is cleared on the next line; swapping the two lines would
        ' always make it False.
        Dim shouldClose As Boolean = currentSaleId > 0 AndAlso Me.openedFromSalesView
        ' A closing form skips the reset; otherwise the page is cleared before the report dialog
        ' opens.
        If Not shouldClose Then ResetSaleForm("")
        currentSaleId = -1

        Try
            ' The report is built with savedSaleId, not currentSaleId, which has just been reset.
            Dim report As New frmPrintSaleReport(savedSaleId)
            Await report.LoadReportAsync()
            Dim elapsedMs As Integer = 0
            ' After LoadReportAsync, IsReportReady is polled every 100 ms for at most 15000 ms,
            ' about 150 checks, before a TimeoutException ends the wait.
            While Not report.IsReportReady
                If elapsedMs >= 15000 Then Throw New TimeoutException("لم يكتمل تحميل تقرير الفاتورة")
                Await Task.Delay(100)
                elapsedMs += 100
            End While
            ' ShowDialog blocks until the report window closes, and the success box follows it.
            report.ShowDialog()
            MessageBox.Show("✅ تم حفظ وطباعة الفاتورة بنجاح", "تنبيه", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            ' Any report error lands here after the sale is already committed, so the message
            ' sends the user to reprint from the invoice list instead of saving again.
            MessageBox.Show("⚠️ تم حفظ الفاتورة لكن فشلت الطباعة: " & ex.Message & vbCrLf & "لا تعد حفظها، اطبعها من قائمة الفواتير.", "تنبيه", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        ' The form closes only after the report dialog and its message, so an edit from the sales
        ' list is saved, printed and then dismissed.
        If shouldClose Then Me.Close()
    End Sub

End Class
