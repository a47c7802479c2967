' Lists sales invoices in a WebView2 page and routes the page's buttons back to database work on
' the host. GetHtml builds the whole page: its styles, its script, and the current month's rows
' from GetSalesHtml. The page's script posts JSON objects of the form {action, data}.
' WebView21_WebMessageReceived reads the action and calls one handler. FilterSales, SearchCustomer
' and RefreshSales each run a query and post back an "updateSales" message holding new tbody
' markup, which the page swaps in before it recomputes its summary. The Load handler must finish
' initializing CoreWebView2 and attach the message handler before it navigates.
Imports Microsoft.Web.WebView2.Core
Imports System.Text.Json
Imports System.Text
Imports System.Data.SqlClient

Public Class frmSalesView
    ''' <summary>
    ''' Every method opens its own connection from this string and disposes it through Using. It
    ''' points at the local default SQL Server instance and uses the Windows account running the
    ''' program.
    ''' </summary>
    Private connectionString As String = "Server=.;Database=Welbedor_pro;Integrated Security=True;"
    ''' <summary>
    ''' Only used when isEditMode is True; it stays 0 when the parameterless constructor is used.
    ''' </summary>
    Private saleId As Integer = 0
    ''' <summary>
    ''' Set only by the constructors. The Load handler reads it to decide whether to call
    ''' LoadSaleData before the page is shown.
    ''' </summary>
    Private isEditMode As Boolean = False

    ''' <summary>
    ''' List mode: the form only shows invoices and does not load a single sale.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        isEditMode = False
    End Sub

    ''' <summary>
    ''' Edit mode: the stored id makes the Load handler call LoadSaleData for this sale before
    ''' navigating.
    ''' </summary>
    Public Sub New(ByVal saleId As Integer)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Me.saleId = saleId
        isEditMode = True
    End Sub

    ''' <summary>
    ''' Builds the complete page as one string. The table body is filled by GetSalesHtml, which
    ''' queries the database while the string is built. That call has no Try, so a database error
    ''' surfaces from the Load handler and not from a page message.
    ''' </summary>
    Private Function GetHtml() As String
        Dim sb As New StringBuilder
        sb.AppendLine("<!DOCTYPE html>")
        sb.AppendLine("<html lang='ar' dir='rtl'>")
        sb.AppendLine("<head>")
        sb.AppendLine("<meta charset='UTF-8'>")
        sb.AppendLine("<meta name='viewport' content='width=device-width, initial-scale=1.0'>")
        sb.AppendLine("<title>عرض الفواتير</title>")
        ' Both stylesheets are fetched over the network when the page loads. Without a connection
        ' the text falls back to the generic sans-serif font and the icon elements render empty.
        sb.AppendLine("<link href='https://fonts.googleapis.com/css2?family=Tajawal:wght@400;500;700&display=swap' rel='stylesheet'>")
        sb.AppendLine("<link rel='stylesheet' href='https://cdnjs.cloudflare.com/ajax/libs/font-awesome/6.4.0/css/all.min.css'>")
        sb.AppendLine("<style>")
        ' The rgba(67, 97, 238, …) values used further down are --primary written out as decimal
        ' channels, so changing --primary does not recolour those hover and focus shades.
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
        sb.AppendLine("  max-width: 1400px;")
        sb.AppendLine("  margin: 0 auto;")
        sb.AppendLine("}")
        sb.AppendLine(".header {")
        sb.AppendLine("  display: flex;")
        sb.AppendLine("  justify-content: space-between;")
        sb.AppendLine("  align-items: center;")
        sb.AppendLine("  margin-bottom: 25px;")
        sb.AppendLine("}")
        sb.AppendLine(".page-title {")
        sb.AppendLine("  font-size: 1.75rem;")
        sb.AppendLine("  font-weight: 700;")
        sb.AppendLine("  color: var(--primary);")
        sb.AppendLine("}")
        sb.AppendLine(".card {")
        sb.AppendLine("  background: white;")
        sb.AppendLine("  border-radius: 12px;")
        sb.AppendLine("  padding: 25px;")
        sb.AppendLine("  margin-bottom: 25px;")
        sb.AppendLine("  box-shadow: 0 4px 20px rgba(0,0,0,0.05);")
        sb.AppendLine("  border: 1px solid rgba(0,0,0,0.05);")
        sb.AppendLine("}")
        sb.AppendLine(".filter-section {")
        sb.AppendLine("  display: flex;")
        sb.AppendLine("  gap: 15px;")
        sb.AppendLine("  margin-bottom: 20px;")
        sb.AppendLine("  flex-wrap: wrap;")
        sb.AppendLine("}")
        sb.AppendLine(".filter-group {")
        sb.AppendLine("  display: flex;")
        sb.AppendLine("  align-items: center;")
        sb.AppendLine("  gap: 10px;")
        sb.AppendLine("}")
        sb.AppendLine(".form-label {")
        sb.AppendLine("  font-weight: 500;")
        sb.AppendLine("  color: var(--gray);")
        sb.AppendLine("}")
        sb.AppendLine(".form-control {")
        sb.AppendLine("  padding: 10px 15px;")
        sb.AppendLine("  border: 1px solid #e0e0e0;")
        sb.AppendLine("  border-radius: 8px;")
        sb.AppendLine("  font-family: 'Tajawal', sans-serif;")
        sb.AppendLine("  font-size: 14px;")
        sb.AppendLine("  transition: all 0.3s ease;")
        sb.AppendLine("}")
        sb.AppendLine(".form-control:focus {")
        sb.AppendLine("  outline: none;")
        sb.AppendLine("  border-color: var(--primary);")
        sb.AppendLine("  box-shadow: 0 0 0 3px rgba(67, 97, 238, 0.2);")
        sb.AppendLine("}")
        sb.AppendLine(".btn {")
        sb.AppendLine("  display: inline-flex;")
        sb.AppendLine("  align-items: center;")
        sb.AppendLine("  justify-content: center;")
        sb.AppendLine("  padding: 10px 20px;")
        sb.AppendLine("  border: none;")
        sb.AppendLine("  border-radius: 8px;")
        sb.AppendLine("  font-family: 'Tajawal', sans-serif;")
        sb.AppendLine("  font-weight: 500;")
        sb.AppendLine("  font-size: 14px;")
        sb.AppendLine("  cursor: pointer;")
        sb.AppendLine("  transition: all 0.3s ease;")
        sb.AppendLine("  box-shadow: 0 2px 5px rgba(0,0,0,0.1);")
        sb.AppendLine("}")
        sb.AppendLine(".btn-primary {")
        sb.AppendLine("  background-color: var(--primary);")
        sb.AppendLine("  color: white;")
        sb.AppendLine("}")
        sb.AppendLine(".btn-primary:hover {")
        sb.AppendLine("  background-color: var(--primary-dark);")
        sb.AppendLine("  box-shadow: 0 4px 8px rgba(67, 97, 238, 0.3);")
        sb.AppendLine("}")
        sb.AppendLine(".btn-success {")
        sb.AppendLine("  background-color: var(--success);")
        sb.AppendLine("  color: white;")
        sb.AppendLine("}")
        sb.AppendLine(".btn-success:hover {")
        sb.AppendLine("  background-color: #3db5d8;")
        sb.AppendLine("  box-shadow: 0 4px 8px rgba(76, 201, 240, 0.3);")
        sb.AppendLine("}")
        sb.AppendLine(".table-responsive {")
        sb.AppendLine("  width: 100%;")
        sb.AppendLine("  overflow-x: auto;")
        sb.AppendLine("  margin-bottom: 20px;")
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
        ' Sticky headers work because the table sits inside .scrollable, so the header row stays
        ' visible while rows scroll within the 500px limit.
        sb.AppendLine("  position: sticky;")
        sb.AppendLine("  top: 0;")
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
        sb.AppendLine(".badge-warning {")
        sb.AppendLine("  background-color: rgba(248, 150, 30, 0.1);")
        sb.AppendLine("  color: #f8961e;")
        sb.AppendLine("}")
        ' Caps the table area at 500px; longer result sets scroll inside it instead of pushing the
        ' summary card down. The ::-webkit-scrollbar rules apply because WebView2 renders with
        ' Chromium.
        sb.AppendLine(".scrollable {")
        sb.AppendLine("  max-height: 500px;")
        sb.AppendLine("  overflow-y: auto;")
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
        sb.AppendLine(".summary-card {")
        sb.AppendLine("  display: flex;")
        sb.AppendLine("  justify-content: space-between;")
        sb.AppendLine("  background: white;")
        sb.AppendLine("  border-radius: 12px;")
        sb.AppendLine("  padding: 20px;")
        sb.AppendLine("  box-shadow: 0 4px 20px rgba(0,0,0,0.05);")
        sb.AppendLine("  margin-top: 20px;")
        sb.AppendLine("}")
        sb.AppendLine(".summary-item {")
        sb.AppendLine("  text-align: center;")
        sb.AppendLine("  padding: 0 15px;")
        sb.AppendLine("}")
        sb.AppendLine(".summary-value {")
        sb.AppendLine("  font-size: 1.5rem;")
        sb.AppendLine("  font-weight: 700;")
        sb.AppendLine("  color: var(--primary);")
        sb.AppendLine("}")
        sb.AppendLine(".summary-label {")
        sb.AppendLine("  font-size: 0.9rem;")
        sb.AppendLine("  color: var(--gray);")
        sb.AppendLine("  margin-top: 5px;")
        sb.AppendLine("}")
        sb.AppendLine(".action-btn {")
        sb.AppendLine("  padding: 6px 12px;")
        sb.AppendLine("  border-radius: 6px;")
        sb.AppendLine("  font-size: 0.85rem;")
        sb.AppendLine("  margin: 0 3px;")
        sb.AppendLine("}")
        sb.AppendLine(".btn-view {")
        sb.AppendLine("  background-color: rgba(67, 97, 238, 0.1);")
        sb.AppendLine("  color: var(--primary);")
        sb.AppendLine("}")
        sb.AppendLine(".btn-view:hover {")
        sb.AppendLine("  background-color: rgba(67, 97, 238, 0.2);")
        sb.AppendLine("}")
        sb.AppendLine(".btn-print {")
        sb.AppendLine("  background-color: rgba(108, 117, 125, 0.1);")
        sb.AppendLine("  color: var(--gray);")
        sb.AppendLine("}")
        sb.AppendLine(".btn-print:hover {")
        sb.AppendLine("  background-color: rgba(108, 117, 125, 0.2);")
        sb.AppendLine("}")
        sb.AppendLine(".btn-edit {")
        sb.AppendLine("  background-color: rgba(255, 193, 7, 0.1);")
        sb.AppendLine("  color: #f59e0b;")
        sb.AppendLine("}")
        sb.AppendLine(".btn-edit:hover {")
        sb.AppendLine("  background-color: rgba(255, 193, 7, 0.2);")
        sb.AppendLine("}")
        sb.AppendLine(".btn-danger {")
        sb.AppendLine("  background-color: rgba(247, 37, 133, 0.1);")
        sb.AppendLine("  color: var(--danger);")
        sb.AppendLine("}")
        sb.AppendLine(".btn-danger:hover {")
        sb.AppendLine("  background-color: rgba(247, 37, 133, 0.2);")
        sb.AppendLine("}")
        ' Below 768px the filter controls and summary items stack vertically instead of sitting in
        ' a row.
        sb.AppendLine("@media (max-width: 768px) {")
        sb.AppendLine("  .filter-section { flex-direction: column; }")
        sb.AppendLine("  .filter-group { width: 100%; }")
        sb.AppendLine("  .summary-card { flex-direction: column; }")
        sb.AppendLine("  .summary-item { margin-bottom: 15px; }")
        sb.AppendLine("}")
        sb.AppendLine("</style>")
        sb.AppendLine("</head>")
        sb.AppendLine("<body>")
        sb.AppendLine("<div class='container'>")
        sb.AppendLine("  <div class='header'>")
        sb.AppendLine("    <h1 class='page-title'><i class='fas fa-file-invoice'></i> عرض الفواتير</h1>")
        ' Posts "refreshSales", which reloads the current month's invoices and drops any active
        ' filter or search.
        sb.AppendLine("    <button class='btn btn-success' onclick='refreshData()'>")
        sb.AppendLine("      <i class='fas fa-sync-alt'></i> تحديث البيانات")
        sb.AppendLine("    </button>")
        sb.AppendLine("  </div>")
        sb.AppendLine("  <div class='card'>")
        sb.AppendLine("    <div class='filter-section'>")
        sb.AppendLine("<div class='filter-group' style='flex:1; display: flex;'>")
        ' Search is by customer name or phone. Pressing Enter here triggers the same search
        ' through the keyup listener at the end of the script.
        sb.AppendLine("  <input type='text' id='searchText' class='form-control' style='flex: 1;' placeholder='اسم الزبون أو رقم الهاتف'>")
        sb.AppendLine("  <button class='btn btn-primary' onclick='searchCustomer()' style='margin-right: 10px;'>")
        sb.AppendLine("    <i class='fas fa-search'></i> بحث")
        sb.AppendLine("  </button>")
        sb.AppendLine("</div>")
        sb.AppendLine("      <div class='filter-group'>")
        sb.AppendLine("        <label class='form-label'>من تاريخ:</label>")
        ' Date inputs hold their value as yyyy-MM-dd text, which is the form dateText produces and
        ' FilterSales parses.
        sb.AppendLine("        <input type='date' id='fromDate' class='form-control'>")
        sb.AppendLine("      </div>")
        sb.AppendLine("      <div class='filter-group'>")
        sb.AppendLine("        <label class='form-label'>إلى تاريخ:</label>")
        sb.AppendLine("        <input type='date' id='toDate' class='form-control'>")
        sb.AppendLine("      </div>")
        sb.AppendLine("      <button class='btn btn-primary' onclick='filterByDate()'>")
        sb.AppendLine("        <i class='fas fa-filter'></i> تصفية")
        sb.AppendLine("      </button>")
        sb.AppendLine("      <button class='btn' onclick='resetFilter()'>")
        sb.AppendLine("        <i class='fas fa-times'></i> إعادة تعيين")
        sb.AppendLine("      </button>")
        sb.AppendLine("    </div>")
        sb.AppendLine("    <div class='table-responsive'>")
        sb.AppendLine("      <div class='scrollable'>")
        ' The id is shared by calculateSummary and the message listener. Both address only the
        ' tbody, so the header row is never replaced.
        sb.AppendLine("        <table class='table' id='salesTable'>")
        sb.AppendLine("          <thead>")
        sb.AppendLine("            <tr>")
        sb.AppendLine("              <th>رقم الفاتورة</th>")
        sb.AppendLine("              <th>تاريخ البيع</th>")
        sb.AppendLine("              <th>اسم الزبون</th>")
        sb.AppendLine("              <th>هاتف الزبون</th>")
        sb.AppendLine("              <th>عدد المواد</th>")
        sb.AppendLine("              <th>إجمالي الفاتورة</th>")
        sb.AppendLine("              <th>خيارات</th>")
        sb.AppendLine("            </tr>")
        sb.AppendLine("          </thead>")
        sb.AppendLine("          <tbody>")
        ' The first rows are rendered on the host at build time, covering the current calendar
        ' month.
        sb.AppendLine(GetSalesHtml())
        sb.AppendLine("          </tbody>")
        sb.AppendLine("        </table>")
        sb.AppendLine("      </div>")
        sb.AppendLine("    </div>")
        sb.AppendLine("    <div class='summary-card'>")
        sb.AppendLine("      <div class='summary-item'>")
        ' These zeros are placeholders that calculateSummary overwrites as soon as the DOM is
        ' ready.
        sb.AppendLine("        <div class='summary-value' id='totalSales'>0</div>")
        sb.AppendLine("        <div class='summary-label'>إجمالي المبيعات</div>")
        sb.AppendLine("      </div>")
        sb.AppendLine("      <div class='summary-item'>")
        sb.AppendLine("        <div class='summary-value' id='salesCount'>0</div>")
        sb.AppendLine("        <div class='summary-label'>عدد الفواتير</div>")
        sb.AppendLine("      </div>")
        sb.AppendLine("      <div class='summary-item'>")
        sb.AppendLine("        <div class='summary-value' id='itemsCount'>0</div>")
        sb.AppendLine("        <div class='summary-label'>إجمالي المواد المباعة</div>")
        sb.AppendLine("      </div>")
        sb.AppendLine("    </div>")
        sb.AppendLine("  </div>")
        sb.AppendLine("</div>")
        sb.AppendLine("<script>")
        ' Sets the default range to the first day of the current month through today, then totals
        ' the rows that were rendered on the host. The dates set here match the range GetSalesHtml
        ' already used, so the fields agree with the table on first view.
        sb.AppendLine("document.addEventListener('DOMContentLoaded', function() {")
        sb.AppendLine("  // تعيين التاريخ الحالي كقيمة افتراضية")
        sb.AppendLine("  const today = dateText(new Date());")
        sb.AppendLine("  document.getElementById('toDate').value = today;")
        sb.AppendLine("  ")
        sb.AppendLine("  // تعيين أول يوم من الشهر الحالي")
        sb.AppendLine("  const firstDay = new Date();")
        sb.AppendLine("  firstDay.setDate(1);")
        sb.AppendLine("  const firstDayStr = dateText(firstDay);")
        sb.AppendLine("  document.getElementById('fromDate').value = firstDayStr;")
        sb.AppendLine("  ")
        sb.AppendLine("  // حساب الإحصائيات عند التحميل")
        sb.AppendLine("  calculateSummary();")
        sb.AppendLine("});")
        sb.AppendLine("")
        ' Totals whatever rows are currently in the tbody. It is called on load and after every
        ' "updateSales" swap. cells[5] must stay the invoice-total column. Commas are stripped
        ' because the host formats totals with invariant grouping; for example "1,234,567.5"
        ' becomes 1234567.5. The piece count comes from the data-pieces attribute, the row's
        ' SUM(Quantity), and not from the item-lines column.
        sb.AppendLine("function calculateSummary() {")
        sb.AppendLine("  const rows = document.querySelectorAll('#salesTable tbody tr');")
        sb.AppendLine("  let total = 0;")
        sb.AppendLine("  let itemsCount = 0;")
        sb.AppendLine("  ")
        sb.AppendLine("  rows.forEach(row => {")
        sb.AppendLine("    const amount = parseFloat(row.cells[5].innerText.replace(/,/g, ''));")
        sb.AppendLine("    const items = Number(row.dataset.pieces); // عدد القطع، لا عدد الأسطر")
        sb.AppendLine("    total += amount;")
        sb.AppendLine("    itemsCount += items;")
        sb.AppendLine("  });")
        sb.AppendLine("  ")
        sb.AppendLine("  const count = rows.length;")
        sb.AppendLine("  const avg = count > 0 ? total / count : 0;")
        sb.AppendLine("  ")
        ' The three figures are formatted for the ar-IQ locale, so they can look different from
        ' the invariant-formatted numbers in the table cells.
        sb.AppendLine("  document.getElementById('totalSales').innerText = total.toLocaleString('ar-IQ');")
        sb.AppendLine("  document.getElementById('salesCount').innerText = count.toLocaleString('ar-IQ');")
        sb.AppendLine("  document.getElementById('itemsCount').innerText = itemsCount.toLocaleString('ar-IQ');")
        sb.AppendLine("}")
        sb.AppendLine("")
        ' Both dates are required; a missing one raises a host message box through showAlert
        ' instead of sending the request. The two yyyy-MM-dd strings are sent unchanged, and the
        ' host treats toDate as inclusive.
        sb.AppendLine("function filterByDate() {")
        sb.AppendLine("  const fromDate = document.getElementById('fromDate').value;")
        sb.AppendLine("  const toDate = document.getElementById('toDate').value;")
        sb.AppendLine("  ")
        sb.AppendLine("  if (!fromDate || !toDate) {")
        sb.AppendLine("    showAlert('يرجى تحديد تاريخ البداية والنهاية', 'warning');")
        sb.AppendLine("    return;")
        sb.AppendLine("  }")
        sb.AppendLine("  ")
        sb.AppendLine("  window.chrome.webview.postMessage({")
        sb.AppendLine("    action: 'filterSales',")
        sb.AppendLine("    data: { fromDate, toDate }")
        sb.AppendLine("  });")
        sb.AppendLine("}")
        sb.AppendLine("")
        sb.AppendLine("// تاريخ اليوم بتوقيت الجهاز. toISOString يعطي توقيت غرينتش فيرجع يوم أمس بعد منتصف الليل")
        ' Builds yyyy-MM-dd from local date parts. getMonth is zero-based, hence the +1; padStart
        ' turns month 1 into "01" and day 5 into "05".
        sb.AppendLine("function dateText(d) {")
        sb.AppendLine("  return d.getFullYear() + '-' + String(d.getMonth() + 1).padStart(2, '0') + '-' + String(d.getDate()).padStart(2, '0');")
        sb.AppendLine("}")
        ' Restores the default date fields and asks the host for "refreshSales". That handler
        ' queries the current month, so the table again matches the restored fields. The search
        ' box is left as typed.
        sb.AppendLine("function resetFilter() {")
        sb.AppendLine("  const today = dateText(new Date());")
        sb.AppendLine("  const firstDay = new Date();")
        sb.AppendLine("  firstDay.setDate(1);")
        sb.AppendLine("  const firstDayStr = dateText(firstDay);")
        sb.AppendLine("  ")
        sb.AppendLine("  document.getElementById('fromDate').value = firstDayStr;")
        sb.AppendLine("  document.getElementById('toDate').value = today;")
        sb.AppendLine("  ")
        sb.AppendLine("  window.chrome.webview.postMessage({ action: 'refreshSales' });")
        sb.AppendLine("}")
        sb.AppendLine("")
        sb.AppendLine("function refreshData() {")
        sb.AppendLine("  window.chrome.webview.postMessage({ action: 'refreshSales' });")
        sb.AppendLine("}")
        sb.AppendLine("")
        ' The id arrives as a number literal written into the row's onclick by the host, so the
        ' host can read it with GetInt32.
        sb.AppendLine("function viewInvoice(id) {")
        sb.AppendLine("  window.chrome.webview.postMessage({ action: 'viewInvoice', data: { id } });")
        sb.AppendLine("}")
        sb.AppendLine("")
        sb.AppendLine("function printInvoice(id) {")
        sb.AppendLine("  window.chrome.webview.postMessage({ action: 'printInvoice', data: { id } });")
        sb.AppendLine("}")
        sb.AppendLine("")
        sb.AppendLine("function editInvoice(id) {")
        sb.AppendLine("  window.chrome.webview.postMessage({ action: 'editInvoice', data: { id } });")
        sb.AppendLine("}")
        sb.AppendLine("")
        sb.AppendLine("// التأكيد يطلبه البرنامج مرة واحدة ويذكر فيه رقم الفاتورة")
        sb.AppendLine("function deleteInvoice(id) {")
        sb.AppendLine("  window.chrome.webview.postMessage({ action: 'deleteInvoice', data: { id: id } });")
        sb.AppendLine("}")
        sb.AppendLine("")
        ' Alerts are shown by the host as a MessageBox. The default type "success" has no case of
        ' its own on the host and gets the Information icon.
        sb.AppendLine("function showAlert(message, type = 'success') {")
        sb.AppendLine("  window.chrome.webview.postMessage({ action: 'showAlert', data: { message, type } });")
        sb.AppendLine("}")
        sb.AppendLine("")
        sb.AppendLine("// استقبال الرسائل من التطبيق")
        ' The host sends text with PostWebMessageAsString, so event.data is a JSON string that
        ' must be parsed here. Only "updateSales" changes the page; any other action passes
        ' through without effect, and parse errors only reach the console.
        sb.AppendLine("window.chrome.webview.addEventListener('message', event => {")
        sb.AppendLine("  try {")
        sb.AppendLine("    const msg = JSON.parse(event.data);")
        sb.AppendLine("    ")
        sb.AppendLine("    if (msg.action === 'updateSales') {")
        ' The markup is inserted as-is. The host has already HTML-encoded the customer name and
        ' phone in each row.
        sb.AppendLine("      document.querySelector('#salesTable tbody').innerHTML = msg.data.html;")
        sb.AppendLine("      calculateSummary();")
        sb.AppendLine("    }")
        sb.AppendLine("  } catch (e) {")
        sb.AppendLine("    console.error('Error parsing message:', e);")
        sb.AppendLine("  }")
        sb.AppendLine("});")
        ' Trims the input first, so a box holding only spaces gets the warning instead of a search
        ' for every record.
        sb.AppendLine("function searchCustomer() {")
        sb.AppendLine("  const searchText = document.getElementById('searchText').value.trim();")
        sb.AppendLine("  if (!searchText) {")
        sb.AppendLine("    showAlert('يرجى إدخال اسم الزبون أو رقم الهاتف', 'warning');")
        sb.AppendLine("    return;")
        sb.AppendLine("  }")
        sb.AppendLine("  window.chrome.webview.postMessage({")
        sb.AppendLine("    action: 'searchCustomer',")
        sb.AppendLine("    data: { text: searchText }")
        sb.AppendLine("  });")
        sb.AppendLine("}")
        ' keyup on Enter gives the same result as clicking the search button.
        sb.AppendLine("document.getElementById('searchText').addEventListener('keyup', function(event) {")
        sb.AppendLine("  if (event.key === 'Enter') {")
        sb.AppendLine("    searchCustomer();")
        sb.AppendLine("  }")
        sb.AppendLine("});")
        sb.AppendLine("</script>")
        sb.AppendLine("</body>")
        sb.AppendLine("</html>")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Returns the tbody rows for the current calendar month, newest first. Used both when the page
    ''' is built and by RefreshSales.
    ''' </summary>
    Private Function GetSalesHtml() As String
        Dim dataHtml As New StringBuilder

        ' The connection is disposed at End Using. The reader opened on it is closed when the
        ' connection closes.
        Using con As New SqlConnection(connectionString)
            con.Open()

            ' الاستعلام يعرض سجلات الشهر الحالي فقط
            Dim currentMonthStart As DateTime = New DateTime(DateTime.Now.Year, DateTime.Now.Month, 1)
            ' AddMonths(1).AddDays(-1) gives the last day of any month length; in a 30-day month
            ' it is day 30, and the parameter below becomes day 1 of the next month.
            Dim currentMonthEnd As DateTime = currentMonthStart.AddMonths(1).AddDays(-1)

            ' The inner JOIN means a sale with no SalesItems rows is never listed.
            ' COUNT(si.ItemID) counts lines and SUM(si.Quantity) counts pieces: two lines of 3 and
            ' 4 give ItemsCount 2 and PiecesCount 7. TotalAmount is the stored value from Sales,
            ' not a sum recomputed from the items.
            Dim cmd As New SqlCommand("SELECT s.SaleID, s.SaleDate, s.CustomerName, s.CustomerPhone, 
                COUNT(si.ItemID) AS ItemsCount, SUM(si.Quantity) AS PiecesCount, s.TotalAmount
                FROM Sales s
                JOIN SalesItems si ON s.SaleID = si.SaleID
                WHERE s.SaleDate >= @fromDate AND s.SaleDate < @toDate
                GROUP BY s.SaleID, s.SaleDate, s.CustomerName, s.CustomerPhone, s.TotalAmount
                ORDER BY s.SaleDate DESC", con)

            ' AddWithValue takes the SQL type from the DateTime value, and the month start is at
            ' midnight, so the whole first day is included.
            cmd.Parameters.AddWithValue("@fromDate", currentMonthStart)
            ' Before the day after the last day, so a sale at any time on the last day is listed.
            cmd.Parameters.AddWithValue("@toDate", currentMonthEnd.AddDays(1))
            ' Rows are read forward once and written straight into the builder; nothing is cached
            ' between calls.
            Dim rdr As SqlDataReader = cmd.ExecuteReader()
            While rdr.Read()
                ' data-pieces feeds calculateSummary. The cell order below must match the seven
                ' header columns, and the total must stay in the sixth cell (index 5).
                dataHtml.AppendLine($"<tr data-pieces='{rdr("PiecesCount")}'>")
                dataHtml.AppendLine($"<td>{rdr("SaleID")}</td>")
                ' Only the date part is shown; the time of the sale is dropped.
                dataHtml.AppendLine($"<td>{Convert.ToDateTime(rdr("SaleDate")).ToString("yyyy-MM-dd")}</td>")
                ' Encoding makes characters such as <, & or quotes in a name appear as text
                ' instead of being read as markup.
                dataHtml.AppendLine($"<td>{Net.WebUtility.HtmlEncode(rdr("CustomerName").ToString())}</td>")
                dataHtml.AppendLine($"<td>{Net.WebUtility.HtmlEncode(rdr("CustomerPhone").ToString())}</td>")
                dataHtml.AppendLine($"<td>{rdr("ItemsCount")}</td>")
                ' "#,0.##" groups thousands and keeps at most two decimals. Example: 1234567.5
                ' becomes "1,234,567.5", in the invariant culture whatever the machine's.
                dataHtml.AppendLine($"<td>{Convert.ToDecimal(rdr("TotalAmount")).ToString("#,0.##", Globalization.CultureInfo.InvariantCulture)}</td>")
                dataHtml.AppendLine("<td>")
                ' SaleID is written into the handler as a bare number. Each of the four buttons
                ' passes it to its matching page function.
                dataHtml.AppendLine($"<button class='action-btn btn-view' onclick='viewInvoice({rdr("SaleID")})'>")
                dataHtml.AppendLine("<i class='fas fa-eye'></i> عرض")
                dataHtml.AppendLine("</button>")
                dataHtml.AppendLine($"<button class='action-btn btn-print' onclick='printInvoice({rdr("SaleID")})'>")
                dataHtml.AppendLine("<i class='fas fa-print'></i> طباعة")
                dataHtml.AppendLine("</button>")
                dataHtml.AppendLine($"<button class='action-btn btn-edit' onclick='editInvoice({rdr("SaleID")})'>")
                dataHtml.AppendLine("<i class='fas fa-pen'></i> تعديل")
                dataHtml.AppendLine("</button>")
                dataHtml.AppendLine($"<button class='action-btn btn-danger' onclick='deleteInvoice({rdr("SaleID")})'>")
                dataHtml.AppendLine("<i class='fas fa-trash'></i> حذف")
                dataHtml.AppendLine("</button>")
                dataHtml.AppendLine("</td>")
                dataHtml.AppendLine("</tr>")
            End While
        End Using

        Return dataHtml.ToString
    End Function

    ''' <summary>
    ''' The page posts objects, so WebMessageAsJson is parsed, not a plain string. A missing
    ''' "action" or "data" property makes GetProperty throw, which the Catch shows as a message box.
    ''' An unknown action matches no case and does nothing. ViewInvoice and PrintInvoice are Async
    ''' Sub, so this handler returns when they reach their first Await.
    ''' </summary>
    Private Sub WebView21_WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        Try
            Dim json = JsonDocument.Parse(e.WebMessageAsJson).RootElement
            Dim action As String = json.GetProperty("action").GetString()

            Select Case action
                Case "filterSales"
                    Dim data = json.GetProperty("data")
                    FilterSales(data)

                Case "refreshSales"
                    RefreshSales()

                Case "viewInvoice"
                    Dim data = json.GetProperty("data")
                    ViewInvoice(data)

                Case "printInvoice"
                    Dim data = json.GetProperty("data")
                    PrintInvoice(data)

                Case "editInvoice"
                    Dim data = json.GetProperty("data")
                    EditInvoice(data)

                Case "deleteInvoice"
                    Dim data = json.GetProperty("data")
                    DeleteInvoice(data)

                Case "searchCustomer"
                    Dim data = json.GetProperty("data")
                    SearchCustomer(data)

                Case "showAlert"
                    Dim data = json.GetProperty("data")
                    Dim message As String = data.GetProperty("message").GetString()
                    Dim alertType As String = data.GetProperty("type").GetString()
                    Dim icon As MessageBoxIcon

                    ' Only "warning" and "error" have their own icons; "success" and any other
                    ' value fall to Information.
                    Select Case alertType
                        Case "warning"
                            icon = MessageBoxIcon.Warning
                        Case "error"
                            icon = MessageBoxIcon.Error
                        Case Else
                            icon = MessageBoxIcon.Information
                    End Select

                    MessageBox.Show(message, "تنبيه", MessageBoxButtons.OK, icon)
            End Select

        Catch ex As Exception
            MessageBox.Show("حدث خطأ في استقبال البيانات: " & ex.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same query as GetSalesHtml over the range the user picked and posts the rows back
    ''' as "updateSales". The dates are yyyy-MM-dd strings from the page, parsed with the invariant
    ''' culture. If fromDate is later than toDate, no row matches; the page then gets an empty tbody
    ''' and shows zeros.
    ''' </summary>
    Private Sub FilterSales(data As JsonElement)
        Try
            Dim fromDate As Date = Date.Parse(data.GetProperty("fromDate").GetString(), Globalization.CultureInfo.InvariantCulture)
            Dim toDate As Date = Date.Parse(data.GetProperty("toDate").GetString(), Globalization.CultureInfo.InvariantCulture)

            Dim dataHtml As New StringBuilder

            Using con As New SqlConnection(connectionString)
                con.Open()

                Dim cmd As New SqlCommand("SELECT s.SaleID, s.SaleDate, s.CustomerName, s.CustomerPhone, 
                    COUNT(si.ItemID) AS ItemsCount, SUM(si.Quantity) AS PiecesCount, s.TotalAmount
                    FROM Sales s
                    JOIN SalesItems si ON s.SaleID = si.SaleID
                    WHERE s.SaleDate >= @fromDate AND s.SaleDate < @toDate
                    GROUP BY s.SaleID, s.SaleDate, s.CustomerName, s.CustomerPhone, s.TotalAmount
                    ORDER BY s.SaleDate DESC", con)

                ' The dates are passed as parameters, so user input never enters the SQL text. The
                ' end is the day after toDate, so a sale at any time on toDate is included.
                cmd.Parameters.AddWithValue("@fromDate", fromDate)
                cmd.Parameters.AddWithValue("@toDate", toDate.AddDays(1))

                Dim rdr As SqlDataReader = cmd.ExecuteReader()
                While rdr.Read()
                    ' This row markup is kept identical to GetSalesHtml and SearchCustomer,
                    ' because calculateSummary and the buttons depend on its column order and
                    ' data-pieces attribute.
                    dataHtml.AppendLine($"<tr data-pieces='{rdr("PiecesCount")}'>")
                    dataHtml.AppendLine($"<td>{rdr("SaleID")}</td>")
                    dataHtml.AppendLine($"<td>{Convert.ToDateTime(rdr("SaleDate")).ToString("yyyy-MM-dd")}</td>")
                    dataHtml.AppendLine($"<td>{Net.WebUtility.HtmlEncode(rdr("CustomerName").ToString())}</td>")
                    dataHtml.AppendLine($"<td>{Net.WebUtility.HtmlEncode(rdr("CustomerPhone").ToString())}</td>")
                    dataHtml.AppendLine($"<td>{rdr("ItemsCount")}</td>")
                    dataHtml.AppendLine($"<td>{Convert.ToDecimal(rdr("TotalAmount")).ToString("#,0.##", Globalization.CultureInfo.InvariantCulture)}</td>")
                    dataHtml.AppendLine("<td>")
                    dataHtml.AppendLine($"<button class='action-btn btn-view' onclick='viewInvoice({rdr("SaleID")})'>")
                    dataHtml.AppendLine("<i class='fas fa-eye'></i> عرض")
                    dataHtml.AppendLine("</button>")
                    dataHtml.AppendLine($"<button class='action-btn btn-print' onclick='printInvoice({rdr("SaleID")})'>")
                    dataHtml.AppendLine("<i class='fas fa-print'></i> طباعة")
                    dataHtml.AppendLine("</button>")
                    dataHtml.AppendLine($"<button class='action-btn btn-edit' onclick='editInvoice({rdr("SaleID")})'>")
                    dataHtml.AppendLine("<i class='fas fa-pen'></i> تعديل")
                    dataHtml.AppendLine("</button>")
                    dataHtml.AppendLine($"<button class='action-btn btn-danger' onclick='deleteInvoice({rdr("SaleID")})'>")
                    dataHtml.AppendLine("<i class='fas fa-trash'></i> حذف")
                    dataHtml.AppendLine("</button>")
                    dataHtml.AppendLine("</td>")
                    dataHtml.AppendLine("</tr>")
                End While
            End Using

            ' Serializes to {"action":"updateSales","data":{"html":…}}, keeping the property names
            ' exactly as declared, which the page's listener matches.
            Dim response As String = JsonSerializer.Serialize(New With {
            .action = "updateSales",
            .data = New With {
                .html = dataHtml.ToString()
            }
        })

            ' Sent as a string, which is why the page listener calls JSON.parse on event.data.
            WebView21.CoreWebView2.PostWebMessageAsString(response)

        Catch ex As Exception
            MessageBox.Show("حدث خطأ أثناء تصفية الفواتير: " & ex.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the current month's rows and pushes them to the page. It is called by the refresh
    ''' and reset buttons and after a successful delete, so any filter or search view is replaced.
    ''' </summary>
    Private Sub RefreshSales()
        Try
            Dim salesHtml As String = GetSalesHtml()

            Dim response As String = JsonSerializer.Serialize(New With {
            .action = "updateSales",
            .data = New With {
                .html = salesHtml
            }
        })

            WebView21.CoreWebView2.PostWebMessageAsString(response)

        Catch ex As Exception
            MessageBox.Show("حدث خطأ أثناء تحديث الفواتير: " & ex.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Shown non-modally with Show, so this list stays usable while the edit window is open.
    ''' </summary>
    Private Sub EditInvoice(data As JsonElement)
        Try
            Dim id As Integer = data.GetProperty("id").GetInt32()

            ' فتح نموذج تعديل الفاتورة في نافذة جديدة
            Dim editForm As New frmSaleEntry(id, True) ' True = openedFromSalesView
            editForm.Show()

        Catch ex As Exception
            MessageBox.Show("حدث خطأ أثناء فتح الفاتورة للتعديل: " & ex.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for confirmation, then in one transaction returns each line's quantity to add_item,
    ''' deletes the sale's lines, then deletes the sale. The lines are read before anything is
    ''' deleted, and the child rows go before the parent row. Either all three steps commit or the
    ''' Catch rolls them all back.
    ''' </summary>
    Private Sub DeleteInvoice(data As JsonElement)
        Try
            Dim id As Integer = data.GetProperty("id").GetInt32()

            ' تأكيد الحذف
            Dim result As DialogResult = MessageBox.Show($"⚠️ هل أنت متأكد من حذف الفاتورة رقم {id}؟" & vbCrLf &
                                                       "سيتم إرجاع جميع المواد إلى المخزن تلقائياً.",
                                                      "تأكيد الحذف",
                                                      MessageBoxButtons.YesNo,
                                                      MessageBoxIcon.Warning)

            ' YesNo offers only two answers, so anything that is not No continues to the delete.
            If result = DialogResult.No Then Return

            Using con As New SqlConnection(connectionString)
                con.Open()
                ' Every command below is created with tran. SqlClient rejects a command on this
                ' connection that is not enlisted in its pending transaction.
                Dim tran As SqlTransaction = con.BeginTransaction()

                Try
                    ' 1. إرجاع المواد إلى المخزن
                    Dim getItems As New SqlCommand("SELECT ItemID, Quantity FROM SalesItems WHERE SaleID = @saleId", con, tran)
                    getItems.Parameters.AddWithValue("@saleId", id)
                    ' The lines are copied into a list and the reader is closed before any UPDATE
                    ' runs. This connection allows only one open reader at a time, so the UPDATE
                    ' commands could not run while it was open.
                    Dim itemsReader As SqlDataReader = getItems.ExecuteReader()

                    Dim saleItems As New List(Of (ItemID As Integer, Quantity As Integer))
                    While itemsReader.Read()
                        saleItems.Add((CInt(itemsReader("ItemID")), CInt(itemsReader("Quantity"))))
                    End While
                    itemsReader.Close()

                    ' إرجاع الكميات إلى المخزن
                    For Each item In saleItems
                        ' One UPDATE per sale line: if the same ItemID appears on two lines with
                        ' quantities 3 and 2, its stock rises by 5 in total.
                        Dim updateStock As New SqlCommand(
                        "UPDATE add_item SET quantity = quantity + @qty WHERE id = @itemId", con, tran)
                        updateStock.Parameters.AddWithValue("@qty", item.Quantity)
                        updateStock.Parameters.AddWithValue("@itemId", item.ItemID)
                        updateStock.ExecuteNonQuery()
                    Next

                    ' 2. حذف عناصر الفاتورة
                    Dim deleteItems As New SqlCommand("DELETE FROM SalesItems WHERE SaleID = @saleId", con, tran)
                    deleteItems.Parameters.AddWithValue("@saleId", id)
                    deleteItems.ExecuteNonQuery()

                    ' 3. حذف الفاتورة
                    Dim deleteSale As New SqlCommand("DELETE FROM Sales WHERE SaleID = @saleId", con, tran)
                    deleteSale.Parameters.AddWithValue("@saleId", id)
                    deleteSale.ExecuteNonQuery()

                    ' Commit happens only after all three steps have succeeded; an exception
                    ' anywhere above skips it and reaches the Rollback.
                    tran.Commit()

                    ' The success message and the refresh come after the commit, so the list is
                    ' re-queried only once the delete is final.
                    MessageBox.Show("✅ تم حذف الفاتورة بنجاح وتم إرجاع جميع المواد إلى المخزن",
                               "نجاح", MessageBoxButtons.OK, MessageBoxIcon.Information)

                    ' تحديث العرض
                    RefreshSales()

                Catch ex As Exception
                    ' Undoes the stock increases and the deletes together, leaving stock, lines
                    ' and the sale as they were.
                    tran.Rollback()
                    MessageBox.Show("❌ فشل في حذف الفاتورة: " & ex.Message,
                               "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End Using

        Catch ex As Exception
            ' The outer Catch covers failures before the transaction exists, such as a missing id
            ' or a connection that cannot open.
            MessageBox.Show("❌ حدث خطأ أثناء معالجة طلب الحذف: " & ex.Message,
                       "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Matches the text anywhere inside the customer name or phone, across all dates with no month
    ''' limit; for example, "077" finds every phone containing those digits. Results are posted as
    ''' "updateSales" just like a filter.
    ''' </summary>
    Private Sub SearchCustomer(data As JsonElement)
        Try
            Dim searchTerm As String = data.GetProperty("text").GetString()

            Dim dataHtml As New StringBuilder

            Using con As New SqlConnection(connectionString)
                con.Open()

                Dim cmd As New SqlCommand("
                SELECT s.SaleID, s.SaleDate, s.CustomerName, s.CustomerPhone, 
                       COUNT(si.ItemID) AS ItemsCount, SUM(si.Quantity) AS PiecesCount, s.TotalAmount
                FROM Sales s
                JOIN SalesItems si ON s.SaleID = si.SaleID
                WHERE s.CustomerName LIKE @kw OR s.CustomerPhone LIKE @kw
                GROUP BY s.SaleID, s.SaleDate, s.CustomerName, s.CustomerPhone, s.TotalAmount
                ORDER BY s.SaleDate DESC", con)

                ' The wildcards are added around the term in the parameter value, so the term
                ' itself never becomes part of the SQL text.
                cmd.Parameters.AddWithValue("@kw", "%" & searchTerm & "%")

                Dim rdr As SqlDataReader = cmd.ExecuteReader()
                While rdr.Read()
                    ' The same row layout as the other two builders, with each button written on a
                    ' single line; the resulting markup is equivalent.
                    dataHtml.AppendLine($"<tr data-pieces='{rdr("PiecesCount")}'>")
                    dataHtml.AppendLine($"<td>{rdr("SaleID")}</td>")
                    dataHtml.AppendLine($"<td>{Convert.ToDateTime(rdr("SaleDate")).ToString("yyyy-MM-dd")}</td>")
                    dataHtml.AppendLine($"<td>{Net.WebUtility.HtmlEncode(rdr("CustomerName").ToString())}</td>")
                    dataHtml.AppendLine($"<td>{Net.WebUtility.HtmlEncode(rdr("CustomerPhone").ToString())}</td>")
                    dataHtml.AppendLine($"<td>{rdr("ItemsCount")}</td>")
                    dataHtml.AppendLine($"<td>{Convert.ToDecimal(rdr("TotalAmount")).ToString("#,0.##", Globalization.CultureInfo.InvariantCulture)}</td>")
                    dataHtml.AppendLine("<td>")
                    dataHtml.AppendLine($"<button class='action-btn btn-view' onclick='viewInvoice({rdr("SaleID")})'><i class='fas fa-eye'></i> عرض</button>")
                    dataHtml.AppendLine($"<button class='action-btn btn-print' onclick='printInvoice({rdr("SaleID")})'><i class='fas fa-print'></i> طباعة</button>")
                    dataHtml.AppendLine($"<button class='action-btn btn-edit' onclick='editInvoice({rdr("SaleID")})'><i class='fas fa-pen'></i> تعديل</button>")
                    dataHtml.AppendLine($"<button class='action-btn btn-danger' onclick='deleteInvoice({rdr("SaleID")})'><i class='fas fa-trash'></i> حذف</button>")
                    dataHtml.AppendLine("</td>")
                    dataHtml.AppendLine("</tr>")
                End While
            End Using

            Dim response As String = JsonSerializer.Serialize(New With {
            .action = "updateSales",
            .data = New With {
                .html = dataHtml.ToString()
            }
        })

            WebView21.CoreWebView2.PostWebMessageAsString(response)

        Catch ex As Exception
            MessageBox.Show("حدث خطأ أثناء البحث: " & ex.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' CoreWebView2 is Nothing until EnsureCoreWebView2Async completes, so both the handler
    ''' attachment and the navigation must come after the Await. The handler is attached before
    ''' navigation, so messages the page sends once loaded are received.
    ''' </summary>
    Private Async Sub frmSalesView_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Await WebView21.EnsureCoreWebView2Async()
        AddHandler WebView21.CoreWebView2.WebMessageReceived, AddressOf WebView21_WebMessageReceived

        If isEditMode Then
            ' LoadSaleData contains no Await, so it runs to completion here, before the page is
            ' navigated.
            LoadSaleData(saleId)
        End If
        ' GetHtml queries the database at this point, so the page opens already showing the
        ' current month's rows.
        WebView21.NavigateToString(GetHtml())
    End Sub

    ''' <summary>
    ''' Reads one sale and its lines, then posts a "loadSale" message with the customer's name and
    ''' phone, the sale date, and items as name, quantity and price. If no sale has this id, nothing
    ''' is posted.
    ''' </summary>
    Private Async Function LoadSaleData(saleId As Integer) As Task
        Try
            Using con As New SqlConnection(connectionString)
                con.Open()

                Dim cmd As New SqlCommand("SELECT * FROM Sales WHERE SaleID = @id", con)
                cmd.Parameters.AddWithValue("@id", saleId)
                Dim rdr = cmd.ExecuteReader()

                If rdr.Read() Then
                    Dim customerName = rdr("CustomerName").ToString()
                    Dim customerPhone = rdr("CustomerPhone").ToString()
                    Dim saleDate = Convert.ToDateTime(rdr("SaleDate")).ToString("yyyy-MM-dd")
                    ' The first reader must be closed before the items command runs on the same
                    ' connection.
                    rdr.Close()

                    Dim itemsCmd As New SqlCommand("SELECT MaterialName, Quantity, UnitPrice FROM SalesItems WHERE SaleID = @id", con)
                    itemsCmd.Parameters.AddWithValue("@id", saleId)
                    Dim itemsRdr = itemsCmd.ExecuteReader()

                    ' Each element's declared type is Object, so the serializer writes it using
                    ' its runtime anonymous type and its name, quantity and price properties
                    ' appear in the JSON.
                    Dim itemsList As New List(Of Object)

                    While itemsRdr.Read()
                        itemsList.Add(New With {
                        .name = itemsRdr("MaterialName").ToString(),
                        .quantity = Convert.ToInt32(itemsRdr("Quantity")),
                        .price = Convert.ToDecimal(itemsRdr("UnitPrice"))
                    })
                    End While

                    Dim json = JsonSerializer.Serialize(New With {
                    .action = "loadSale",
                    .data = New With {
                        .customerName = customerName,
                        .customerPhone = customerPhone,
                        .saleDate = saleDate,
                        .items = itemsList
                    }
                })

                    WebView21.CoreWebView2.PostWebMessageAsString(json)
                End If
            End Using

        Catch ex As Exception
            MessageBox.Show("خطأ أثناء تحميل بيانات الفاتورة: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Opens a separate window showing one invoice: its header fields, a total, and a table of its
    ''' lines built from SalesItems. If the id is not found, a warning is shown and the method
    ''' returns; the Using still closes the connection.
    ''' </summary>
    Private Async Sub ViewInvoice(data As JsonElement)
        Try
            Dim invoiceId As Integer = data.GetProperty("id").GetInt32()
            Dim customerName As String = ""
            Dim customerPhone As String = ""
            Dim saleDate As String = ""
            Dim totalAmount As String = ""
            Dim invoiceItemsHtml As String = ""

            Using con As New SqlConnection(connectionString)
                con.Open()

                Dim cmd As New SqlCommand("SELECT * FROM Sales WHERE SaleID = @id", con)
                cmd.Parameters.AddWithValue("@id", invoiceId)
                Dim rdr As SqlDataReader = cmd.ExecuteReader()

                If rdr.Read() Then
                    customerName = rdr("CustomerName").ToString()
                    customerPhone = rdr("CustomerPhone").ToString()
                    saleDate = Convert.ToDateTime(rdr("SaleDate")).ToString("yyyy-MM-dd")
                    ' This total is formatted with the machine's current culture, unlike the list,
                    ' which uses the invariant culture, so the separators here follow the system
                    ' settings.
                    totalAmount = Convert.ToDecimal(rdr("TotalAmount")).ToString("#,0.##")
                Else
                    MessageBox.Show("لم يتم العثور على الفاتورة.", "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                ' Closed before the items query because only one reader can be open on this
                ' connection.
                rdr.Close()

                ' جلب المواد
                Dim itemsCmd As New SqlCommand("SELECT MaterialName, Quantity, UnitPrice FROM SalesItems WHERE SaleID = @id", con)
                itemsCmd.Parameters.AddWithValue("@id", invoiceId)
                Dim itemsRdr = itemsCmd.ExecuteReader()

                Dim sb As New StringBuilder
                ' The header row is part of the markup string; the item rows follow it with the
                ' material name encoded.
                sb.AppendLine("<table style='width:100%;border-collapse:collapse;font-family:Tajawal;'>")
                sb.AppendLine("<tr style='background:#f0f0f0;text-align:right;'><th>المادة</th><th>الكمية</th><th>السعر</th></tr>")

                While itemsRdr.Read()
                    sb.AppendLine("<tr>")
                    sb.AppendLine($"<td>{Net.WebUtility.HtmlEncode(itemsRdr("MaterialName").ToString())}</td>")
                    sb.AppendLine($"<td>{itemsRdr("Quantity")}</td>")
                    sb.AppendLine($"<td>{Convert.ToDecimal(itemsRdr("UnitPrice")).ToString("#,0.##")}</td>")
                    sb.AppendLine("</tr>")
                End While
                itemsRdr.Close()

                sb.AppendLine("</table>")
                invoiceItemsHtml = sb.ToString()

                ' Braces in the CSS are doubled because this is an interpolated string, where {{
                ' and }} produce literal braces. The page links no font stylesheet, so Tajawal is
                ' used only if it is installed locally; otherwise the text falls back to
                ' sans-serif.
                Dim html As String = $"
            <!DOCTYPE html>
            <html lang='ar' dir='rtl'>
            <head>
                <meta charset='UTF-8'>
                <title>تفاصيل الفاتورة</title>
                <style>
                    body {{ font-family: 'Tajawal', sans-serif; padding: 20px; background: #fff; }}
                    h2 {{ color: #4361ee; }}
                    p {{ margin: 5px 0; }}
                    table {{ margin-top: 15px; width: 100%; border-collapse: collapse; }}
                    th, td {{ padding: 8px 12px; border: 1px solid #ccc; }}
                    th {{ background: #f0f0f0; }}
                </style>
            </head>
            <body>
                <h2>تفاصيل الفاتورة رقم {invoiceId}</h2>
                <p><strong>الزبون:</strong> {Net.WebUtility.HtmlEncode(customerName)}</p>
                <p><strong>الهاتف:</strong> {Net.WebUtility.HtmlEncode(customerPhone)}</p>
                <p><strong>التاريخ:</strong> {saleDate}</p>
                <p><strong>الإجمالي:</strong> {totalAmount} د.ع</p>
                <h3>المواد:</h3>
                {invoiceItemsHtml}
            </body>
            </html>"

                ' فتح نافذة جديدة لعرض الفاتورة
                Dim invoiceForm As New Form() With {
                .Text = $"فاتورة رقم {invoiceId}",
                .Width = 700,
                .Height = 600,
                .StartPosition = FormStartPosition.CenterScreen
            }

                ' Created in code and docked to fill the new form.
                Dim invoiceView As New Microsoft.Web.WebView2.WinForms.WebView2() With {
                .Dock = DockStyle.Fill
            }

                invoiceForm.Controls.Add(invoiceView)
                ' The form is shown before the WebView2 is initialized, and the HTML is loaded
                ' only after EnsureCoreWebView2Async completes.
                invoiceForm.Show()

                Await invoiceView.EnsureCoreWebView2Async()
                invoiceView.NavigateToString(html)
            End Using

        Catch ex As Exception
            MessageBox.Show("خطأ أثناء عرض الفاتورة: " & ex.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the report form first, then awaits its LoadReportAsync. Because the Await sits inside
    ''' the Try, an exception from that task is also caught here and shown as a message box.
    ''' </summary>
    Private Async Sub PrintInvoice(data As JsonElement)
        Try
            Dim id As Integer = data.GetProperty("id").GetInt32()
            Dim reportForm As New frmPrintSaleReport(id)
            reportForm.Show()
            Await reportForm.LoadReportAsync()

        Catch ex As Exception
            MessageBox.Show("حدث خطأ أثناء الطباعة: " & ex.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
