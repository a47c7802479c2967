' Drives an instalment-sale entry form: a WebView2 page holds the stock list, the sale basket,
' customer and guarantor details and the instalment schedule, while this class builds that page
' and stores its contents in SQL Server. The page and the class exchange only web messages: the
' page posts htmlLoaded, save, print and newForm actions, and the class answers with injected
' script or a saveFailed message. currentLoanId picks the mode: zero for a new sale, or a positive
' id for editing a stored one, which LoadLoanData fills in after htmlLoaded. Saving runs
' PersistLoan in one transaction covering people, loan row, instalments, line items and stock.
Imports System.Text
Imports Microsoft.Web.WebView2.Core
Imports System.Text.Json
Imports System.Data.SqlClient

''' <summary>
''' Two fields carry the state. The connection string is reused by every database method, and each
''' method opens its own connection. currentLoanId is read by GetProductsHtml, the message handler
''' and PersistLoan to decide between a new sale and an edit.
''' </summary>
Public Class frmLoanEntry
    ' اتصال قاعدة البيانات
    Private connectionString As String = "Server=.;Database=Welbedor_pro;Integrated Security=True;"

    ' تخزين معرف القسط الذي يتم تعديله (0 يعني قسط جديد)
    Private currentLoanId As Integer = 0

    ''' <summary>
    ''' A positive loanId opens the form on that stored loan; the default 0 opens an empty new sale.
    ''' InitializeComponent runs first so WebView21 exists before the Load handler uses it.
    ''' </summary>
    Public Sub New(Optional loanId As Integer = 0)
        InitializeComponent()
        currentLoanId = loanId
    End Sub

    ''' <summary>
    ''' Awaits WebView2 initialisation before navigating, so CoreWebView2 is ready for
    ''' NavigateToString and for the WebMessageReceived and ExecuteScriptAsync traffic that follows.
    ''' Being an Async Sub, it returns to the message loop at the Await, and the form is shown
    ''' before the page is ready.
    ''' </summary>
    Private Async Sub frmLoanEntry_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Await WebView21.EnsureCoreWebView2Async(Nothing, Nothing)
            ' No loan data is injected here. The page's DOMContentLoaded listener posts htmlLoaded
            ' back, and that message is where a stored loan gets filled in.
            WebView21.NavigateToString(GetHtml())
        Catch ex As Exception
            ' Any initialisation or page-building exception ends up here, and the form stays open
            ' without the page.
            MessageBox.Show($"خطأ في تحميل واجهة الويب: {ex.Message}", "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the whole page as one interpolated string, so every literal CSS and JavaScript brace
    ''' is doubled as {{ and }}, and only {productsHtml} is substituted. A single brace added inside
    ''' the markup becomes an interpolation hole. The database is queried on every call through
    ''' GetProductsHtml, so each reload shows current stock.
    ''' </summary>
    Private Function GetHtml() As String
        ' HTML للواجهة
        Dim productsHtml = GetProductsHtml()

        ' In the script, loanData is only a send buffer filled by saveData. paidSchedule stays
        ' null until the host calls lockPaidSchedule; once it is set, recalcPlanFields and
        ' updateFromTotalAmount stop rewriting the plan fields, and distributeLoan hands over to
        ' distributeRemaining. Sale rows carry data-id and data-price, so totals come from the
        ' numeric price and not from the formatted cell. The stock cell counts down as items are
        ' added and back up on removal, but the database changes only when PersistLoan commits.
        ' Instalment dates are yyyy/MM/dd text.
        Return $"
<!DOCTYPE html>
<html lang='ar' dir='rtl'>
<head>
  <meta charset='UTF-8'>
  <meta name='viewport' content='width=device-width, initial-scale=1.0'>
  <title>توزيع القسط</title>
  <style>
    body {{
      font-family: sans-serif;
      background: #f0f2f5;
      padding: 20px;
    }}
    .table-style {{
      width: 100%;
      border-collapse: collapse;
      background-color: white;
      margin-bottom: 20px;
      border-radius: 10px;
      overflow: hidden;
      box-shadow: 0 0 5px rgba(0,0,0,0.1);
    }}
    .table-style th, .table-style td {{
      border: 1px solid #ccc;
      padding: 10px;
      text-align: center;
    }}
    .table-style th {{
      background-color: #e0e0e0;
    }}
    .section {{
      margin-bottom: 20px;
      padding: 15px;
      background: white;
      border-radius: 10px;
      box-shadow: 0 0 5px rgba(0,0,0,0.1);
    }}
    input, select {{
      width: 100%;
      padding: 8px;
      margin-top: 5px;
      margin-bottom: 10px;
      border: 1px solid #ccc;
      border-radius: 5px;
    }}
    .row {{
      display: grid;
      grid-template-columns: repeat(auto-fit, minmax(200px, 1fr));
      gap: 20px;
    }}
    .btn {{
      padding: 10px 20px;
      margin: 5px;
      border: none;
      border-radius: 5px;
      background-color: #007bff;
      color: white;
      cursor: pointer;
    }}
    .btn:hover {{
      background-color: #0056b3;
    }}
    .btn:disabled {{
      opacity: 0.5;
      cursor: wait;
    }}
    .btn-danger {{
      background-color: #dc3545;
    }}
    .btn-danger:hover {{
      background-color: #c82333;
    }}
    .input-group {{
      display: flex;
      flex-direction: column;
    }}
    .input-group label {{
      margin-bottom: 5px;
      font-weight: bold;
    }}

    /* تأثير على صفوف جدول المواد */
    #itemsTable tbody tr, #saleItemsTable tbody tr {{
      transition: all 0.3s ease;
    }}
    #itemsTable tbody tr:hover, #saleItemsTable tbody tr:hover {{
      transform: scale(1.03);
      background-color: #d9f2ff;
      cursor: pointer;
    }}
    
    /* أنماط الكرتين */
    .card-container {{
      display: flex;
      gap: 20px;
      margin-bottom: 20px;
    }}
    .card {{
      flex: 1;
      background: white;
      border-radius: 10px;
      box-shadow: 0 0 5px rgba(0,0,0,0.1);
      padding: 15px;
    }}
    .card-title {{
      font-size: 18px;
      font-weight: bold;
      margin-bottom: 15px;
      padding-bottom: 10px;
      border-bottom: 1px solid #eee;
    }}
    .scrollable-table {{
      max-height: 300px;
      overflow-y: auto;
      display: block;
    }}
    .table-style {{
      user-select: none;
    }}
    .status-paid {{
      color: #28a745;
      font-weight: bold;
    }}
    .status-unpaid {{
      color: #dc3545;
      font-weight: bold;
    }}
    .status-partial {{
      color: #ffc107;
      font-weight: bold;
    }}
  </style>
</head>
<body>

  <div class='card-container'>
    <div class='card'>
     <div class='card-title'>مواد المخزن</div>
<input type='text' id='productSearch' placeholder='ابحث عن مادة...' oninput='filterProducts()' style='margin-bottom: 10px; padding: 8px; width: 100%; border: 1px solid #ccc; border-radius: 5px;'>

      <div class='scrollable-table'>
        <table class='table-style' id='itemsTable'>
          <thead>
            <tr>
              <th>اسم المادة</th>
              <th>الكمية</th>
              <th>سعر البيع</th>
            </tr>
          </thead>
          <tbody>{productsHtml}</tbody>
        </table>

      </div>
    </div>
    
    <div class='card'>
      <div class='card-title'>قائمة البيع</div>
      <table class='table-style' id='saleItemsTable'>
        <thead>
          <tr>
            <th>اسم المادة</th>
            <th>الكمية</th>
            <th>سعر البيع</th>
            <th>الإجمالي</th>
            <th>إجراءات</th>
          </tr>
        </thead>
        <tbody>
          <!-- سيتم إضافة العناصر هنا عند النقر عليها -->
        </tbody>
      </table>
    </div>
  </div>

  <div class='section'>
    <h3>معلومات الزبون</h3>
    <div class='row'>
      <div class='input-group'>
        <label for='customerName'>اسم الزبون</label>
        <input type='text' id='customerName' placeholder='اسم الزبون'>
      </div>
      <div class='input-group'>
        <label for='customerPhone'>رقم الهاتف</label>
        <input type='text' id='customerPhone' placeholder='رقم الهاتف'>
      </div>
      <div class='input-group'>
        <label for='customerId'>رقم الهوية الوطنية</label>
        <input type='text' id='customerId' placeholder='رقم الهوية الوطنية'>
      </div>
      <div class='input-group'>
        <label for='customerAddress'>عنوان الزبون</label>
        <input type='text' id='customerAddress' placeholder='عنوان الزبون'>
      </div>
    </div>
  </div>

  <div class='section'>
    <h3>معلومات الكفيل</h3>
    <div class='row'>
      <div class='input-group'>
        <label for='guarantorName'>اسم الكفيل</label>
        <input type='text' id='guarantorName' placeholder='اسم الكفيل'>
      </div>
      <div class='input-group'>
        <label for='guarantorPhone'>رقم الهاتف</label>
        <input type='text' id='guarantorPhone' placeholder='رقم الهاتف'>
      </div>
      <div class='input-group'>
        <label for='guarantorAddress'>عنوان الكفيل</label>
        <input type='text' id='guarantorAddress' placeholder='عنوان الكفيل'>
      </div>
      <div class='input-group'>
        <label for='guarantorId'>رقم الهوية الوطنية للكفيل</label>
        <input type='text' id='guarantorId' placeholder='رقم الهوية الوطنية للكفيل'>
      </div>
    </div>
  </div>

  <div class='section'>
    <h3>التفاصيل المالية</h3>
    <div class='row'>
      <div class='input-group'>
        <label for='purchaseDate'>تاريخ الشراء</label>
        <input type='date' id='purchaseDate' placeholder='تاريخ الشراء'>
      </div>
      <div class='input-group'>
        <label for='dueDate'>تاريخ الاستحقاق</label>
        <input type='date' id='dueDate' placeholder='تاريخ الاستحقاق'>
      </div>
      <div class='input-group'>
        <label for='endDate'>تاريخ الانتهاء</label>
        <input type='date' id='endDate' placeholder='تاريخ الانتهاء'>
      </div>
    </div>
    <div class='row'>
      <div class='input-group'>
        <label for='distributionType'>نوع التوزيع</label>
        <select id='distributionType' onchange='updateFields()'>
  <option value=''>اختر نوع التوزيع</option>
  <option value='monthly'>قسط شهري</option>
  <option value='months'>توزيع على أشهر</option>
</select>

      </div>
    </div>
    <div class='row' id='monthlyFields'>
      <div class='input-group'>
        <label for='monthlyValue'>القسط الشهري</label>
        <input type='number' id='monthlyValue' placeholder='القسط الشهري' oninput='autoCalcFromMonthly()'>
      </div>
      <div class='input-group'>
        <label for='monthsCount'>عدد الأشهر</label>
        <input type='number' id='monthsCount' placeholder='عدد الأشهر' oninput='autoCalcFromMonths()'>
      </div>
     <div class='input-group' id='freeAmountGroup' style='display: none;'>
  <label for='freeAmount'>مبلغ حر</label>
  <input type='number' id='freeAmount' placeholder='مبلغ حر'>
</div>

    </div>
    <div class='row'>
      <div class='input-group'>
        <label for='totalAmount'>إجمالي القسط</label>
       <input type='number' id='totalAmount' placeholder='إجمالي القسط' oninput='updateFromTotalAmount()'>

      </div>
      <div class='input-group'>
        <label for='receivedAmount'>المبلغ الواصل</label>
        <input type='number' id='receivedAmount' placeholder='المبلغ الواصل' oninput='updateRemainingAmount()'>
      </div>
      <div class='input-group'>
        <label for='remainingAmount'>المبلغ المتبقي</label>
        <input type='number' id='remainingAmount' placeholder='المبلغ المتبقي' readonly>
      </div>
    </div>
    <button class='btn' onclick='distributeLoan()'>حساب الأقساط</button>
  </div>

  <div class='section'>
    <h3>تفاصيل الأقساط</h3>
    <div id='paidNotice' style='display:none; background:#fff3cd; border:1px solid #ffc107; border-radius:5px; padding:10px; margin-bottom:10px;'>
      هذا القسط عليه دفعات مسجلة: الأقساط المدفوعة محفوظة. إذا تغير المبلغ أدخل القسط الشهري للباقي ثم اضغط (حساب الأقساط).
    </div>
    <table class='table-style' id='installments'>
      <thead>
        <tr>
          <th>#</th>
          <th>المبلغ</th>
          <th>تاريخ السداد</th>
          <th>تاريخ الاستحقاق</th>
          <th>الحالة</th>
        </tr>
      </thead>
      <tbody></tbody>
    </table>
  </div>

  <div style='text-align:center'>
    <button class='btn save-btn' onclick='validateAndSave()'>حفظ</button>
    <button class='btn save-btn' onclick='printData()'>حفظ وطباعة</button>
    <button class='btn btn-danger' onclick='clearForm()'>مسح النموذج</button>
  </div>

  <script>
    // متغيرات التطبيق
    // يمتلئ عند تعديل قسط عليه دفعات: الأقساط المدفوعة تبقى كما هي ويوزع الباقي فقط
    let paidSchedule = null;
    let loanData = {{
      customer: {{}},
      guarantor: {{}},
      loan: {{}},
      installments: [],
      items: []
    }};

    // فلترة المنتجات
    function filterProducts() {{
      const input = document.getElementById('productSearch');
      const filter = input.value.toUpperCase();
      const table = document.getElementById('itemsTable');
      const rows = table.getElementsByTagName('tr');
      let visibleCount = 0;

      const existingNoResults = document.getElementById('noResults');
      if (existingNoResults) {{
        existingNoResults.remove();
      }}

      for (let i = 1; i < rows.length; i++) {{
        const cells = rows[i].getElementsByTagName('td');
        let found = false;
        
        for (let j = 0; j < cells.length; j++) {{
          const cell = cells[j];
          if (cell) {{
            const txtValue = cell.textContent || cell.innerText;
            if (txtValue.toUpperCase().indexOf(filter) > -1) {{
              found = true;
              break;
            }}
          }}
        }}
        
        if (found) {{
          rows[i].style.display = '';
          visibleCount++;
        }} else {{
          rows[i].style.display = 'none';
        }}
      }}
      
      if (visibleCount === 0) {{
        const tbody = table.querySelector('tbody');
        const tr = document.createElement('tr');
        tr.id = 'noResults';
        tr.innerHTML = '<td colspan=\'3\' class=\'no-results\'>لا توجد نتائج مطابقة للبحث</td>';
        tbody.appendChild(tr);
      }}
    }}

    function updateFields() {{
      const type = document.getElementById('distributionType').value;
      
      document.getElementById('freeAmountGroup').style.display = type === 'free' ? 'block' : 'none';
      document.getElementById('monthlyFields').style.display = type !== 'free' ? '' : 'none';
      
      updateRemainingAmount();
    }}

    function addToSale(itemName, itemPrice, productId, sourceRow) {{
      const stockQuantityCell = sourceRow.querySelector('.stock-quantity');
      const currentStock = parseInt(stockQuantityCell.textContent);
      
      // التحقق من وجود كمية كافية في المخزن
      if (currentStock <= 0) {{
        showToast('لا توجد كمية كافية في المخزن!', 'error');
        return;
      }}
      
      const saleTable = document.getElementById('saleItemsTable').querySelector('tbody');
      let existingItem = null;
      
      // البحث عن العنصر إذا كان موجودًا بالفعل (برقم المادة لأن الأسماء قد تتكرر)
      const rows = saleTable.querySelectorAll('tr');
      rows.forEach(row => {{
        if (Number(row.dataset.id) === productId) {{
          existingItem = row;
        }}
      }});
      
      if (existingItem) {{
        // زيادة الكمية إذا كان العنصر موجودًا
        const quantityCell = existingItem.querySelector('td:nth-child(2)');
        const totalCell = existingItem.querySelector('td:nth-child(4)');
        
        const currentQty = parseInt(quantityCell.textContent);
        quantityCell.textContent = currentQty + 1;
        totalCell.textContent = lineTotal(existingItem).toLocaleString();
      }} else {{
        // إضافة عنصر جديد إذا لم يكن موجودًا
        const newRow = document.createElement('tr');
        newRow.dataset.id = productId;
        newRow.dataset.price = itemPrice;
        newRow.innerHTML = `
          <td></td>
          <td>1</td>
          <td>${{itemPrice.toLocaleString()}}</td>
          <td>${{itemPrice.toLocaleString()}}</td>
          <td><button class='btn btn-danger' onclick='removeFromSale(this)'>حذف</button></td>
        `;
        newRow.cells[0].textContent = itemName;
        saleTable.appendChild(newRow);
      }}
      
      // تحديث الكمية في المخزن
      stockQuantityCell.textContent = currentStock - 1;
      
      // تحديث الإجمالي
      updateTotalAmount();

      showToast(`تم إضافة ${{itemName}} إلى قائمة البيع`);
    }}

    function removeFromSale(button) {{
      const row = button.closest('tr');
      const itemName = row.querySelector('td:first-child').textContent;
      const quantity = parseInt(row.querySelector('td:nth-child(2)').textContent);

      // إرجاع الكمية إلى سطر المادة نفسها فقط
      const stockRow = document.querySelector(`#itemsTable tbody tr[data-id='${{row.dataset.id}}']`);
      if (stockRow) {{
        const stockQuantityCell = stockRow.querySelector('.stock-quantity');
        const currentStock = parseInt(stockQuantityCell.textContent);
        stockQuantityCell.textContent = currentStock + quantity;
      }}

      // حذف الصف من قائمة البيع
      row.remove();
      
      // تحديث الإجمالي
      updateTotalAmount();
      
      showToast(`تم إزالة ${{itemName}} من قائمة البيع`);
    }}

    function roundMoney(value) {{
      return Math.round(value * 100) / 100;
    }}

    // إجمالي السطر من سعره الرقمي وليس من النص المعروض، فلا تضيع الكسور ولا تتأثر بلغة الأرقام
    function lineTotal(row) {{
      return roundMoney(Number(row.dataset.price) * parseInt(row.cells[1].textContent));
    }}

    function updateTotalAmount() {{
      const rows = [...document.querySelectorAll('#saleItemsTable tbody tr')];
      const total = roundMoney(rows.reduce((sum, row) => sum + lineTotal(row), 0));

     document.getElementById('totalAmount').value = total;
updateFromTotalAmount();
      updateRemainingAmount();
    }}

    // يحدث الحقل التابع: في (قسط شهري) عدد الأشهر، وفي (توزيع على أشهر) القسط الشهري، من المبلغ المتبقي
    function recalcPlanFields() {{
      if (paidSchedule) return;
      const type = document.getElementById('distributionType').value;
      const total = parseFloat(document.getElementById('totalAmount').value) || 0;
      const received = parseFloat(document.getElementById('receivedAmount').value) || 0;
      const remaining = roundMoney(total - received);
      const monthly = parseFloat(document.getElementById('monthlyValue').value) || 0;
      const months = parseInt(document.getElementById('monthsCount').value) || 0;
      if (remaining <= 0) return;

      if (type === 'monthly' && monthly > 0) {{
        document.getElementById('monthsCount').value = Math.ceil(remaining / monthly - 1e-9);
      }} else if (type === 'months' && months > 0) {{
        document.getElementById('monthlyValue').value = Math.ceil(remaining / months - 1e-9);
      }}
    }}

    function autoCalcFromMonthly() {{
      if (document.getElementById('distributionType').value === 'monthly') recalcPlanFields();
    }}

    function autoCalcFromMonths() {{
      if (document.getElementById('distributionType').value === 'months') recalcPlanFields();
    }}

function updateRemainingAmount() {{
  const total = parseFloat(document.getElementById('totalAmount').value) || 0;
  const received = parseFloat(document.getElementById('receivedAmount').value) || 0;
  document.getElementById('remainingAmount').value = roundMoney(total - received);
  recalcPlanFields();
}}

function distributeLoan() {{
  if (paidSchedule) return distributeRemaining();

  const type = document.getElementById('distributionType').value;
  const table = document.getElementById('installments').querySelector('tbody');
  table.innerHTML = '';

  const dueDateInput = document.getElementById('dueDate').value;
  if (!dueDateInput) {{
    showToast('الرجاء إدخال تاريخ الاستحقاق أولاً', 'error');
    return;
  }}

  const parts = dueDateInput.split('-');
  const startDate = new Date(parseInt(parts[0]), parseInt(parts[1]) - 1, parseInt(parts[2]));
  const dayOfMonth = startDate.getDate();

  const total = parseFloat(document.getElementById('totalAmount').value) || 0;
  const received = parseFloat(document.getElementById('receivedAmount').value) || 0;
  const remaining = total - received;

  let monthly = parseFloat(document.getElementById('monthlyValue').value) || 0;

  if (type === 'monthly' || type === 'months') {{
    const left = roundMoney(remaining);
    let count = 0;
    if (type === 'months') {{
      // عدد الأشهر هو الأساس، ويبقى القسط المكتوب يدوياً إذا كان يعطي نفس العدد
      count = parseInt(document.getElementById('monthsCount').value) || 0;
      if (count > 0 && left > 0 && !(monthly > 0 && monthly * (count - 1) < left && monthly * count >= left - 0.001)) {{
        monthly = Math.ceil(left / count - 1e-9);
        if (monthly * (count - 1) >= left) monthly = Math.floor(left / count * 100) / 100;
      }}
    }} else {{
      monthly = roundMoney(monthly);
      if (monthly > 0 && left > 0) count = Math.ceil(left / monthly - 1e-9);
    }}
    if (monthly <= 0 || count <= 0 || left <= 0) {{
      showToast('يجب إدخال قيم صحيحة للقسط والمبلغ المتبقي', 'error');
      return;
    }}
    document.getElementById('monthlyValue').value = monthly;

    let number = 1;
    // أول قسط = المبلغ الواصل، ولا ينشأ إذا لم يصل شيء
    if (received > 0) {{
      const formattedFirst = formatDateForDisplay(startDate);
      addInstallmentRow(number++, received.toFixed(2), formattedFirst, formattedFirst, 'مدفوع', 'status-paid');
    }}

    // الأقساط الشهرية، وآخرها يأخذ الباقي
    let lastDate = startDate;
    for (let i = 1; i <= count; i++) {{
      const currentDate = new Date(startDate.getFullYear(), startDate.getMonth() + i, 1);
      const lastDay = new Date(currentDate.getFullYear(), currentDate.getMonth() + 1, 0).getDate();
      currentDate.setDate(Math.min(dayOfMonth, lastDay));

      const amount = i === count ? left - monthly * (count - 1) : monthly;
      const formattedDate = formatDateForDisplay(currentDate);
      addInstallmentRow(number++, amount.toFixed(2), formattedDate, formattedDate, 'غير مدفوع', 'status-unpaid');
      lastDate = currentDate;
    }}

    // عدد الأشهر هو عدد الأقساط الشهرية بدون الدفعة الواصلة
    document.getElementById('monthsCount').value = count;
    document.getElementById('endDate').value = formatDateForInput(lastDate);
  }}
}}

    function addLoadedInstallment(id, amount, payDate, dueDate, status, kept, isDownPayment) {{
      const statusClass = status === 'مدفوع' ? 'status-paid' : status === 'جزئي' ? 'status-partial' : 'status-unpaid';
      const tbody = document.querySelector('#installments tbody');
      addInstallmentRow(tbody.rows.length + 1, amount, payDate, dueDate, status, statusClass);
      const row = tbody.lastElementChild;
      row.dataset.id = id;
      row.dataset.kept = kept ? '1' : '';
      row.dataset.down = isDownPayment ? '1' : '';
    }}

    function lockPaidSchedule() {{
      const rows = [...document.querySelectorAll('#installments tbody tr')];
      const datesOf = list => list.map(r => r.cells[3].textContent).filter(d => d).sort();
      const allDates = datesOf(rows);
      paidSchedule = {{
        openDates: datesOf(rows.filter(r => r.dataset.kept !== '1')),
        lastDate: allDates[allDates.length - 1] || formatDateForDisplay(document.getElementById('dueDate').value)
      }};
      // المبلغ الواصل يتغير من شاشة التسديد فقط، وتواريخ الأقساط مبنية على الأقساط المحفوظة
      ['dueDate', 'receivedAmount', 'monthsCount'].forEach(id => document.getElementById(id).readOnly = true);
      document.getElementById('paidNotice').style.display = 'block';
      updateRemainingAmount();
    }}

    // يوزع المبلغ الباقي بعد الأقساط المدفوعة: على تواريخ الأقساط غير المدفوعة أولاً ثم أشهر جديدة
    function distributeRemaining() {{
      const tbody = document.querySelector('#installments tbody');
      const rows = [...tbody.querySelectorAll('tr')];
      const keptTotal = rows.filter(r => r.dataset.kept === '1')
        .reduce((sum, r) => sum + parseFloat(r.cells[1].textContent), 0);
      const total = parseFloat(document.getElementById('totalAmount').value) || 0;
      const monthly = parseFloat(document.getElementById('monthlyValue').value) || 0;
      const remaining = Math.round((total - keptTotal) * 100) / 100;

      if (remaining < 0) {{
        showToast('الإجمالي أقل من مبالغ الأقساط المدفوعة (' + keptTotal + ')', 'error');
        return;
      }}
      if (remaining > 0 && monthly <= 0) {{
        showToast('أدخل القسط الشهري للمبلغ الباقي', 'error');
        return;
      }}

      const count = remaining > 0 ? Math.ceil(remaining / monthly - 1e-9) : 0;
      const day = parseInt(document.getElementById('dueDate').value.split('-')[2]);
      const dates = paidSchedule.openDates.slice(0, count);
      let last = paidSchedule.lastDate;
      while (dates.length < count) {{
        // month يبدأ من 1، فتمريره إلى Date يعطي الشهر التالي
        const [year, month] = last.split('/').map(Number);
        const lastDay = new Date(year, month + 1, 0).getDate();
        last = formatDateForDisplay(new Date(year, month, Math.min(day, lastDay)));
        dates.push(last);
      }}

      rows.filter(r => r.dataset.kept !== '1').forEach(r => r.remove());
      dates.forEach((date, i) => {{
        const amount = i === count - 1 ? remaining - monthly * (count - 1) : monthly;
        addInstallmentRow(0, amount.toFixed(2), date, date, 'غير مدفوع', 'status-unpaid');
      }});

      const ordered = [...tbody.querySelectorAll('tr')]
        .sort((a, b) => a.cells[3].textContent.localeCompare(b.cells[3].textContent));
      ordered.forEach((row, i) => {{ row.cells[0].textContent = i + 1; tbody.appendChild(row); }});

      document.getElementById('monthsCount').value = ordered.filter(r => r.dataset.down !== '1').length;
      if (ordered.length > 0) {{
        document.getElementById('endDate').value = ordered[ordered.length - 1].cells[3].textContent.replace(/\//g, '-');
      }}
    }}

    function addInstallmentRow(index, amount, payDate, dueDate, status, statusClass) {{
      const row = document.createElement('tr');
      row.innerHTML = `
        <td>${{index}}</td>
        <td>${{amount}}</td>
        <td>${{payDate}}</td>
        <td>${{dueDate}}</td>
        <td class='${{statusClass}}'>${{status}}</td>
      `;
      document.getElementById('installments').querySelector('tbody').appendChild(row);
    }}

    function formatDateForDisplay(date) {{
      if (!date) return '';
      
      if (typeof date === 'string' && date.match(/^\d{{4}}-\d{{2}}-\d{{2}}$/)) {{
          return date.replace(/-/g, '/');
      }}
      
      if (date instanceof Date) {{
          const year = date.getFullYear();
          const month = String(date.getMonth() + 1).padStart(2, '0');
          const day = String(date.getDate()).padStart(2, '0');
          return `${{year}}/${{month}}/${{day}}`;
      }}
      
      return '';
    }}

    function formatDateForInput(date) {{
      if (!(date instanceof Date)) return '';
      
      const year = date.getFullYear();
      const month = String(date.getMonth() + 1).padStart(2, '0');
      const day = String(date.getDate()).padStart(2, '0');
      return `${{year}}-${{month}}-${{day}}`;
    }}

    function validateAndSave(mode = 'save') {{
      // التحقق من الحقول المطلوبة
      if (!document.getElementById('customerName').value ||
          !document.getElementById('customerPhone').value ||
          !document.getElementById('distributionType').value) {{
        showToast('الرجاء إكمال جميع الحقول المطلوبة', 'error');
        return;
      }}

      // التحقق من صحة التواريخ الأساسية
      const purchaseDate = document.getElementById('purchaseDate').value;
      const dueDate = document.getElementById('dueDate').value;
      const endDate = document.getElementById('endDate').value;
      
      const datesValid = [purchaseDate, dueDate, endDate].every(d => !isNaN(new Date(d).getTime()));
      
      if (!datesValid) {{
        showToast('يوجد خطأ في تواريخ القسط', 'error');
        return;
      }}

      // التحقق من وجود أقساط
      if (document.getElementById('installments').querySelector('tbody').rows.length === 0) {{
        showToast('الرجاء حساب الأقساط أولاً', 'error');
        return;
      }}

      // التحقق من تطابق يوم الاستحقاق في جميع الأقساط
      const mainDueDate = new Date(dueDate);
      const dayOfMonth = mainDueDate.getDate();
      
      const rows = document.getElementById('installments').querySelectorAll('tbody tr');
      for (let row of rows) {{
        // فحص يوم الاستحقاق للأقساط المحسوبة الآن فقط، لا للمحفوظة
        if (paidSchedule || row.dataset.id) continue;
        const dueDateStr = row.cells[3].textContent;
        try {{
          const installmentDate = new Date(dueDateStr.replace(/\//g, '-'));
          
        const installmentDay = installmentDate.getDate();
const installmentMonth = installmentDate.getMonth();
const installmentYear = installmentDate.getFullYear();
const lastDayOfMonth = new Date(installmentYear, installmentMonth + 1, 0).getDate();

if (installmentDay !== dayOfMonth && installmentDay !== lastDayOfMonth) {{
    showToast('يوجد اختلاف في يوم الاستحقاق بين الأقساط. الرجاء إعادة حساب الأقساط.', 'error');
    return;
}}

        }} catch (e) {{
          showToast('خطأ في تنسيق تاريخ الاستحقاق للأقساط', 'error');
          return;
        }}
      }}

      // التحقق من أن تاريخ الانتهاء أكبر من أو يساوي تاريخ الاستحقاق
      const endDateObj = new Date(endDate);
      const dueDateObj = new Date(dueDate);
      if (endDateObj < dueDateObj) {{
        showToast('تاريخ الانتهاء يجب أن يكون بعد تاريخ الاستحقاق', 'error');
        return;
      }}

      // التحقق من أن المبلغ المتبقي صحيح
      const total = parseFloat(document.getElementById('totalAmount').value) || 0;
      const received = parseFloat(document.getElementById('receivedAmount').value) || 0;
      const remaining = parseFloat(document.getElementById('remainingAmount').value) || 0;
      
      if (Math.abs(total - received - remaining) > 0.01) {{
        showToast('يوجد تناقض في المبالغ المدخلة', 'error');
        return;
      }}

      // التحقق من نوع التوزيع والمبالغ المرتبطة به
      const distributionType = document.getElementById('distributionType').value;
      if (distributionType === 'free') {{
        const freeAmount = parseFloat(document.getElementById('freeAmount').value) || 0;
        if (freeAmount <= 0) {{
          showToast('يجب إدخال مبلغ صحيح للدفعة الواحدة', 'error');
          return;
        }}
      }} else {{
        const monthlyValue = parseFloat(document.getElementById('monthlyValue').value) || 0;
        const monthsCount = parseInt(document.getElementById('monthsCount').value) || 0;
        
        if (monthlyValue <= 0 || monthsCount <= 0) {{
          showToast('يجب إدخال قيم صحيحة للقسط وعدد الأشهر', 'error');
          return;
        }}
      }}

      // إذا اجتازت جميع التحققات، قم بحفظ البيانات
      saveData(mode);
    }}

    function showToast(message, type = 'success') {{
      const toast = document.createElement('div');
      toast.className = 'toast-message';
      toast.textContent = message;
      
      // إضافة أنماط حسب نوع الرسالة
      if (type === 'error') {{
        toast.style.backgroundColor = '#f44336';
      }} else if (type === 'warning') {{
        toast.style.backgroundColor = '#ff9800';
      }} else {{
        toast.style.backgroundColor = '#4CAF50';
      }}
      
      toast.style.position = 'fixed';
      toast.style.top = '20px';
      toast.style.left = '50%';
      toast.style.transform = 'translateX(-50%)';
      toast.style.padding = '15px 25px';
      toast.style.borderRadius = '5px';
      toast.style.zIndex = '1000';
      toast.style.boxShadow = '0 4px 8px rgba(0,0,0,0.1)';
      toast.style.fontWeight = 'bold';
      toast.style.fontSize = '16px';
      toast.style.textAlign = 'center';
      toast.style.minWidth = '300px';
      toast.style.animation = 'fadein 0.5s, fadeout 0.5s 2.5s';
      
      document.body.appendChild(toast);
      
      setTimeout(() => {{
        if (toast.parentNode) {{
          toast.remove();
        }}
      }}, 3000);
    }}

    // قفل الحفظ حتى يرد البرنامج، حتى لا ينحفظ نفس القسط مرتين وينخصم المخزن مرتين
    // (بعد الحفظ الناجح يعاد تحميل الصفحة فينفتح القفل)
    let isSaving = false;
    function setSaving(value) {{
      isSaving = value;
      document.querySelectorAll('.save-btn').forEach(b => b.disabled = value);
    }}
    window.chrome.webview.addEventListener('message', event => {{
      const msg = typeof event.data === 'string' ? JSON.parse(event.data) : event.data;
      if (msg.action === 'saveFailed') setSaving(false);
    }});

    function saveData(mode = 'save') {{
      if (isSaving) return;

      // المواد المحفوظة هي بالضبط الأسطر الظاهرة في قائمة البيع
      loanData.items = [...document.querySelectorAll('#saleItemsTable tbody tr')].map(row => ({{
          id: Number(row.dataset.id),
          name: row.cells[0].textContent,
          quantity: parseInt(row.cells[1].textContent),
          price: Number(row.dataset.price)
      }}));

      loanData.customer = {{
          name: document.getElementById('customerName').value,
          phone: document.getElementById('customerPhone').value,
          nationalId: document.getElementById('customerId').value,
          address: document.getElementById('customerAddress').value
      }};

      loanData.guarantor = {{
          name: document.getElementById('guarantorName').value,
          phone: document.getElementById('guarantorPhone').value,
          nationalId: document.getElementById('guarantorId').value,
          address: document.getElementById('guarantorAddress').value
      }};

      loanData.loan = {{
          purchaseDate: document.getElementById('purchaseDate').value,
          dueDate: document.getElementById('dueDate').value,
          endDate: document.getElementById('endDate').value,
          distributionType: document.getElementById('distributionType').value,
          monthlyValue: document.getElementById('monthlyValue').value,
          monthsCount: document.getElementById('monthsCount').value,
          freeAmount: document.getElementById('freeAmount').value,
          totalAmount: document.getElementById('totalAmount').value,
          receivedAmount: document.getElementById('receivedAmount').value,
          remainingAmount: document.getElementById('remainingAmount').value
      }};

      loanData.installments = [];
      const rows = document.getElementById('installments').querySelectorAll('tbody tr');
      rows.forEach(row => {{
          loanData.installments.push({{
              id: Number(row.dataset.id || 0),
              index: row.cells[0].textContent,
              amount: row.cells[1].textContent,
              payDate: row.cells[2].textContent,
              dueDate: row.cells[3].textContent,
              status: row.cells[4].textContent,
              statusClass: row.cells[4].className
          }});
      }});

      setSaving(true);
      try {{
    window.chrome.webview.postMessage({{
      action: mode === 'print' ? 'saveAndPrintLoan' : 'saveLoan',
      data: loanData
    }});
      }} catch (e) {{
          setSaving(false);
          showToast('حدث خطأ في إرسال البيانات: ' + e.message, 'error');
      }}
    }}

   function printData() {{
  // تأكيد صلاحية البيانات
  if (!document.getElementById('customerName').value ||
      !document.getElementById('customerPhone').value ||
      !document.getElementById('distributionType').value) {{
    showToast('الرجاء إكمال جميع الحقول المطلوبة', 'error');
    return;
  }}

  validateAndSave('print');
}}


    function clearForm() {{
      if (confirm('هل تريد مسح النموذج والبدء بفاتورة جديدة؟ الفاتورة المحفوظة لا تتغير.')) {{
        window.chrome.webview.postMessage({{ action: 'newForm' }});
      }}
    }}

    // تعيين تاريخ اليوم في حقول التواريخ
    document.addEventListener('DOMContentLoaded', function() {{
      const today = new Date();
      const formattedToday = formatDateForInput(today); // بتوقيت الجهاز
      document.getElementById('purchaseDate').value = formattedToday;
      document.getElementById('dueDate').value = formattedToday;

      const endDate = new Date();
      endDate.setMonth(endDate.getMonth() + 1);
      const formattedEnd = formatDateForInput(endDate);
      document.getElementById('endDate').value = formattedEnd;

      updateFields();
    }});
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
function updateFromTotalAmount() {{
  const total = parseFloat(document.getElementById('totalAmount').value) || 0;
  const received = parseFloat(document.getElementById('receivedAmount').value) || 0;
  const remaining = roundMoney(total - received);
  document.getElementById('remainingAmount').value = remaining;
  if (paidSchedule || remaining <= 0) return;

  // إذا اختار نوع التوزيع، نعيد الحساب حسب النوع
  const type = document.getElementById('distributionType').value;
  const monthsCount = parseInt(document.getElementById('monthsCount').value) || 0;
  const monthlyValue = parseFloat(document.getElementById('monthlyValue').value) || 0;

  if (type === 'monthly' && monthlyValue > 0) {{
    document.getElementById('monthsCount').value = Math.ceil(remaining / monthlyValue);
  }} else if (type === 'months' && monthsCount > 0) {{
    document.getElementById('monthlyValue').value = Math.ceil(remaining / monthsCount);
  }}
}}
 window.addEventListener('DOMContentLoaded', () => {{
        window.chrome.webview.postMessage({{ action: 'htmlLoaded' }});
    }});
function addLoadedSaleItem(id, name, qty, price, total) {{
  const tbody = document.getElementById('saleItemsTable').querySelector('tbody');
  const row = document.createElement('tr');
  row.dataset.id = id;
  row.dataset.price = price;
  row.innerHTML = `
    <td></td>
    <td>${{qty}}</td>
    <td>${{price.toLocaleString()}}</td>
    <td>${{total.toLocaleString()}}</td>
    <td><button class='btn btn-danger' onclick='removeFromSale(this)'>حذف</button></td>
  `;
  row.cells[0].textContent = name;
  tbody.appendChild(row);
}}

  </script>
</body>
</html>"
    End Function

    ''' <summary>
    ''' Renders one table row per stock item for the page's product table, plus a leading script
    ''' that carries the same rows as JSON. Double-clicking a row calls the page's addToSale with
    ''' the first cell's text as the name, the price as a JavaScript number literal, the numeric id
    ''' and the row itself. The stock-quantity class marks the cell that addToSale counts down and
    ''' removeFromSale counts back up. On a database error it shows a message and returns whatever
    ''' markup was built so far, possibly none.
    ''' </summary>
    Private Function GetProductsHtml() As String
        Dim sb As New StringBuilder()
        ' Holds anonymous objects with the raw reader values. JsonSerializer writes object-typed
        ' elements by their runtime properties: id, name, quantity and price.
        Dim originalItemsList As New List(Of Object)

        Using connection As New SqlConnection(connectionString)
            Try
                connection.Open()
                ' يُشمل المواد المباعة صفرًا في هذا القسط حتى يبقى السطر ظاهرًا في قائمة البيع
                Dim query As String = "SELECT id, materialName, quantity, salePrice FROM add_item
                             WHERE quantity > 0 OR id IN (SELECT ItemID FROM LoanItems WHERE LoanID = @loanId AND ItemID IS NOT NULL)
                             ORDER BY materialName"

                ' The OR branch keeps items whose stock is zero or less when this loan already
                ' holds them. An edited loan's sold-out lines therefore still have a stock row,
                ' found by data-id, that removeFromSale can return quantity to. With currentLoanId
                ' 0 the subquery matches nothing, and only items in stock are listed.
                Dim command As New SqlCommand(query, connection)
                ' currentLoanId is read at render time, so the reload after newForm, which zeroes
                ' it first, lists only items in stock.
                command.Parameters.AddWithValue("@loanId", currentLoanId)

                Dim reader As SqlDataReader = command.ExecuteReader()
                While reader.Read()
                    ' سنخزن البيانات الأصلية لكل منتج (بما في ذلك الكمية الأصلية)
                    ' تحويل الفاصلة إلى نقطة بصرف النظر عن إعداد الجهاز
                    Dim priceForJs As String = Convert.ToDecimal(reader("salePrice")).ToString(System.Globalization.CultureInfo.InvariantCulture)
                    ' priceForJs uses the invariant culture, so a price of 12.5 is written as 12.5
                    ' and not 12,5, which inside the call would become two arguments. The name is
                    ' not embedded in the handler source. The handler reads it from the first
                    ' cell's text, which the browser has already decoded from the HTML-encoded
                    ' name, so quotes in a name never reach the handler's code.
                    sb.AppendLine("<tr data-id='" & reader("id") & "' ondblclick='addToSale(this.cells[0].textContent, " & priceForJs & ", " & reader("id") & ", this)'>")
                    sb.AppendLine("<td>" & Net.WebUtility.HtmlEncode(reader("materialName").ToString()) & "</td>")
                    sb.AppendLine("<td class='stock-quantity'>" & reader("quantity") & "</td>")
                    ' The displayed price uses the reader value's own ToString, which follows the
                    ' machine culture. Only the invariant value passed to addToSale feeds the
                    ' totals.
                    sb.AppendLine("<td>" & reader("salePrice") & "</td>")
                    sb.AppendLine("</tr>")

                    ' تخزين البيانات الأصلية لاستخدامها لاحقاً في عودة الكمية
                    originalItemsList.Add(New With {
                        .id = reader("id"),
                        .name = reader("materialName"),
                        .quantity = reader("quantity"),
                        .price = reader("salePrice")
                    })
                End While

                ' إضافة البيانات الأصلية إلى بداية HTML ليتم حفظها في المتصفح
                If originalItemsList.Count > 0 Then
                    ' The script is inserted at position 0 after the loop, so it lands inside the
                    ' product tbody ahead of all rows. It is skipped when no rows were read.
                    sb.Insert(0, "<script>const originalItems = " & JsonSerializer.Serialize(originalItemsList) & ";</script>")
                End If

            Catch ex As Exception
                ' The error is caught inside the Using block, so the connection is still disposed
                ' and GetHtml receives partial markup instead of an exception.
                MessageBox.Show($"خطأ في تحميل المنتجات: {ex.Message}", "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Single dispatcher for everything the page posts. WebMessageAsJson gives the posted object as
    ''' JSON, so the action and the payload arrive as properties of the root element. A missing
    ''' action or a missing payload property throws in GetProperty, and the catch below reports it
    ''' instead of letting it escape the event.
    ''' </summary>
    Private Sub WebView21_WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs) Handles WebView21.WebMessageReceived
        Try
            ' معالجة الرسائل الواردة من واجهة HTML
            Dim message = JsonDocument.Parse(e.WebMessageAsJson).RootElement
            Dim action = message.GetProperty("action").GetString()

            ' Actions not listed here fall through with no effect.
            Select Case action
                Case "saveLoan"
                    ' The page sends saveLoan from saveData once validateAndSave passes. Before
                    ' posting, the page disables its save buttons, and it re-enables them only on
                    ' a saveFailed reply or a reload. validateAndSave checks due days only on
                    ' freshly calculated rows: it skips rows with a data-id, and it skips every
                    ' row once paidSchedule is set.
                    SaveLoanData(message.GetProperty("data"))
                Case "saveAndPrintLoan"
                    ' This is the same save with printAfter set. The page sends it from printData
                    ' through validateAndSave('print').
                    SaveLoanData(message.GetProperty("data"), True)
                Case "newForm"
                    ' بدء فاتورة جديدة
                    currentLoanId = 0
                    ' The id must be zeroed before the reload. GetProductsHtml filters by
                    ' currentLoanId, and the htmlLoaded reply loads a loan only when the id is
                    ' positive, so the rebuilt page is a blank new sale. The stored loan is not
                    ' touched.
                    RefreshProducts()
                Case "productSold"
                    ' معالجة بيع منتج (سيتم استدعاؤها عندما يتم بيع منتج)
                    Dim productId = message.GetProperty("productId").GetInt32()
                    Dim quantity = message.GetProperty("quantity").GetInt32()
                    UpdateProductQuantity(productId, quantity)
                Case "htmlLoaded"
                    ' The page sends htmlLoaded on every load, including the reload after a
                    ' successful save. An edited loan is therefore re-read from the database each
                    ' time the page is rebuilt.
                    If currentLoanId > 0 Then LoadLoanData(currentLoanId)
            End Select
        Catch ex As Exception
            MessageBox.Show($"خطأ في معالجة الرسالة: {ex.Message}", "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the entire page, not just the products table. Typed-in values, the sale list, the
    ''' page's isSaving lock and paidSchedule are all discarded and start fresh.
    ''' </summary>
    Private Sub RefreshProducts()
        WebView21.NavigateToString(GetHtml())
    End Sub

    ''' <summary>
    ''' Runs PersistLoan, then reports the outcome. Only a failure to store triggers
    ''' NotifySaveFailed and leaves the page as it is for correction. Because the transaction was
    ''' not committed, nothing is half-written. After a commit, a failing print report only produces
    ''' a warning, which asks the user not to save again. The flow then continues to the success
    ''' message and the reload.
    ''' </summary>
    Private Sub SaveLoanData(data As JsonElement, Optional printAfter As Boolean = False)
        Dim newLoanId As Integer
        Try
            ' currentLoanId is passed as the edit target and is not set to newLoanId. After a new
            ' loan is saved, the reloaded page is blank again; after an edit, it reloads with the
            ' stored values.
            newLoanId = PersistLoan(currentLoanId, data)
        Catch ex As Exception
            ' Sent whenever PersistLoan throws. This includes the validation exceptions from
            ' CheckFullSchedule, ReplaceOpenInstallments and DeductLoanStock, whose text the next
            ' message box shows.
            NotifySaveFailed()
            MessageBox.Show($"خطأ أثناء حفظ البيانات: {ex.Message}", "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' الحفظ تم بنجاح، فلو فشل ما بعده لا ينبغي الإيحاء بفشل الحفظ
        If printAfter Then
            Try
                ' Opens the report on the id PersistLoan returned, which for a new loan is the
                ' identity just inserted.
                ShowPrintLoanReport(newLoanId)
            Catch ex As Exception
                MessageBox.Show("⚠️ تم حفظ القسط لكن فشلت الطباعة: " & ex.Message & vbCrLf &
                                "لا تعد حفظه.", "تنبيه",
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End If

        MessageBox.Show($"تم حفظ بيانات القسط بنجاح", "نجاح", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ClearFormAndRefresh()
    End Sub

    ' إعلام الواجهة أن الحفظ فشل لتفتح قفلها
    Private Sub NotifySaveFailed()
        ' Posted as a string, so the page's message listener JSON-parses it before reading action.
        ' The listener acts on saveFailed only.
        WebView21.CoreWebView2.PostWebMessageAsString(JsonSerializer.Serialize(New With {.action = "saveFailed"}))
    End Sub

    ' حفظ القسط بالكامل داخل معاملة واحدة؛ أي خطأ يتراجع كل شيء
    ' دون المساس بالأقساط المدفوعة (تبقى مع دفعاتها وتواريخها, والمبلغ الباقي يوزع عليها)
    Private Function PersistLoan(editingLoanId As Integer, data As JsonElement) As Integer
        ' The caller's loan id picks the branch: zero inserts a loan, and a positive id updates
        ' that loan and returns the same id. Every field is read through the GetSafe helpers.
        ' These swallow their own errors and turn missing or unparsable values into an empty
        ' string, zero or today's date, so content checks fall to the page and to the schedule
        ' checks below. A JSON null payload is rejected up front.
        If data.ValueKind = JsonValueKind.Null OrElse data.ValueKind = JsonValueKind.Undefined Then
            Throw New Exception("لا توجد بيانات للحفظ")
        End If

        ' استخراج بيانات الزبون
        Dim customerName As String = GetSafeString(data, "customer", "name")
        Dim customerPhone As String = GetSafeString(data, "customer", "phone")
        Dim customerNationalId As String = GetSafeString(data, "customer", "nationalId")
        Dim customerAddress As String = GetSafeString(data, "customer", "address")

        ' استخراج بيانات الكفيل
        Dim guarantorName As String = GetSafeString(data, "guarantor", "name")
        Dim guarantorPhone As String = GetSafeString(data, "guarantor", "phone")
        Dim guarantorNationalId As String = GetSafeString(data, "guarantor", "nationalId")
        Dim guarantorAddress As String = GetSafeString(data, "guarantor", "address")

        ' استخراج بيانات القسط
        Dim purchaseDate As DateTime = GetSafeDate(data, "loan", "purchaseDate")
        Dim dueDate As DateTime = GetSafeDate(data, "loan", "dueDate")
        Dim endDate As DateTime = GetSafeDate(data, "loan", "endDate")
        Dim distributionType As String = GetSafeString(data, "loan", "distributionType")
        ' Amounts arrive as the page's input strings, because saveData sends each field's value,
        ' so GetSafeDecimal's string branch is the one used. An empty input becomes 0, which
        ' UpdateLoan and SaveLoan then store as NULL for the monthly, months and free columns.
        Dim totalAmount As Decimal = GetSafeDecimal(data, "loan", "totalAmount")
        Dim receivedAmount As Decimal = GetSafeDecimal(data, "loan", "receivedAmount")
        Dim remainingAmount As Decimal = GetSafeDecimal(data, "loan", "remainingAmount")
        Dim monthlyValue As Decimal = GetSafeDecimal(data, "loan", "monthlyValue")
        ' An empty months field, or text that is not a whole number, gives 0 here.
        Dim monthsCount As Integer = GetSafeInteger(data, "loan", "monthsCount")
        Dim freeAmount As Decimal = GetSafeDecimal(data, "loan", "freeAmount")

        Dim savedLoanId As Integer
        ' One connection and one transaction carry every write, and Commit is the last step. If an
        ' exception leaves these blocks early, the uncommitted SqlTransaction is disposed and
        ' rolled back, stock changes included.
        Using connection As New SqlConnection(connectionString)
            connection.Open()
            Using transaction As SqlTransaction = connection.BeginTransaction()
                ' Customer and guarantor are written first because the loan row stores their ids.
                ' SavePerson finds the person through the loan row, so a new loan, which has no
                ' row yet, gets new customer and guarantor records.
                Dim customerId As Integer = SavePerson(connection, transaction, "Customers", "CustomerID",
                    editingLoanId, customerName, customerPhone, customerNationalId, customerAddress)
                Dim guarantorId As Integer = SavePerson(connection, transaction, "Guarantors", "GuarantorID",
                    editingLoanId, guarantorName, guarantorPhone, guarantorNationalId, guarantorAddress)

                ' أقساط ومواد الفاتورة القديمة، لاحتياط مخزون المواد المحذوفة
                Dim oldQty As New Dictionary(Of Integer, Decimal)
                Dim keptCosts As New Dictionary(Of Integer, Object)
                ' schedule is the page's instalment table as sent: one element per row, with the
                ' amount as text and a yyyy/MM/dd due date. Each element also carries the database
                ' id for rows loaded from a stored loan, and 0 for freshly calculated rows.
                Dim schedule As JsonElement = data.GetProperty("installments")

                If editingLoanId > 0 Then
                    savedLoanId = editingLoanId
                    Dim oldTotal As Decimal
                    Dim oldReceived As Decimal
                    ' Locks the loan row until the transaction ends and fails if the loan has been
                    ' deleted. The old total and old received amount decide below whether the
                    ' schedule must be rewritten.
                    ReadLoanAmounts(connection, transaction, savedLoanId, oldTotal, oldReceived)
                    Dim existingRows As List(Of InstallmentInfo) = ReadInstallments(connection, transaction, savedLoanId)
                    ' Only payments beyond a standalone down payment switch on the protected path.
                    Dim hasPayments As Boolean = HasRecordedPayments(existingRows)
                    If hasPayments Then
                        ' With payments present, the received amount and the balance are derived
                        ' from the stored value. Whatever the page sent for received is ignored;
                        ' its field is read-only in that state. Example: stored received 250 and a
                        ' new total of 1200 store a remaining amount of 950.
                        receivedAmount = oldReceived ' المبلغ الواصل يتغير من مكانه فقط
                        remainingAmount = totalAmount - oldReceived
                    End If
                    UpdateLoan(connection, transaction, savedLoanId, customerId, guarantorId, purchaseDate,
                               dueDate, endDate, distributionType, monthlyValue, monthsCount, freeAmount,
                               totalAmount, receivedAmount, remainingAmount)
                    ' Every existing line item is returned to stock and deleted. SaveLoanItems and
                    ' DeductLoanStock then rebuild the lines from the submitted list. The returned
                    ' map lets the re-deduction accept quantities up to what the loan held before.
                    oldQty = ReturnLoanItemsToStock(connection, transaction, savedLoanId, keptCosts)
                    ' المواد ترجع إلى المخزن ثم تخصم من جديد كما هي بالضبط
                    If totalAmount <> oldTotal OrElse receivedAmount <> oldReceived OrElse
                       Not IsSameSchedule(existingRows, schedule) Then
                        ' The schedule is rewritten only when the total, the received amount, the
                        ' row count, or a stored row's id, amount or due date differs from what
                        ' was sent. Editing only people, the purchase date or the items leaves the
                        ' instalment rows, and any PaymentHistory entries pointing at them, in
                        ' place.
                        If hasPayments Then
                            ' يبقى المدفوع كما هو، ويلغى غير المدفوع
                            ' ويوزع المتبقي: القسط المدفوع لا يتغير، ولكن المتبقي يوزع على باقي الأشهر
                            ReplaceOpenInstallments(connection, transaction, savedLoanId, existingRows, schedule, totalAmount)
                        Else
                            ' Without payments, the page must have sent a complete fresh schedule.
                            ' That schedule is checked, every old row is deleted, and the sent
                            ' rows are inserted with new ids.
                            CheckFullSchedule(schedule, totalAmount, receivedAmount)
                            DeleteOldInstallments(connection, transaction, savedLoanId)
                            SaveInstallments(connection, transaction, savedLoanId, schedule.EnumerateArray())
                        End If
                    End If
                Else
                    ' A new loan must also carry a complete schedule. The check runs before the
                    ' loan row exists, while the customer and guarantor inserts are already
                    ' pending; a failure here rolls them back too.
                    CheckFullSchedule(schedule, totalAmount, receivedAmount)
                    ' Returns the new identity, which every following insert needs.
                    savedLoanId = SaveLoan(connection, transaction, customerId, guarantorId, purchaseDate,
                                           dueDate, endDate, distributionType, monthlyValue, monthsCount,
                                           freeAmount, totalAmount, receivedAmount, remainingAmount)
                    SaveInstallments(connection, transaction, savedLoanId, schedule.EnumerateArray())
                End If
                ' Line items are inserted before stock is deducted. Both read the same items
                ' array, so a shortage thrown by DeductLoanStock also undoes the line inserts.
                SaveLoanItems(connection, transaction, savedLoanId, data.GetProperty("items"), keptCosts)
                DeductLoanStock(connection, transaction, data.GetProperty("items"), oldQty)
                ' Reached only when every step above succeeded.
                transaction.Commit()
            End Using
        End Using
        Return savedLoanId
    End Function

    ' تحديث سجل القسط نفسه
    Private Sub UpdateLoan(connection As SqlConnection, transaction As SqlTransaction,
                           loanId As Integer, customerId As Integer, guarantorId As Integer,
                           purchaseDate As DateTime, dueDate As DateTime, endDate As DateTime,
                           distributionType As String, monthlyValue As Decimal, monthsCount As Integer,
                           freeAmount As Decimal, totalAmount As Decimal, receivedAmount As Decimal,
                           remainingAmount As Decimal)
        ' Overwrites every column of the loan row, including the customer and guarantor ids, which
        ' change when SavePerson has inserted new records.
        Dim query As String = "UPDATE Loans SET CustomerID = @CustomerID, GuarantorID = @GuarantorID,
                 PurchaseDate = @PurchaseDate, DueDate = @DueDate, EndDate = @EndDate,
                 DistributionType = @DistributionType, MonthlyValue = @MonthlyValue,
                 MonthsCount = @MonthsCount, FreeAmount = @FreeAmount,
                 TotalAmount = @TotalAmount, ReceivedAmount = @ReceivedAmount,
                 RemainingAmount = @RemainingAmount WHERE LoanID = @LoanID"
        Dim command As New SqlCommand(query, connection, transaction)
        command.Parameters.AddWithValue("@LoanID", loanId)
        command.Parameters.AddWithValue("@CustomerID", customerId)
        command.Parameters.AddWithValue("@GuarantorID", guarantorId)
        command.Parameters.AddWithValue("@PurchaseDate", purchaseDate)
        command.Parameters.AddWithValue("@DueDate", dueDate)
        command.Parameters.AddWithValue("@EndDate", endDate)
        command.Parameters.AddWithValue("@DistributionType", distributionType)
        ' A zero from GetSafeDecimal, which means an empty or unparsable input, is stored as NULL.
        ' The plan columns not in use therefore hold NULL rather than 0, and LoadLoanData turns a
        ' NULL monthly value back into an empty field.
        command.Parameters.AddWithValue("@MonthlyValue", If(monthlyValue = 0, DBNull.Value, CObj(monthlyValue)))
        command.Parameters.AddWithValue("@MonthsCount", If(monthsCount = 0, DBNull.Value, CObj(monthsCount)))
        command.Parameters.AddWithValue("@FreeAmount", If(freeAmount = 0, DBNull.Value, CObj(freeAmount)))
        command.Parameters.AddWithValue("@TotalAmount", totalAmount)
        command.Parameters.AddWithValue("@ReceivedAmount", receivedAmount)
        command.Parameters.AddWithValue("@RemainingAmount", remainingAmount)
        command.ExecuteNonQuery()
    End Sub

    ' إرجاع كميات مواد الفاتورة القديمة إلى المخزن، وحذف بنودها، وإرجاع خارطة الكميات القديمة
    Private Function ReturnLoanItemsToStock(connection As SqlConnection, transaction As SqlTransaction, loanId As Integer, keptCosts As Dictionary(Of Integer, Object)) As Dictionary(Of Integer, Decimal)
        ' Groups the old lines by item, so duplicate lines for one item add up, and MAX picks one
        ' purchase price per item when lines differ. Free-text lines without an item id are left
        ' out of both maps but are still deleted below. Example: two lines of item 7 with
        ' quantities 2 and 3 give oldQty(7) = 5, and 5 is added back to that item's stock.
        Dim oldQty As New Dictionary(Of Integer, Decimal)
        Using readCommand As New SqlCommand("
        SELECT ItemID, SUM(Quantity) AS Quantity, MAX(PurchasePrice) AS PurchasePrice
        FROM LoanItems
        WHERE LoanID = @LoanID AND ItemID IS NOT NULL
        GROUP BY ItemID", connection, transaction)
            readCommand.Parameters.AddWithValue("@LoanID", loanId)
            Using reader As SqlDataReader = readCommand.ExecuteReader()
                While reader.Read()
                    ' The reader is fully consumed and closed before the updates run; this
                    ' connection has one active reader at a time.
                    oldQty(Convert.ToInt32(reader("ItemID"))) = Convert.ToDecimal(reader("Quantity"))
                    ' التكلفة المثبتة عند البيع تُحفظ للسطر نفسه
                    ' حتى لا يغيرها تغيير متأخر لسعر الشراء
                    keptCosts(Convert.ToInt32(reader("ItemID"))) = reader("PurchasePrice")
                End While
            End Using
        End Using

        ' Each returned quantity is added onto the current stock, so changes made elsewhere since
        ' the sale are preserved.
        For Each entry As KeyValuePair(Of Integer, Decimal) In oldQty
            Using updateCommand As New SqlCommand("UPDATE add_item SET quantity = quantity + @quantity WHERE id = @itemId", connection, transaction)
                updateCommand.Parameters.AddWithValue("@quantity", entry.Value)
                updateCommand.Parameters.AddWithValue("@itemId", entry.Key)
                updateCommand.ExecuteNonQuery()
            End Using
        Next

        ' All of the loan's lines are deleted, free-text ones included, because SaveLoanItems
        ' re-inserts the full submitted list.
        Using deleteCommand As New SqlCommand("DELETE FROM LoanItems WHERE LoanID = @LoanID", connection, transaction)
            deleteCommand.Parameters.AddWithValue("@LoanID", loanId)
            deleteCommand.ExecuteNonQuery()
        End Using
        Return oldQty
    End Function

    ' قراءة الإجمالي والمبلغ الواصل الحاليين، قفل السطر أثناء التعديل
    Private Sub ReadLoanAmounts(connection As SqlConnection, transaction As SqlTransaction, loanId As Integer,
                                ByRef totalAmount As Decimal, ByRef receivedAmount As Decimal)
        ' UPDLOCK holds an update lock on the loan row until the transaction ends. A second save
        ' of the same loan reaching this statement waits here instead of interleaving its reads
        ' and writes.
        Using command As New SqlCommand("SELECT TotalAmount, ReceivedAmount FROM Loans WITH (UPDLOCK) WHERE LoanID = @LoanID", connection, transaction)
            command.Parameters.AddWithValue("@LoanID", loanId)
            Using reader As SqlDataReader = command.ExecuteReader()
                ' A missing row is treated as an error rather than as zero amounts; the outer
                ' transaction rolls back.
                If Not reader.Read() Then
                    Throw New InvalidOperationException("فاتورة القسط غير موجودة، ربما حذفت.")
                End If
                totalAmount = Convert.ToDecimal(reader("TotalAmount"))
                receivedAmount = Convert.ToDecimal(reader("ReceivedAmount"))
            End Using
        End Using
    End Sub

    ' صفوف الأقساط الحالية مع المدفوع وحالة قيود السداد لكل منها
    ' القسط المقدم هو أول قسط مسدد دون قيود: يدفع عند الشراء كأنه وصل بيم صح
    ' لذلك يبقى هو + المواصل الذي طرأ لاحقاً بشاشة التسديد هي المبلغ الواصل الثابت للفاتورة
    Private Function ReadInstallments(connection As SqlConnection, transaction As SqlTransaction, loanId As Integer) As List(Of InstallmentInfo)
        ' Returns the loan's rows ordered by InstallmentID, so the row with the lowest id is the
        ' one IsDownPayment examines. HasHistory is set when any PaymentHistory row refers to the
        ' instalment. UPDLOCK keeps these rows fixed while PersistLoan decides which of them to
        ' keep. LoadLoanData calls this without a transaction, and there the lock lasts only for
        ' the statement.
        Dim rows As New List(Of InstallmentInfo)()
        Using command As New SqlCommand("
        SELECT i.InstallmentID, i.Amount, ISNULL(i.PaidAmount, 0) AS PaidAmount, i.Status, i.PayDate, i.DueDate,
               CASE WHEN EXISTS (SELECT 1 FROM PaymentHistory p WHERE p.InstallmentID = i.InstallmentID) THEN 1 ELSE 0 END AS HasHistory
        FROM Installments i WITH (UPDLOCK)
        WHERE i.LoanID = @LoanID
        ORDER BY i.InstallmentID", connection, transaction)
            command.Parameters.AddWithValue("@LoanID", loanId)
            Using reader As SqlDataReader = command.ExecuteReader()
                While reader.Read()
                    rows.Add(New InstallmentInfo() With {
                    .Id = Convert.ToInt32(reader("InstallmentID")),
                    .Amount = Convert.ToDecimal(reader("Amount")),
                    .PaidAmount = Convert.ToDecimal(reader("PaidAmount")),
                    .Status = reader("Status").ToString(),
                    .PayDate = If(Not IsDBNull(reader("PayDate")), CType(Convert.ToDateTime(reader("PayDate")), DateTime?), Nothing),
                    .DueDate = If(Not IsDBNull(reader("DueDate")), CType(Convert.ToDateTime(reader("DueDate")), DateTime?), Nothing),
                    .HasHistory = Convert.ToInt32(reader("HasHistory")) = 1
                })
                End While
            End Using
        End Using
        Return rows
    End Function

    ' هل على القسط سداد مسجل (ما عدا القسط المقدم الثابت) يمنع العبث بالمواعيد أو المبلغ
    Private Function HasRecordedPayments(rows As List(Of InstallmentInfo)) As Boolean
        ' Skips the first row only when it is the down payment, then asks whether any remaining
        ' row counts as paid. A fresh loan saved with a received amount has a paid first row with
        ' equal pay and due dates and no history, so it returns False and the schedule can still
        ' be recalculated freely. The first payment on any later row makes it True. An empty list
        ' gives False.
        Return rows.Skip(If(IsDownPayment(rows.FirstOrDefault()), 1, 0)).Any(Function(i) i.IsPaid)
    End Function

    ' القسط المقدم: أول قسط نشأ مدفوعاً عند الشراء تحديداً، بلا تغيير مرحلي بعد ذلك
    Private Function IsDownPayment(first As InstallmentInfo) As Boolean
        ' Matches exactly what SaveInstallments writes for a paid row: PayDate equal to DueDate
        ' and the paid status, provided no PaymentHistory was added later. Nothing, meaning an
        ' empty schedule, returns False. A first row with any history no longer counts as the down
        ' payment.
        Return first IsNot Nothing AndAlso Not first.HasHistory AndAlso
               first.Status = "مدفوع" AndAlso Nullable.Equals(first.PayDate, first.DueDate)
    End Function

    ''' <summary>
    ''' Produces the same yyyy/MM/dd text the page writes. The invariant culture keeps Gregorian
    ''' digits even on a machine set to another calendar. IsSameSchedule compares submitted due
    ''' dates directly against this string.
    ''' </summary>
    Private Function FormatScheduleDate(value As DateTime?) As String
        If Not value.HasValue Then Return ""
        Return value.Value.ToString("yyyy/MM/dd", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function SubmittedId(installment As JsonElement) As Integer
        Dim idElement As JsonElement = Nothing
        ' The page sends 0 for calculated rows and the stored id for loaded ones. A missing or
        ' non-numeric id also gives 0, which matches no stored row.
        If installment.TryGetProperty("id", idElement) AndAlso idElement.ValueKind = JsonValueKind.Number Then
            Return idElement.GetInt32()
        End If
        Return 0
    End Function

    Private Function SubmittedAmount(installment As JsonElement) As Decimal
        ' Amounts are the toFixed(2) text of a table cell, such as 225.00, so they are parsed with
        ' the invariant dot. Text that is not a number throws and rolls back the save.
        Return Decimal.Parse(installment.GetProperty("amount").GetString(), System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ' جدول الأقساط الحالي لم يتغير فعلاً: الإجمالي والواصل وعدد الأقساط وكل أسطر القسط المدفوع
    Private Function IsSameSchedule(existing As List(Of InstallmentInfo), schedule As JsonElement) As Boolean
        ' True only when the counts match and every stored row has a submitted row with the same
        ' id, amount and due-date text. Rows recalculated by distributeLoan carry id 0, so any
        ' recalculation gives False. Saving a reloaded, untouched table gives True. Status is not
        ' compared. Example: stored ids 10, 11 and 12 sent back with the same amounts and dates
        ' give True.
        Dim rows As List(Of JsonElement) = schedule.EnumerateArray().ToList()
        Return rows.Count = existing.Count AndAlso existing.All(
            Function(old) rows.Any(
                Function(r) SubmittedId(r) = old.Id AndAlso SubmittedAmount(r) = old.Amount AndAlso
                    r.GetProperty("dueDate").GetString() = FormatScheduleDate(old.DueDate)))
    End Function

    ' فاتورة جديدة تُحفظ بأقساطها كاملة ولا يُقبل فيها نقص أو إضافة عشوائية
    Private Sub CheckFullSchedule(schedule As JsonElement, totalAmount As Decimal, receivedAmount As Decimal)
        ' Compares all submitted amounts with the total, and the rows with the paid status with
        ' the received amount, each within 0.01. Example: distributeLoan in months mode with total
        ' 1000, received 100 and 4 months sends a paid 100.00 and four unpaid 225.00 rows, so both
        ' sums match. Changing the total after calculating, without calculating again, fails here.
        ' With nothing received, no paid row exists, and the paid sum of 0 matches.
        Dim rows As List(Of JsonElement) = schedule.EnumerateArray().ToList()
        ' Rounding example from the page's months mode: 10 left over 12 months gives ceil(0.83) =
        ' 1, but 1 × 11 already reaches 10. The page therefore floors to 0.83, and the last row
        ' takes 10 − 0.83 × 11 = 0.87, so the sum stays exact. The 1e-9 subtracted before each
        ' ceil keeps a quotient that floating point leaves a hair above a whole number from
        ' gaining an extra month.
        Dim submittedTotal As Decimal = rows.Sum(Function(r) SubmittedAmount(r))
        Dim submittedReceived As Decimal = rows.Where(Function(r) r.GetProperty("status").GetString() = "مدفوع").Sum(Function(r) SubmittedAmount(r))
        If Math.Abs(submittedTotal - totalAmount) > 0.01D OrElse Math.Abs(submittedReceived - receivedAmount) > 0.01D Then
            Throw New InvalidOperationException("الأقساط لا تطابق الإجمالي أو المبلغ الواصل. اضغط (حساب الأقساط) ثم احفظ.")
        End If
    End Sub

    ' تعديل فاتورة عليها أقساط مدفوعة: تبقى المدفوعة كما هي، وتلغى غير المدفوعة
    ' والأقساط المحسوبة من جديد تحل محلها وتوزع المتبقي على الأشهر
    Private Sub ReplaceOpenInstallments(connection As SqlConnection, transaction As SqlTransaction,
                                        loanId As Integer, existing As List(Of InstallmentInfo),
                                        schedule As JsonElement, totalAmount As Decimal)
        ' Every stored row that IsPaid accepts, the down payment included, is kept as is, with its
        ' id and amount taken from the database. Every other submitted row must be unpaid with a
        ' positive amount, and together they must equal the total minus the kept sum, within 0.01.
        ' Example: kept 100 and 225 and a new total of 1000 require 675, which distributeRemaining
        ' with a monthly value of 225 splits as 225, 225, 225.
        Dim keptIds As HashSet(Of Integer) = New HashSet(Of Integer)(
            existing.Where(Function(i) i.IsPaid).Select(Function(i) i.Id))
        Dim keptTotal As Decimal = existing.Where(Function(i) i.IsPaid).Sum(Function(i) i.Amount)
        ' Submitted rows whose id belongs to a kept row are dropped, so the page cannot change a
        ' paid row's amount or date. Everything else is treated as new.
        Dim newRows As List(Of JsonElement) = schedule.EnumerateArray().
            Where(Function(r) Not keptIds.Contains(SubmittedId(r))).ToList()
        ' A total equal to the kept sum passes this check. In that case no new rows may be sent,
        ' because every new row must be positive and the rows must sum to zero.
        If totalAmount < keptTotal Then
            Throw New InvalidOperationException($"الإجمالي الجديد ({totalAmount:0.##}) أقل من مبالغ الأقساط المدفوعة ({keptTotal:0.##})، لا يمكن الحفظ.")
        End If
        If newRows.Any(Function(r) r.GetProperty("status").GetString() <> "غير مدفوع" OrElse SubmittedAmount(r) <= 0) OrElse
           Math.Abs(newRows.Sum(Function(r) SubmittedAmount(r)) - (totalAmount - keptTotal)) > 0.01D Then
            Throw New InvalidOperationException("هذا القسط عليه دفعات والأقساط لا تطابق المبلغ الباقي. أعد فتح الفاتورة ثم اضغط (حساب الأقساط) واحفظ.")
        End If

        ' Only stored rows that IsPaid rejects are deleted. Any PaymentHistory makes a row count
        ' as paid, so no row with history is deleted here.
        For Each old As InstallmentInfo In existing.Where(Function(i) Not i.IsPaid)
            Using deleteCommand As New SqlCommand("DELETE FROM Installments WHERE InstallmentID = @id", connection, transaction)
                deleteCommand.Parameters.AddWithValue("@id", old.Id)
                deleteCommand.ExecuteNonQuery()
            End Using
        Next
        ' The new rows get fresh ids. SaveInstallments stores them as unpaid, with no pay date and
        ' zero paid.
        SaveInstallments(connection, transaction, loanId, newRows)
    End Sub

    ' حذف جميع أقساط الفاتورة
    Private Sub DeleteOldInstallments(connection As SqlConnection, transaction As SqlTransaction, loanId As Integer)
        ' Reached only when HasRecordedPayments is False, so none of the deleted rows has
        ' PaymentHistory entries.
        Dim command As New SqlCommand("DELETE FROM Installments WHERE LoanID = @LoanID", connection, transaction)
        command.Parameters.AddWithValue("@LoanID", loanId)
        command.ExecuteNonQuery()
    End Sub

    ' فتح شاشة طباعة القسط بعد التوفيق
    Private Sub ShowPrintLoanReport(loanId As Integer)
        ' Shown modeless and given only the loan id, after the transaction has been committed.
        Dim reportForm As New frmPrintLoanReport(loanId)
        reportForm.Show()
    End Sub

    ' خصم كميات المواد المباعة من المخزن، مع فحص أن الكمية تكفي
    ' الكمية القديمة الراجعة في نفس العملية تُضاف مؤقتاً فلا تمنع إعادة الكمية السابقة أو زيادة تقل عنها
    Private Sub DeductLoanStock(connection As SqlConnection, transaction As SqlTransaction,
                                items As JsonElement, previousQty As Dictionary(Of Integer, Decimal))
        ' Sums the quantities per item id across duplicate lines and ignores free-text lines,
        ' whose ids are 0 or -1. The UPDATE deducts only when stock covers the request, or when
        ' the request does not exceed what this loan held before the edit. That earlier quantity
        ' was just added back. Example: the item held 3, stock after the return is 3, and the user
        ' now asks for 4; both tests fail, so it throws showing 3 available. Asking for 3 again
        ' always passes.
        For Each group In items.EnumerateArray().Where(Function(i) i.GetProperty("id").GetInt32() > 0).GroupBy(Function(i) i.GetProperty("id").GetInt32())
            Dim itemId As Integer = group.Key
            ' quantity is a JSON number because saveData builds it with parseInt.
            Dim totalQty As Decimal = group.Sum(Function(i) i.GetProperty("quantity").GetDecimal())
            Dim already As Decimal = 0
            previousQty.TryGetValue(itemId, already)
            Using updateCommand As New SqlCommand("UPDATE add_item SET quantity = quantity - @qty WHERE id = @id AND (quantity >= @qty OR @qty <= @already)", connection, transaction)
                updateCommand.Parameters.AddWithValue("@qty", totalQty)
                updateCommand.Parameters.AddWithValue("@id", itemId)
                updateCommand.Parameters.AddWithValue("@already", already)
                ' Zero affected rows means either a shortage or an unknown id. An unknown id makes
                ' ExecuteScalar return Nothing, which reports 0 available. The throw also undoes
                ' deductions made earlier in this loop.
                If updateCommand.ExecuteNonQuery() = 0 Then
                    Using stockCommand As New SqlCommand("SELECT quantity FROM add_item WHERE id = @id", connection, transaction)
                        stockCommand.Parameters.AddWithValue("@id", itemId)
                        Dim stock As Decimal = Convert.ToDecimal(stockCommand.ExecuteScalar())
                        Dim itemName As String = group.First().GetProperty("name").GetString()
                        Throw New InvalidOperationException(
                            $"الكمية في المخزن لا تكفي للمادة ({itemName}). المتوفر: {stock:0.##}، المطلوب: {totalQty:0.##}")
                    End Using
                End If
            End Using
        Next
    End Sub

    ' حفظ بنود المواد — المواد اليدوية (بلا رقم) تسجل بدون ربط بالمخزن
    ' المواد المعادة إلى المخزن تحتفظ بتكلفة البيع المثبتة لها
    Private Sub SaveLoanItems(connection As SqlConnection, transaction As SqlTransaction,
                              loanId As Integer, items As JsonElement, keptCosts As Dictionary(Of Integer, Object))
        ' Inserts one row per submitted line, in page order, without merging duplicates. A
        ' positive id links the line to stock. The -1 that LoadLoanData gives free-text lines, and
        ' any other non-positive id, is stored as a NULL ItemID. The PurchasePrice value comes
        ' from frmSaleEntry.LineCostSql, with parameters added by
        ' frmSaleEntry.AddLineCostParameters from the item id and keptCosts, the map
        ' ReturnLoanItemsToStock filled from the old lines.
        For Each itemElement As JsonElement In items.EnumerateArray()
            Dim itemId As Integer = itemElement.GetProperty("id").GetInt32()
            Using lineCommand As New SqlCommand("INSERT INTO LoanItems (LoanID, ItemID, MaterialName, Quantity, UnitPrice, PurchasePrice)
        VALUES (@LoanID, @ItemID, @MaterialName, @Quantity, @UnitPrice, " & frmSaleEntry.LineCostSql & ")", connection, transaction)
                lineCommand.Parameters.AddWithValue("@LoanID", loanId)
                lineCommand.Parameters.AddWithValue("@ItemID", If(itemId > 0, CObj(itemId), DBNull.Value))
                lineCommand.Parameters.AddWithValue("@MaterialName", itemElement.GetProperty("name").GetString())
                ' Quantity and price arrive as JSON numbers from parseInt and Number in saveData.
                ' GetDecimal throws on anything else, which rolls back the save.
                lineCommand.Parameters.AddWithValue("@Quantity", itemElement.GetProperty("quantity").GetDecimal())
                lineCommand.Parameters.AddWithValue("@UnitPrice", itemElement.GetProperty("price").GetDecimal())
                frmSaleEntry.AddLineCostParameters(lineCommand, itemId, keptCosts)

                lineCommand.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ' تحديث سجل موجود بنفس السجل تحافظ على معرفه، بدون حذف البيانات التاريخية
    ' الزبون المشترك مع فاتورة محفوظة أخرى لا يمس
    Private Function SavePerson(connection As SqlConnection, transaction As SqlTransaction, table As String,
                                idColumn As String, editingLoanId As Integer, name As String, phone As String,
                                nationalId As String, address As String) As Integer
        ' Reads the person id stored on the loan being edited and updates that record only when no
        ' other loan points to it. Otherwise the UPDATE touches no row, @@ROWCOUNT is 0 and a new
        ' record is inserted; when the loan has no id, @Id is NULL and the comparison matches
        ' nothing. Example: a customer shared by loans 5 and 8, edited from loan 5, gets a new
        ' record that UpdateLoan points loan 5 to. table and idColumn are spliced into the SQL
        ' text, so only fixed names may be passed.
        Dim query As String = $"
        DECLARE @Id INT = (SELECT {idColumn} FROM Loans WHERE LoanID = @LoanID);

        UPDATE {table} SET Name = @Name, Phone = @Phone, NationalID = @NationalID, Address = @Address
        WHERE {idColumn} = @Id
          AND NOT EXISTS (SELECT 1 FROM Loans WHERE {idColumn} = @Id AND LoanID <> @LoanID);

        IF @@ROWCOUNT = 0
        BEGIN
            INSERT INTO {table} (Name, Phone, NationalID, Address) VALUES (@Name, @Phone, @NationalID, @Address);
            SET @Id = SCOPE_IDENTITY();
        END

        SELECT @Id;"
        Dim command As New SqlCommand(query, connection, transaction)
        command.Parameters.AddWithValue("@LoanID", editingLoanId)
        command.Parameters.AddWithValue("@Name", name)
        command.Parameters.AddWithValue("@Phone", phone)
        command.Parameters.AddWithValue("@NationalID", nationalId)
        ' An empty address is stored as NULL, while name, phone and national id are stored as
        ' given, empty strings included.
        command.Parameters.AddWithValue("@Address", If(Not String.IsNullOrEmpty(address), CObj(address), DBNull.Value))
        ' On the UPDATE path @Id is the existing id. On the INSERT path it comes from
        ' SCOPE_IDENTITY, whose numeric result is converted here.
        Return Convert.ToInt32(command.ExecuteScalar())
    End Function

    ' حفظ سجل القسط نفسه في قاعدة البيانات وإرجاع المعرف
    Private Function SaveLoan(connection As SqlConnection, transaction As SqlTransaction, customerId As Integer, guarantorId As Integer, purchaseDate As DateTime, dueDate As DateTime, endDate As DateTime, distributionType As String, monthlyValue As Decimal, monthsCount As Integer, freeAmount As Decimal, totalAmount As Decimal, receivedAmount As Decimal, remainingAmount As Decimal) As Integer
        ' The insert and the identity fetch run in one batch, so SCOPE_IDENTITY returns this
        ' insert's id and not one produced by another session.
        Dim query As String = "INSERT INTO Loans (CustomerID, GuarantorID, PurchaseDate, DueDate, EndDate, 
                     DistributionType, MonthlyValue, MonthsCount, FreeAmount, 
                     TotalAmount, ReceivedAmount, RemainingAmount) 
                     VALUES (@CustomerID, @GuarantorID, @PurchaseDate, @DueDate, @EndDate, 
                     @DistributionType, @MonthlyValue, @MonthsCount, @FreeAmount, 
                     @TotalAmount, @ReceivedAmount, @RemainingAmount);
                     SELECT SCOPE_IDENTITY();"
        Dim command As New SqlCommand(query, connection, transaction)
        command.Parameters.AddWithValue("@CustomerID", customerId)
        command.Parameters.AddWithValue("@GuarantorID", guarantorId)
        command.Parameters.AddWithValue("@PurchaseDate", purchaseDate)
        command.Parameters.AddWithValue("@DueDate", dueDate)
        command.Parameters.AddWithValue("@EndDate", endDate)
        command.Parameters.AddWithValue("@DistributionType", distributionType)
        command.Parameters.AddWithValue("@MonthlyValue", If(monthlyValue = 0, DBNull.Value, CObj(monthlyValue)))
        command.Parameters.AddWithValue("@MonthsCount", If(monthsCount = 0, DBNull.Value, CObj(monthsCount)))
        command.Parameters.AddWithValue("@FreeAmount", If(freeAmount = 0, DBNull.Value, CObj(freeAmount)))
        command.Parameters.AddWithValue("@TotalAmount", totalAmount)
        command.Parameters.AddWithValue("@ReceivedAmount", receivedAmount)
        command.Parameters.AddWithValue("@RemainingAmount", remainingAmount)
        Return Convert.ToInt32(command.ExecuteScalar())
    End Function

    ' حفظ الأقساط
    Private Sub SaveInstallments(connection As SqlConnection, transaction As SqlTransaction, loanId As Integer, installments As IEnumerable(Of JsonElement))
        ' Inserts the given rows in order, with one command each. The due date must be exactly
        ' yyyy/MM/dd, the format the page writes through formatDateForDisplay; anything else
        ' throws and rolls back the whole save. 1753 is the lowest year SQL Server's datetime type
        ' accepts.
        Dim query As String = "INSERT INTO Installments (LoanID, Amount, PayDate, DueDate, Status, PaidAmount) 
                 VALUES (@LoanID, @Amount, @PayDate, @DueDate, @Status, @PaidAmount)"

        For Each installment As JsonElement In installments
            Dim command As New SqlCommand(query, connection, transaction)
            ' amount is the toFixed(2) text from the table, such as 225.00. The invariant culture
            ' reads the dot as the decimal separator. In monthly mode, a monthly value of 300 on
            ' 1000 left yields ceil(3.33) = 4 rows: 300, 300, 300 and 100.
            Dim amount As Decimal = Convert.ToDecimal(installment.GetProperty("amount").GetString(), System.Globalization.CultureInfo.InvariantCulture)
            command.Parameters.AddWithValue("@LoanID", loanId)
            command.Parameters.AddWithValue("@Amount", amount)

            ' تأكد من أن dueDate صحيحة
            Dim dueDateString As String = installment.GetProperty("dueDate").GetString()
            ' Dates reaching here were built by distributeLoan from the due-date day and clamped
            ' to each month's length. A due day of 31 gives the 28th or 29th in February and the
            ' 31st again in March, because each month is computed from the start month and not
            ' from the previous instalment.
            Dim dueDate As DateTime

            ' محاولة تحليل التاريخ
            If Not DateTime.TryParseExact(dueDateString, "yyyy/MM/dd", System.Globalization.CultureInfo.InvariantCulture,
                                         System.Globalization.DateTimeStyles.None, dueDate) Then
                Throw New Exception("تاريخ الاستحقاق غير صالح: " & dueDateString)
            End If

            ' التأكد من أن التاريخ ضمن النطاق المسموح
            If dueDate < New DateTime(1753, 1, 1) OrElse dueDate > New DateTime(9999, 12, 31) Then
                Throw New Exception("تاريخ الاستحقاق خارج النطاق المسموح به: " & dueDate.ToString("yyyy-MM-dd"))
            End If

            command.Parameters.AddWithValue("@DueDate", dueDate)

            ' القسط المدفوع يُسجل مستوفىً كاملاً وإلا اختلت أرقام الحالات
            Dim installmentStatus As String = installment.GetProperty("status").GetString()
            Dim payDate As Object = DBNull.Value
            Dim paidAmount As Decimal = 0
            ' A paid row is written as fully settled on its due date, with PayDate equal to
            ' DueDate and PaidAmount equal to Amount. IsDownPayment later looks for exactly this
            ' shape on the first row. Every other status, partial included, is stored with no pay
            ' date and nothing paid.
            If installmentStatus = "مدفوع" Then
                payDate = dueDate
                paidAmount = amount
            End If
            command.Parameters.AddWithValue("@PayDate", payDate)
            command.Parameters.AddWithValue("@Status", installmentStatus)
            command.Parameters.AddWithValue("@PaidAmount", paidAmount)
            command.ExecuteNonQuery()
        Next
    End Sub

    ' تحديث كمية المنتج في المخزن
    Private Sub UpdateProductQuantity(productId As Integer, quantitySold As Integer)
        ' Deducts stock on its own connection, outside any loan transaction, and only when enough
        ' quantity exists. A shortage or an unknown id affects no row and shows a warning; nothing
        ' is reported back to the page.
        Try
            Using connection As New SqlConnection(connectionString)
                connection.Open()

                ' تحديث الكمية في قاعدة البيانات
                Dim query As String = "UPDATE add_item SET quantity = quantity - @quantity 
                             WHERE id = @productId AND quantity >= @quantity"

                Dim command As New SqlCommand(query, connection)
                command.Parameters.AddWithValue("@productId", productId)
                command.Parameters.AddWithValue("@quantity", quantitySold)

                Dim rowsAffected As Integer = command.ExecuteNonQuery()

                If rowsAffected = 0 Then
                    ' إذا لم يتم تحديث أي صف (ربما لا توجد كمية كافية)
                    MessageBox.Show("لا توجد كمية كافية في المخزن", "تحذير", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show($"خطأ في تحديث كمية المنتج: {ex.Message}", "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' دوال مساعدة لاستخلاص القيم بشكل آمن
    Private Function GetSafeString(data As JsonElement, parent As String, propertyName As String) As String
        ' A missing parent or property, or a non-string value, throws inside GetProperty or
        ' GetString and becomes an empty string. A JSON null becomes empty through If.
        Try
            Return If(data.GetProperty(parent).GetProperty(propertyName).GetString(), String.Empty)
        Catch
            Return String.Empty
        End Try
    End Function

    Private Function GetSafeDate(data As JsonElement, parent As String, propertyName As String) As DateTime
        ' Tries the date-input format yyyy-MM-dd first, then the table's yyyy/MM/dd, then a parse
        ' in the current culture. The page's date inputs send yyyy-MM-dd, so the first branch is
        ' the normal one. An empty field, a null or unparsable text becomes today's date instead
        ' of failing.
        Try
            Dim dateStr As String = data.GetProperty(parent).GetProperty(propertyName).GetString()

            ' محاولة تحليل التاريخ بالصيغة الصحيحة
            If DateTime.TryParseExact(dateStr, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, Nothing) Then
                Return DateTime.ParseExact(dateStr, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
            ElseIf DateTime.TryParseExact(dateStr, "yyyy/MM/dd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, Nothing) Then
                Return DateTime.ParseExact(dateStr, "yyyy/MM/dd", System.Globalization.CultureInfo.InvariantCulture)
            ElseIf DateTime.TryParse(dateStr, Nothing) Then
                Return DateTime.Parse(dateStr)
            End If

            ' إذا فشل كل شيء، أعد التاريخ الحالي
            Return DateTime.Today
        Catch ex As Exception
            ' في حالة الخطأ، أعد التاريخ الحالي
            Return DateTime.Today
        End Try
    End Function

    Private Function GetSafeDecimal(data As JsonElement, parent As String, propertyName As String) As Decimal
        ' Accepts a JSON number, or a string parsed with the invariant culture and
        ' NumberStyles.Number, where a comma counts as a thousands separator; 1,250.5 gives
        ' 1250.5. An empty string, a null, a missing property or unparsable text all give 0.
        Try
            Dim element = data.GetProperty(parent).GetProperty(propertyName)
            If element.ValueKind = JsonValueKind.Number Then
                Return data.GetProperty(parent).GetProperty(propertyName).GetDecimal()
            ElseIf element.ValueKind = JsonValueKind.String Then
                Dim str = data.GetProperty(parent).GetProperty(propertyName).GetString()
                If Decimal.TryParse(str, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, Nothing) Then
                    Return Decimal.Parse(str, System.Globalization.CultureInfo.InvariantCulture)
                End If
            End If
        Catch
            ' تجاهل الأخطاء ونعيد قيمة افتراضية
        End Try
        Return 0
    End Function

    Private Function GetSafeInteger(data As JsonElement, parent As String, propertyName As String) As Integer
        ' Integer.TryParse and Integer.Parse without a provider use the current culture. Text such
        ' as 3.5 fails and gives 0, as do empty, null and missing values. A non-integral JSON
        ' number makes GetInt32 throw, which also gives 0.
        Try
            Dim element = data.GetProperty(parent).GetProperty(propertyName)
            If element.ValueKind = JsonValueKind.Number Then
                Return data.GetProperty(parent).GetProperty(propertyName).GetInt32()
            ElseIf element.ValueKind = JsonValueKind.String Then
                Dim str = data.GetProperty(parent).GetProperty(propertyName).GetString()
                If Integer.TryParse(str, Nothing) Then
                    Return Integer.Parse(str)
                End If
            End If
        Catch
            ' تجاهل الأخطاء ونعيد قيمة افتراضية
        End Try
        Return 0
    End Function

    Private Function GetSafeDateFromString(dateStr As String) As DateTime
        ' Same fallbacks as GetSafeDate, but for a bare string, and the slash format is tried
        ' first. Blank input returns today without any parsing.
        Try
            If String.IsNullOrWhiteSpace(dateStr) Then
                Return DateTime.Today
            End If

            ' محاولة تحليل التاريخ بالصيغة الصحيحة
            If DateTime.TryParseExact(dateStr, "yyyy/MM/dd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, Nothing) Then
                Return DateTime.ParseExact(dateStr, "yyyy/MM/dd", System.Globalization.CultureInfo.InvariantCulture)
            ElseIf DateTime.TryParseExact(dateStr, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, Nothing) Then
                Return DateTime.ParseExact(dateStr, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
            ElseIf DateTime.TryParse(dateStr, Nothing) Then
                Return DateTime.Parse(dateStr)
            End If

            Return DateTime.Today
        Catch ex As Exception
            Return DateTime.Today
        End Try
    End Function

    ''' <summary>
    ''' Clearing is done by rebuilding the page. Nothing in the form's own state changes,
    ''' currentLoanId included.
    ''' </summary>
    Private Sub ClearFormAndRefresh()
        RefreshProducts()
    End Sub

    ' استدعائها بعاد تحميل واجهة الويب بواسطة دالة LoadLoanData(currentLoanId)
    ' لملء جميع الحقول بالبيانات المحفوظة للقسط: العميل، الكفيل، المواد، التفاصيل المالية، والأقساط
    Private Sub LoadLoanData(loanId As Integer)
        ' Reads the loan, its line items and its instalments, and turns them into one script that
        ' sets the page's fields and calls the page's loader functions. The script is handed to
        ' the browser only after every query has succeeded. It depends on addLoadedSaleItem,
        ' addLoadedInstallment and lockPaidSchedule, which is why it runs in response to
        ' htmlLoaded. If the loan row is missing, the fields stay empty, but items and instalments
        ' stored under the id are still emitted.
        Try
            Using connection As New SqlConnection(connectionString)
                connection.Open()

                ' استعلام لاسترداد جميع بيانات القسط: بيانات الفاتورة، العميل، الكفيل
                Dim loanQuery As String = "
                SELECT l.*, 
                       c.Name AS CustomerName, c.Phone AS CustomerPhone, c.NationalID AS CustomerNID, c.Address AS CustomerAddress,
                       g.Name AS GuarantorName, g.Phone AS GuarantorPhone, g.NationalID AS GuarantorNID, g.Address AS GuarantorAddress
                FROM Loans l
                LEFT JOIN Customers c ON l.CustomerID = c.CustomerID
                LEFT JOIN Guarantors g ON l.GuarantorID = g.GuarantorID
                WHERE l.LoanID = @LoanID"

                Dim loanCommand As New SqlCommand(loanQuery, connection)
                loanCommand.Parameters.AddWithValue("@LoanID", loanId)
                Dim loanReader As SqlDataReader = loanCommand.ExecuteReader()
                Dim js As New System.Text.StringBuilder()

                If loanReader.Read() Then
                    ' تعبئة حقول الزبون والكفيل مع استخدام Serialize لتجميل النصوص
                    Dim fields As String()() = {
                    New String() {"customerName", "CustomerName"},
                    New String() {"customerPhone", "CustomerPhone"},
                    New String() {"customerId", "CustomerNID"},
                    New String() {"customerAddress", "CustomerAddress"},
                    New String() {"guarantorName", "GuarantorName"},
                    New String() {"guarantorPhone", "GuarantorPhone"},
                    New String() {"guarantorId", "GuarantorNID"},
                    New String() {"guarantorAddress", "GuarantorAddress"}
                }
                    For Each f As String() In fields
                        ' JsonSerializer.Serialize turns each value into a quoted, escaped
                        ' JavaScript string literal, so quotes, backslashes or line breaks in
                        ' names and addresses do not end the statement early. A NULL column
                        ' becomes an empty string through DBNull's ToString.
                        js.AppendLine($"document.getElementById('{f(0)}').value = {JsonSerializer.Serialize(loanReader(f(1)).ToString())};")
                    Next

                    ' تعبئة الحقول المالية والتواريخ
                    js.AppendLine($"document.getElementById('purchaseDate').value = '{CDate(loanReader("PurchaseDate")).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)}'")
                    ' Dates are written with the invariant culture as yyyy-MM-dd, the value format
                    ' HTML date inputs accept. A culture-specific format would leave the inputs
                    ' blank.
                    js.AppendLine($"document.getElementById('dueDate').value = '{CDate(loanReader("DueDate")).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)}'")
                    js.AppendLine($"document.getElementById('endDate').value = '{CDate(loanReader("EndDate")).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)}'")
                    ' The select shows the stored type only when it equals one of its option
                    ' values. The page's distribution and recalculation logic keys on those same
                    ' strings.
                    js.AppendLine($"document.getElementById('distributionType').value = '{loanReader("DistributionType")}'")
                    Dim monthlyValue As String
                    If Not IsDBNull(loanReader("MonthlyValue")) Then
                        Dim mv As Decimal = Convert.ToDecimal(loanReader("MonthlyValue"))
                        ' 0.## drops trailing zeros and writes a dot, so a stored 225.00 appears
                        ' as 225 in the number input.
                        monthlyValue = mv.ToString("0.##", System.Globalization.CultureInfo.InvariantCulture)
                    Else
                        monthlyValue = ""
                    End If
                    js.AppendLine($"document.getElementById('monthlyValue').value = '{monthlyValue}'")
                    ' This value is overwritten below whenever instalment rows exist.
                    js.AppendLine($"document.getElementById('monthsCount').value = '{loanReader("MonthsCount")}'")
                    ' FormattableString.Invariant writes the decimal columns with a dot whatever
                    ' the machine culture, as number inputs require. A NULL column becomes an
                    ' empty string.
                    js.AppendLine(FormattableString.Invariant($"document.getElementById('freeAmount').value = '{loanReader("FreeAmount")}'"))
                    js.AppendLine(FormattableString.Invariant($"document.getElementById('totalAmount').value = '{loanReader("TotalAmount")}'"))
                    js.AppendLine(FormattableString.Invariant($"document.getElementById('receivedAmount').value = '{loanReader("ReceivedAmount")}'"))
                    js.AppendLine(FormattableString.Invariant($"document.getElementById('remainingAmount').value = '{loanReader("RemainingAmount")}'"))
                End If
                loanReader.Close()

                ' تحميل بنود المواد
                Dim itemsQuery As String = "SELECT ItemID, MaterialName, Quantity, UnitPrice FROM LoanItems WHERE LoanID = @LoanID"
                Dim itemsCommand As New SqlCommand(itemsQuery, connection)
                itemsCommand.Parameters.AddWithValue("@LoanID", loanId)
                Dim itemsReader As SqlDataReader = itemsCommand.ExecuteReader()
                While itemsReader.Read()
                    Dim name As String = JsonSerializer.Serialize(itemsReader("MaterialName").ToString())
                    ' Quantity is converted to Int32 to match the page's parseInt-based quantity
                    ' cells. The line total is recomputed as quantity times unit price, not read
                    ' from storage.
                    Dim qty As Integer = Convert.ToInt32(itemsReader("Quantity"))
                    Dim price As Decimal = Convert.ToDecimal(itemsReader("UnitPrice"))
                    Dim total As Decimal = qty * price
                    ' Free-text lines, stored with a NULL ItemID, come back with id -1. The page
                    ' keeps that value in data-id and saveData sends it back, and SaveLoanItems
                    ' and DeductLoanStock then treat the line as unlinked to stock. A stocked
                    ' line's id equals its product row's data-id, so removeFromSale can return its
                    ' quantity.
                    Dim itemId As Integer = If(IsDBNull(itemsReader("ItemID")), -1, Convert.ToInt32(itemsReader("ItemID")))
                    ' وجود بند برقم مادة يعيده لعمود السعر نفسه فلا تزداد القائمة بعد كل تعديل
                    js.AppendLine(FormattableString.Invariant($"addLoadedSaleItem({itemId}, {name}, {qty}, {price}, {total});"))
                End While
                itemsReader.Close()

                ' hasPayments and the down-payment test use the same rules as PersistLoan, so the
                ' rows the page marks as kept are exactly the rows ReplaceOpenInstallments will
                ' keep.
                Dim schedule As List(Of InstallmentInfo) = ReadInstallments(connection, Nothing, loanId)
                Dim hasPayments As Boolean = HasRecordedPayments(schedule)
                Dim firstInstallment As InstallmentInfo = schedule.FirstOrDefault()
                ' firstInstallment survives only when it is the down payment, and the loop below
                ' compares rows with it by reference.
                If Not IsDownPayment(firstInstallment) Then
                    firstInstallment = Nothing
                End If
                ' Rows are sent in due-date order, with ties broken by id, and the page numbers
                ' them in arrival order. Rows with no due date sort first.
                For Each ins As InstallmentInfo In schedule.OrderBy(Function(i) i.DueDate).ThenBy(Function(i) i.Id)
                    Dim amountText As String = ins.Amount.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture)
                    ' التواريخ تعطى كنصوص ثابتة حتى لا يبدلها تقويم الجهاز إلى سنة هجرية
                    Dim isFirst As Boolean = (ins Is firstInstallment)
                    ' Rows are marked kept only when the loan has payments beyond the down
                    ' payment. The page's distributeRemaining then leaves kept rows alone and
                    ' redistributes over the rest. A loan with only a down payment keeps nothing,
                    ' and the whole schedule can be recalculated.
                    Dim keep As String = If(hasPayments AndAlso ins.IsPaid, "true", "false")
                    ' The status text is escaped for single quotes because it sits inside a quoted
                    ' JavaScript string. The dates go through FormatScheduleDate, so they match
                    ' the yyyy/MM/dd text that SaveInstallments and IsSameSchedule expect back.
                    ' Each row's database id goes into data-id, which saveData returns and
                    ' SubmittedId reads.
                    js.AppendLine($"addLoadedInstallment({ins.Id}, '{amountText}', '{FormatScheduleDate(ins.PayDate)}', '{FormatScheduleDate(ins.DueDate)}', '{ins.Status.Replace("'", "\'")}', {keep}, {If(isFirst, "true", "false")});")
                Next

                ' عدد الأشهر في الفاتورة لا يشمل القسط المقدم المستقل
                Dim monthlyInstallmentCount As Integer = schedule.Count - If(firstInstallment IsNot Nothing, 1, 0)
                ' Example: five stored rows whose first is the down payment give a months count of
                ' 4; without a down payment, all five count. With zero rows, the stored
                ' MonthsCount written above stays in place.
                If monthlyInstallmentCount > 0 Then
                    js.AppendLine($"document.getElementById('monthsCount').value = '{monthlyInstallmentCount}';")
                End If
                If hasPayments Then
                    ' Appended last, so it runs after every row exists. lockPaidSchedule collects
                    ' the open rows' due dates and the latest due date for distributeRemaining,
                    ' makes the due date, received and months fields read-only, shows the notice
                    ' and refreshes the remaining amount.
                    js.AppendLine("lockPaidSchedule();")
                End If

                ' The field assignments come first in the script, so when lockPaidSchedule
                ' recalculates the remaining amount, the total and received fields already hold
                ' the stored values.
                WebView21.ExecuteScriptAsync(js.ToString())
            End Using
        Catch ex As Exception
            MessageBox.Show("خطأ أثناء تحميل بيانات القرض: " & ex.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' قسط مسجل بدفعات: أسطر قابلة للحساب فقط ومدفوعات بتاريخ وسطر موجود
    Private Class InstallmentInfo
        ''' <summary>
        ''' Id, Amount, PaidAmount, Status, the two dates and HasHistory mirror one row read by
        ''' ReadInstallments. A NULL PaidAmount is read as 0, and NULL dates are read as Nothing.
        ''' </summary>
        Public Id As Integer
        Public Amount As Decimal
        Public PaidAmount As Decimal
        Public Status As String
        Public PayDate As DateTime?
        Public DueDate As DateTime?
        ''' <summary>
        ''' True when at least one PaymentHistory row refers to this instalment.
        ''' </summary>
        Public HasHistory As Boolean
        ' الدفعات لها سجل (دفتر الأقساط) سواء على السطر أو بدون صفحة مسجلة هنا
        Public ReadOnly Property IsPaid As Boolean
            Get
                ' Any sign of payment counts: history, a positive paid amount, a pay date, or the
                ' paid or partial status. A partially paid row is therefore kept whole by
                ' ReplaceOpenInstallments and switches the page into its locked mode. A row saved
                ' unpaid by SaveInstallments has none of these signs and counts as open.
                Return HasHistory OrElse PaidAmount > 0 OrElse PayDate.HasValue OrElse Status = "مدفوع" OrElse Status = "جزئي"
            End Get
        End Property
    End Class
End Class
