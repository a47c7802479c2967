' Builds an HTML sale invoice from the database and shows it in a WebView2 control for printing. A
' caller creates the form with a sale id, then awaits LoadReportAsync, which initializes the
' WebView2 core, calls GenerateSaleHtml and navigates to the returned markup. GenerateSaleHtml
' reads the store settings, the sale header and its line items in turn over one connection.
' OnNavigationCompleted sets the flag that IsReportReady exposes. The page calls window.print when
' it loads, so the print dialog opens as soon as navigation finishes.
Imports Microsoft.Web.WebView2.Core
Imports System.Data.SqlClient
Imports System.IO.Path
Imports System.Net

Public Class frmPrintSaleReport
    Private ReadOnly saleId As Integer
    Private ReadOnly connectionString As String = "Server=.;Database=Welbedor_pro;Integrated Security=True;"
    Private htmlContent As String = ""
    ''' <summary>
    ''' Set to True only by a successful navigation; it stays False if building the page throws or
    ''' if navigation fails.
    ''' </summary>
    Private isReady As Boolean = False

    Public Sub New(ByVal saleId As Integer)
        InitializeComponent()
        Me.saleId = saleId
    End Sub

    ''' <summary>
    ''' Detaches itself after the first completion, whatever the outcome, so later navigations in
    ''' the same control never change isReady.
    ''' </summary>
    Private Sub OnNavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        If e.IsSuccess Then
            isReady = True
        Else
            MessageBox.Show("فشل تحميل تقرير الفاتورة.")
        End If
        RemoveHandler WebView21.CoreWebView2.NavigationCompleted, AddressOf OnNavigationCompleted
    End Sub

    Public ReadOnly Property IsReportReady As Boolean
        Get
            Return isReady
        End Get
    End Property

    ''' <summary>
    ''' Collects every field into locals first and interpolates them into one page at the end, so
    ''' any field whose row is missing keeps its initial value rather than stopping the build.
    ''' </summary>
    Private Function GenerateSaleHtml() As String
        Dim storeName = "", address = "", phone1 = "", phone2 = "", FacebookPage = "", notes = "", imageUrl = ""
        Dim customerName = "", customerPhone = "", saleDate = ""
        Dim totalAmount As Decimal = 0D
        Dim itemsHtml As New Text.StringBuilder()

        Try
            Using conn As New SqlConnection(connectionString)
                conn.Open()
                ' Only the first StoreSettings row is used; if the table is empty, no store field
                ' is assigned.
                Using rdr As SqlDataReader = New SqlCommand("SELECT TOP 1 * FROM StoreSettings", conn).ExecuteReader()
                    If rdr.Read() Then
                        storeName = rdr.Item("StoreName").ToString()
                        address = rdr.Item("Address").ToString()
                        phone1 = rdr.Item("Phone1").ToString()
                        phone2 = rdr.Item("Phone2").ToString()
                        FacebookPage = rdr.Item("FacebookPage").ToString
                        ' Windows CR LF pairs are replaced before lone LF or CR, so each line
                        ' break becomes a single br tag in the footer rather than two.
                        notes = rdr.Item("Notes").ToString().Replace(vbCrLf, "<br>").Replace(vbLf, "<br>").Replace(vbCr, "<br>")
                        ' The column holds image bytes, which are embedded as a PNG data URL so
                        ' the page needs no file on disk; a null value falls back to a remote
                        ' placeholder image.
                        If Not IsDBNull(rdr.Item("LogoPath")) Then
                            Dim imageBytes As Byte() = CType(rdr.Item("LogoPath"), Byte())
                            imageUrl = "data:image/png;base64," & Convert.ToBase64String(imageBytes)
                        Else
                            imageUrl = "https://via.placeholder.com/150x50?text=LOGO"
                        End If
                    End If
                End Using

                ' The store reader has already been closed by its Using block, which matters
                ' because a connection allows only one open reader unless multiple active result
                ' sets are enabled.
                Dim saleCmd As New SqlCommand("SELECT * FROM Sales WHERE SaleID = @SaleID", conn)
                saleCmd.Parameters.AddWithValue("@SaleID", saleId)
                Using reader = saleCmd.ExecuteReader()
                    If reader.Read() Then
                        customerName = reader("CustomerName").ToString()
                        customerPhone = reader("CustomerPhone").ToString()
                        saleDate = Convert.ToDateTime(reader("SaleDate")).ToString("yyyy/MM/dd")
                        ' The invoice total comes from the Sales row, not from summing the item
                        ' subtotals below.
                        totalAmount = Convert.ToDecimal(reader("TotalAmount"))
                    End If
                End Using

                Dim itemsCmd As New SqlCommand("SELECT MaterialName, Quantity, UnitPrice FROM SalesItems WHERE SaleID = @SaleID", conn)
                itemsCmd.Parameters.AddWithValue("@SaleID", saleId)
                Using reader = itemsCmd.ExecuteReader()
                    While reader.Read()
                        Dim itemName As String = reader("MaterialName").ToString()
                        Dim qty As Integer = Convert.ToInt32(reader("Quantity"))
                        Dim price As Decimal = Convert.ToDecimal(reader("UnitPrice"))
                        ' For example, qty 3 and price 2500.5 give 7501.5, shown as 7,501.5; a
                        ' price of 2500 shows as 2,500 because the format drops zero decimals.
                        Dim subTotal As Decimal = qty * price
                        ' Only the item name is HTML-encoded; quantities and amounts are formatted
                        ' numbers.
                        itemsHtml.AppendLine($"<tr><td>{WebUtility.HtmlEncode(itemName)}</td><td>{qty}</td><td>{price:#,0.##}</td><td>{subTotal:#,0.##}</td></tr>")
                    End While
                End Using
            End Using
        Catch ex As Exception
            ' Any failure, including a LogoPath value that is not a byte array, goes to the caller:
            ' no page is shown, so IsReportReady stays False.
            Throw
        End Try

        ' Braces in the CSS and script are doubled so the interpolated string emits them literally
        ' instead of reading them as placeholders.
        Return $"
