Imports System.Data.SqlClient
Imports System.Text
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core

''' <summary>
''' Shows every row of the add_item table as a card in a WebView2 page that has a name search. On
''' load the form initializes the browser control, hooks NavigationCompleted and navigates to the
''' page text built by GetHtml. When that navigation completes, GetProductsAsJson reads the rows
''' into dictionaries and serializes them to a JSON array, which the handler passes to the page's
''' loadProducts function. The VB code and the page script share only the dictionary key names,
''' which the script reads as item properties.
''' </summary>
Public Class frm_materials
    ''' <summary>
    ''' Runs after every navigation of WebView21, not just the first, so each completed navigation
    ''' queries the database again.
    ''' </summary>
    Private Sub WebView_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        Dim productsJson = GetProductsAsJson()
        If Not String.IsNullOrEmpty(productsJson) Then
            ' The JSON array is spliced in as a JavaScript literal, giving for example
            ' loadProducts([{"name":"Pipe","quantity":3,...}]); an empty table still serializes to
            ' [] and the page renders no cards.
            WebView21.CoreWebView2.ExecuteScriptAsync("loadProducts(" & productsJson & ")")
        End If
    End Sub
    ''' <summary>
    ''' Returns one JSON object per row; a failed connection or query throws out of this function to
    ''' the caller.
    ''' </summary>
    Private Function GetProductsAsJson() As String
        Dim products As New List(Of Dictionary(Of String, Object))

        ' اتصال بقاعدة بيانات SQL Server
        Dim connectionString As String = "Server=.;Database=Welbedor_pro;Trusted_Connection=True;"

        ' The nested Using blocks dispose the reader, then the command, then the connection, even
        ' when reading throws.
        Using conn As New SqlConnection(connectionString)
            conn.Open()

            Dim query As String = "
                SELECT materialName, quantity, purchasePrice, salePrice, supplier, notes
                FROM add_item"

            Using cmd As New SqlCommand(query, conn)
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        ' These keys must match the property names the page script reads. The
                        ' supplier and notes values go through ToString, so a database NULL
                        ' becomes an empty string, which the page then shows as a dash. The other
                        ' columns are passed as their raw values.
                        Dim product As New Dictionary(Of String, Object) From {
                            {"name", reader("materialName")},
                            {"quantity", reader("quantity")},
                            {"purchasePrice", reader("purchasePrice")},
                            {"salePrice", reader("salePrice")},
                            {"supplier", reader("supplier").ToString()},
                            {"notes", reader("notes").ToString()}
                        }
                        products.Add(product)
                    End While
                End Using
            End Using
        End Using

        ' With default options the dictionary keys are written verbatim, so the casing used above
        ' is what the script sees.
        Return JsonSerializer.Serialize(products)
    End Function

    ''' <summary>
    ''' Builds the whole right-to-left page as one string for NavigateToString. The script defines
    ''' loadProducts, which the VB handler calls by name, so a rename on either side stops products
    ''' from loading.
    ''' </summary>
    Private Function GetHtml() As String
        Dim sb As New StringBuilder()
        sb.AppendLine("<!DOCTYPE html>")
        sb.AppendLine("<html lang='ar' dir='rtl'>")
        sb.AppendLine("<head>")
        sb.AppendLine("  <meta charset='UTF-8'>")
        sb.AppendLine("  <title>عرض المنتجات</title>")
        sb.AppendLine("  <style>")
        sb.AppendLine("    * {")
        sb.AppendLine("      user-select: none;")
        sb.AppendLine("      -webkit-user-select: none;")
        sb.AppendLine("      -moz-user-select: none;")
        sb.AppendLine("      -ms-user-select: none;")
        sb.AppendLine("    }")
        sb.AppendLine("    body { font-family: Arial; background-color: #f4f4f9; padding: 20px; }")
        sb.AppendLine("    .top-bar { display: flex; justify-content: space-between; align-items: center; margin-bottom: 20px; }")
        sb.AppendLine("    .title-container { flex: 1; text-align: center; }")
        sb.AppendLine("    .title-container h1 { margin: 0; font-size: 24px; color: #333; }")
        sb.AppendLine("    .print-btn { background-color: #4864B6; color: white; padding: 10px 20px; font-size: 14px; border: none; border-radius: 5px; cursor: pointer; }")
        sb.AppendLine("    .print-btn:hover { background-color: #3a539e; }")
        sb.AppendLine("    .search-container { display: flex; justify-content: center; gap: 10px; margin-bottom: 20px; }")
        sb.AppendLine("    .search-container input { padding: 10px; width: 300px; font-size: 16px; border: 1px solid #ccc; border-radius: 5px; }")
        sb.AppendLine("    .search-container button { padding: 10px 20px; font-size: 16px; border: none; background-color: #4864B6; color: white; border-radius: 5px; cursor: pointer; }")
        sb.AppendLine("    .search-container button:hover { background-color: #3a539e; }")
        sb.AppendLine("    .card-container { display: flex; flex-wrap: wrap; gap: 20px; justify-content: center; }")
        sb.AppendLine("    .product-card { background-color: #4864B6; color: white; border-radius: 10px; padding: 15px; width: 280px; box-shadow: 0 4px 12px rgba(0,0,0,0.2); transition: transform 0.3s ease; }")
        sb.AppendLine("    .product-card:hover { transform: scale(1.03); background-color: #3a539e; }")
        sb.AppendLine("    .product-card h3 { margin-top: 0; margin-bottom: 10px; }")
        sb.AppendLine("    .product-card p { margin: 4px 0; }")
        sb.AppendLine("  </style>")
        sb.AppendLine("</head>")
        sb.AppendLine("<body>")
        sb.AppendLine("  <div class='top-bar'>")
        sb.AppendLine("    <button class='print-btn' onclick='window.print()'>🖨️ طباعة</button>")
        sb.AppendLine("    <div class='title-container'><h1>عرض المنتجات في المخزن</h1></div>")
        sb.AppendLine("  </div>")

        sb.AppendLine("  <div class='search-container'>")
        sb.AppendLine("    <input type='text' id='searchBox' placeholder='ابحث عن اسم المادة...'>")
        sb.AppendLine("    <button onclick='searchItems()'>🔍 بحث</button>")
        sb.AppendLine("  </div>")

        sb.AppendLine("  <div class='card-container' id='cardContainer'></div>")
        sb.AppendLine("  <script>")
        sb.AppendLine("    let products = [];")
        sb.AppendLine("    // القائمة الكاملة تبقى كما هي، والبحث يعرض جزءاً منها")
        sb.AppendLine("    function loadProducts(data) {")
        sb.AppendLine("      products = data;")
        sb.AppendLine("      renderCards(data);")
        sb.AppendLine("    }")
        ' Replaces &, < and > with entities before the text fields go into the card markup; the
        ' numeric fields are inserted through toLocaleString without this step.
        sb.AppendLine("    const esc = text => String(text).replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/>/g, '&gt;');")
        sb.AppendLine("    function renderCards(data) {")
        sb.AppendLine("      const container = document.getElementById('cardContainer');")
        ' Clearing the container first lets searchItems reuse renderCards to replace the shown
        ' cards instead of adding to them.
        sb.AppendLine("      container.innerHTML = '';")
        sb.AppendLine("      data.forEach(item => {")
        ' Totals are computed per row in the page. For example, quantity 3 at purchase price 2.5
        ' gives 7.5, formatted in the browser's locale.
        sb.AppendLine("        const totalPurchase = item.quantity * item.purchasePrice;")
        sb.AppendLine("        const totalSale = item.quantity * item.salePrice;")
        sb.AppendLine("        const card = `")
        sb.AppendLine("          <div class='product-card'>")
        sb.AppendLine("            <h3>${esc(item.name)}</h3>")
        sb.AppendLine("            <p>الكمية: ${item.quantity.toLocaleString()}</p>")
        sb.AppendLine("            <p>سعر الشراء: ${item.purchasePrice.toLocaleString()}</p>")
        sb.AppendLine("            <p>سعر البيع: ${item.salePrice.toLocaleString()}</p>")
        sb.AppendLine("            <p>المورد: ${esc(item.supplier || '—')}</p>")
        sb.AppendLine("            <p>الملاحظة: ${esc(item.notes || '—')}</p>")
        sb.AppendLine("            <p><strong>إجمالي الشراء:</strong> ${totalPurchase.toLocaleString()}</p>")
        sb.AppendLine("            <p><strong>إجمالي البيع:</strong> ${totalSale.toLocaleString()}</p>")
        sb.AppendLine("          </div>`;")
        sb.AppendLine("        container.innerHTML += card;")
        sb.AppendLine("      });")
        sb.AppendLine("    }")
        sb.AppendLine("    function searchItems() {")
        sb.AppendLine("      const keyword = document.getElementById('searchBox').value.trim();")
        ' This is a case-sensitive substring match on name. An empty or all-space keyword trims to
        ' '' and matches every product, which restores the full list.
        sb.AppendLine("      const filtered = products.filter(p => p.name.includes(keyword));")
        sb.AppendLine("      renderCards(filtered);")
        sb.AppendLine("    }")
        ' Cancels the right-click menu. The keydown handler below cancels F12, Ctrl+Shift+I/J and
        ' Ctrl+U/S/P, so printing goes through the button's window.print() call.
        sb.AppendLine("    document.addEventListener('contextmenu', function (e) { e.preventDefault(); });")
        sb.AppendLine("    document.addEventListener('keydown', function (e) {")
        sb.AppendLine("      if (")
        sb.AppendLine("        e.key === 'F12' ||")
        sb.AppendLine("        (e.ctrlKey && e.shiftKey && e.key === 'I') ||")
        sb.AppendLine("        (e.ctrlKey && e.shiftKey && e.key === 'J') ||")
        sb.AppendLine("        (e.ctrlKey && e.key === 'U') ||")
        sb.AppendLine("        (e.ctrlKey && e.key === 'S') ||")
        sb.AppendLine("        (e.ctrlKey && e.key === 'P')")
        sb.AppendLine("      ) {")
        sb.AppendLine("        e.preventDefault();")
        sb.AppendLine("      }")
        sb.AppendLine("    });")
        sb.AppendLine("  </script>")
        sb.AppendLine("</body>")
        sb.AppendLine("</html>")
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' The order matters here. EnsureCoreWebView2Async must finish before NavigateToString can use
    ''' the core, and the handler is attached before navigating so the first NavigationCompleted is
    ''' caught.
    ''' </summary>
    Private Async Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Await WebView21.EnsureCoreWebView2Async(Nothing)
        AddHandler WebView21.NavigationCompleted, AddressOf WebView_NavigationCompleted
        WebView21.NavigateToString(GetHtml())
    End Sub

End Class