<!DOCTYPE html>
<html lang='ar' dir='rtl'>
<head>
<meta charset='UTF-8'>
<title>فاتورة البيع</title>
<style>
body {{ font-family: 'Segoe UI', sans-serif; background: #fff; color: #000; }}
@page {{ size: A4; margin: 0; }}
@media print {{
    html, body {{ margin: 0 !important; padding: 0 !important; -webkit-print-color-adjust: exact; print-color-adjust: exact; }}
    .no-print {{ display: none; }}
}}
header {{ background: #1f2a56; color: white; padding: 20px 40px; display: flex; justify-content: space-between; align-items: center; }}
.company-name {{ font-size: 24px; font-weight: bold; }}
.logo {{ height: 50px; }}
.container {{ padding: 20px; }}
.info-box {{ display: flex; justify-content: space-between; margin-bottom: 20px; font-size: 14px; }}
table {{ width: 100%; border-collapse: collapse; margin-bottom: 20px; }}
th, td {{ border: 1px solid #ddd; padding: 8px; text-align: center; }}
th {{ background: #f2f2f2; }}
.summary {{ font-size: 16px; font-weight: bold; text-align: left; margin-top: 20px; }}
.footer-note {{ font-size: 14px; text-align: center; color: #444; margin-top: 30px; border-top: 1px dashed #aaa; padding-top: 10px; }}
.print-button {{ text-align: center; margin: 20px; }}
.print-button button {{ padding: 8px 20px; font-size: 14px; background-color: #1f2a56; color: white; border: none; border-radius: 4px; cursor: pointer; }}
</style>
</head>
<body>
<header>
  <div><div class='company-name'>{storeName}</div><div class='report-title'>فاتورة البيع</div></div>
  <img src='{imageUrl}' class='logo' alt='Logo' />
</header>
<div class='container'>
  <div class='info-box'>
    <div>
      <strong>رقم الفاتورة:</strong> {saleId}<br>
      <strong>اسم الزبون:</strong> {WebUtility.HtmlEncode(customerName)}<br>
      <strong>رقم الهاتف:</strong> {WebUtility.HtmlEncode(customerPhone)}<br>
      <strong>تاريخ البيع:</strong> {saleDate}
    </div>
    <div>
      <strong>الهاتف 1:</strong> {phone1}<br>
      <strong>الهاتف 2:</strong> {phone2}<br>
      <strong>العنوان:</strong> {address}<br>
      <strong>فيسبوك:</strong> {FacebookPage}
    </div>
  </div>

  <table>
    <thead>
      <tr><th>اسم المادة</th><th>الكمية</th><th>سعر الوحدة</th><th>الإجمالي</th></tr>
    </thead>
    <tbody>
      {itemsHtml}
    </tbody>
  </table>

  <div class='summary'>
    الإجمالي الكلي: {totalAmount:#,0.##} د.ع
  </div>

  <div class='footer-note'>{notes}</div>

  <div class='print-button no-print'><button onclick='window.print()'>🖨️ طباعة الفاتورة</button></div>
</div>
  <script>
  window.onload = function () {{
    window.print();
  }};
</script>
</body>
</html>"
    End Function

    ''' <summary>
    ''' Errors from initialization or page building are shown in a message box and not rethrown, so
    ''' an awaiting caller should check IsReportReady instead of relying on an exception.
    ''' </summary>
    Public Async Function LoadReportAsync() As Task
        Try
            ' The core must exist before CoreWebView2 is used below, and the handler is added
            ' before NavigateToString so the completion event is not missed.
            Await WebView21.EnsureCoreWebView2Async()
            htmlContent = GenerateSaleHtml()
            AddHandler WebView21.CoreWebView2.NavigationCompleted, AddressOf OnNavigationCompleted
            WebView21.NavigateToString(htmlContent)
        Catch ex As Exception
            MessageBox.Show("فشل في تحميل تقرير البيع: " & ex.Message)
        End Try
    End Function
End Class
