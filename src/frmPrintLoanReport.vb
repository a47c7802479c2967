' Builds an HTML loan report from SQL Server data, shows it in a WebView2 control, and lets the
' page ask the form to turn it into a PDF and open a WhatsApp chat with the customer. On load the
' WebView2 core is awaited, the message handler is attached, and a temp assets folder is mapped to
' a virtual host before the generated HTML is shown, so any logo copied there can load. The page's
' WhatsApp button posts a web message that prints the PDF, looks up and normalizes the customer's
' phone, waits until the file is readable, then opens the browser chat and Explorer so the user
' attaches the file by hand. A separate Selenium routine drives Chrome through the same
' attach-and-send steps with retries, keeping its driver in a shared field that form closing
' quits.
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports OpenQA.Selenium.Support.UI

Public Class frmPrintLoanReport
    ''' <summary>
    ''' Set once by the constructor; it keys every query and also names the PDF file.
    ''' </summary>
    Private ReadOnly loanId As Integer
    Private ReadOnly connectionString As String = "Server=.;Database=Welbedor_pro;Integrated Security=True;"
    ''' <summary>
    ''' Shared Chrome session, created lazily by SendWhatsAppMessageWithFile and reused across its
    ''' attempts and calls; SafeResetDriver and FormClosing quit it and set it back to Nothing.
    ''' </summary>
    Private driver As ChromeDriver
    ''' <summary>
    ''' Folder served to the page under the virtual host name; GenerateLoanReportHtml writes or
    ''' copies logo files here so the page can reference them by host URL instead of a local path.
    ''' </summary>
    Private assetsFolder As String = Path.Combine(Path.GetTempPath(), "Welbedor_Report_Assets")

    Public Sub New(loanId As Integer)
        InitializeComponent()
        Me.loanId = loanId
    End Sub

    ''' <summary>
    ''' Quits Chrome so the browser and driver processes don't outlive the form; any error is
    ''' swallowed so closing is never blocked.
    ''' </summary>
    Private Sub frmPrintLoanReport_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            If driver IsNot Nothing Then
                driver.Quit()
                driver = Nothing
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Must run only after EnsureCoreWebView2Async has completed, because CoreWebView2 is Nothing
    ''' until then.
    ''' </summary>
    Private Sub InitializeWebViewHandlers()
        AddHandler WebView21.CoreWebView2.WebMessageReceived, AddressOf WebView2_WebMessageReceived
    End Sub

    ''' <summary>
    ''' Deletes the file if present; any exception, such as a lock by another process, is ignored.
    ''' </summary>
    Private Sub SafeDeleteFile(path As String)
        Try
            If File.Exists(path) Then File.Delete(path)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only for an existing, non-empty file whose first four bytes are the ASCII PDF
    ''' signature; any exception while checking gives False.
    ''' </summary>
    Private Function VerifyPdfFile(filePath As String) As Boolean
        Try
            If Not File.Exists(filePath) Then Return False
            If New FileInfo(filePath).Length = 0 Then Return False

            Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                ' VB array bounds are inclusive, so header(3) holds four bytes.
                Dim header(3) As Byte
                ' If fewer than four bytes come back, the rest of the buffer stays zero and the
                ' signature test fails.
                fs.Read(header, 0, 4)
                Dim headerStr As String = System.Text.Encoding.ASCII.GetString(header)
                If Not headerStr.StartsWith("%PDF") Then Return False
            End Using

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Polls by opening the file for shared reading every 500 ms. With maxWaitSeconds 5 that is 10
    ''' attempts, about 5 s in all. FileNotFoundException is an IOException, so a missing file is
    ''' retried like a locked one; other failures, such as denied access, end the wait at once with
    ''' False.
    ''' </summary>
    Private Function WaitForFileAccess(filePath As String, maxWaitSeconds As Integer) As Boolean
        Dim attempts As Integer = 0
        Dim maxAttempts As Integer = maxWaitSeconds * 2 ' Check every 500ms

        While attempts < maxAttempts
            Try
                Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                    ' File is accessible
                    Return True
                End Using
            Catch ex As IOException
                ' File is locked, wait
                System.Threading.Thread.Sleep(500)
                attempts += 1
            Catch
                ' Other error, file may not exist yet
                Return False
            End Try
        End While

        Return False
    End Function

    Private Function NormalizePhoneNumber(phone As String) As String
        ' Only two forms are accepted: "07" plus 9 digits (11 in total), or "9647" plus 9 digits
        ' (13 in total), which is turned into the 0 form. Example: "+964-770-123-4567" becomes
        ' "9647701234567", then "07701234567". LatinDigits drops spaces and reads Arabic-Indic
        ' digits, so "0770 123 4567" gives "07701234567" too.
        Dim result = frmWhatsappView.LatinDigits(phone).Replace("-", "").Replace("+", "")
        If result.StartsWith("07") AndAlso result.Length = 11 Then
            Return result
        ElseIf result.StartsWith("9647") AndAlso result.Length = 13 Then
            Return "0" & result.Substring(3)
        End If

        ' Nothing marks an unusable number; SendInvoiceToWhatsApp checks for it and stops with an
        ' error message.
        Return Nothing
    End Function

    ''' <summary>
    ''' True when an HTTP GET to a public site opens a response stream; any failure, including DNS
    ''' or timeout, gives False.
    ''' </summary>
    Private Function CheckInternetConnection() As Boolean
        Try
            Using client = New Net.WebClient()
                Using client.OpenRead("http://www.google.com")
                End Using
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' driver is cleared even when Quit throws, so the next Selenium attempt always builds a fresh
    ''' ChromeDriver instead of reusing a broken one.
    ''' </summary>
    Private Sub SafeResetDriver()
        Try
            If driver IsNot Nothing Then
                driver.Quit()
                driver = Nothing
            End If
        Catch
            ' Ignore errors during cleanup
            driver = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' WebDriverWait calls the lambda again while it returns Nothing and throws
    ''' WebDriverTimeoutException once timeoutSec runs out, so callers get either an element or an
    ''' exception. Selectors are tried in array order on each poll, and the first displayed and
    ''' enabled match wins.
    ''' </summary>
    Private Function WaitAnyDisplayed(driver As IWebDriver, selectors As By(), timeoutSec As Integer) As IWebElement
        Return (New WebDriverWait(driver, TimeSpan.FromSeconds(timeoutSec))).
            Until(Function(drv)

                      For Each sel In selectors
                          Dim e = drv.FindElements(sel)
                          Dim el = e.FirstOrDefault(Function(x) x.Displayed AndAlso x.Enabled)
                          If el IsNot Nothing Then Return el
                      Next
                      Return Nothing
                  End Function)
    End Function

    ''' <summary>
    ''' Icon spans sit inside clickable containers; the XPath picks the nearest ancestor that is a
    ''' button or has role=button. When none exists FindElement throws, and the element itself is
    ''' returned for clicking.
    ''' </summary>
    Private Function AscendToClickable(el As IWebElement) As IWebElement
        If el Is Nothing Then Return Nothing
        Try
            Return el.FindElement(By.XPath("./ancestor::*[self::button or @role='button'][1]"))
        Catch
            Return el
        End Try
    End Function

    ''' <summary>
    ''' Prefers a file input whose accept attribute mentions "application" or ".pdf", so a document
    ''' picker is chosen over an image picker. Failing that, it takes the first displayed input,
    ''' then the first input at all. It returns Nothing only when no file input exists yet, which
    ''' keeps the wait polling.
    ''' </summary>
    Private Function WaitForDocumentFileInput(driver As IWebDriver, timeoutSec As Integer) As IWebElement
        Return (New WebDriverWait(driver, TimeSpan.FromSeconds(timeoutSec))).
            Until(Function(drv)
                      Dim inputs = drv.FindElements(By.CssSelector("input[type='file']"))
                      If inputs Is Nothing OrElse inputs.Count = 0 Then Return Nothing

                      ' محاولة العثور على حقل تحميل ملف (غير صورة)
                      Dim docInput = inputs.FirstOrDefault(Function(i) As Boolean
                                                               Dim accept = i.GetAttribute("accept")
                                                               Return accept IsNot Nothing AndAlso (
                             accept.Contains("application") OrElse accept.Contains(".pdf"))
                                                           End Function)

                      If docInput Is Nothing Then
                          docInput = inputs.FirstOrDefault(Function(i) i.Displayed)
                      End If


                      ' File inputs are often hidden, so this last fallback doesn't require the
                      ' input to be displayed.
                      Return If(docInput, inputs(0))
                  End Function)
    End Function

    ''' <summary>
    ''' Looks first for the send icon and climbs to its clickable container. If the icon is missing
    ''' or hidden, it tries div or button elements whose aria-label is the Arabic or English send
    ''' label, requiring them to be displayed and enabled. A timeout throws
    ''' WebDriverTimeoutException.
    ''' </summary>
    Private Function WaitForSendButton(driver As IWebDriver, timeoutSec As Integer) As IWebElement
        Return (New WebDriverWait(driver, TimeSpan.FromSeconds(timeoutSec))).
            Until(Function(drv)
                      ' Only the first send icon in the page is checked; if that one is hidden,
                      ' the aria-label selectors are used even if another icon is visible.
                      Dim sendIcon = drv.FindElements(By.CssSelector("span[data-icon='send']")) _
                            .FirstOrDefault()
                      If sendIcon IsNot Nothing AndAlso sendIcon.Displayed Then _
                      Return AscendToClickable(sendIcon)
                      Dim roleSel = New By() {
                        By.XPath("//div[@role='button' and (@aria-label='إرسال' or @aria-label='Send')]"),
                        By.XPath("//button[contains(@aria-label,'إرسال') or contains(@aria-label,'Send')]")
                    }
                      For Each sel In roleSel
                          Dim el = drv.FindElements(sel) _
                                    .FirstOrDefault(Function(x) x.Displayed AndAlso x.Enabled)
                          If el IsNot Nothing Then Return el
                      Next
                      Return Nothing
                  End Function)
    End Function

    ''' <summary>
    ''' Opens one connection and runs four queries in order: store settings, loan with customer,
    ''' loan items, and installments ordered by due date. Their results fill the variables below,
    ''' which are then interpolated into a single page. Missing rows leave the defaults in place
    ''' (empty strings, zero amounts, empty tables). Any database or conversion exception returns a
    ''' short error paragraph instead of the whole page.
    ''' </summary>
    Private Function GenerateLoanReportHtml() As String
        Try
            ' A creation failure is ignored here; later writes into the folder sit inside the logo
            ' Try and fall back to the default logo.
            Directory.CreateDirectory(assetsFolder)
        Catch
        End Try

        Dim storeName As String = ""
        Dim facebookPage As String = ""
        ' Default logo, kept whenever settings have no usable logo or loading it fails.
        Dim logoUrl As String = "https://via.placeholder.com/150x50?text=LOGO"
        Dim notesHtml As String = ""
        Dim customerName As String = ""
        Dim customerPhone As String = ""
        Dim customerAddress As String = ""
        Dim totalAmount As Decimal = 0
        Dim loansReceivedAmount As Decimal = 0
        Dim remainingAmount As Decimal = 0
        Dim itemsHtml As New System.Text.StringBuilder()
        Dim installmentsHtml As New System.Text.StringBuilder()

        Try
            Using con As New SqlClient.SqlConnection(connectionString)
                con.Open()

                ' 1. بيانات المتجر
                Using cmd As New SqlClient.SqlCommand("
                SELECT TOP 1 StoreName, Address, Phone1, Phone2, FacebookPage, Notes, LogoPath
                FROM StoreSettings", con)

                    Using rdr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                        If rdr.Read() Then
                            storeName = rdr("StoreName").ToString()
                            Dim storeAddress = rdr("Address").ToString()
                            Dim storePhone1 = rdr("Phone1").ToString()
                            Dim storePhone2 = rdr("Phone2").ToString()
                            facebookPage = rdr("FacebookPage").ToString()

                            Dim notesRaw As String = If(rdr("Notes") IsNot DBNull.Value, rdr("Notes").ToString(), "")
                            ' CRLF is replaced before lone LF and CR, so "a\r\nb" gives one <br>,
                            ' not two. The result is placed in the page unencoded, so these tags
                            ' render as line breaks.
                            notesHtml = notesRaw.Replace(vbCrLf, "<br>").Replace(vbLf, "<br>").Replace(vbCr, "<br>")
                            ' Drops control characters below a space except whitespace ones, so a
                            ' stray NUL is removed while tabs are kept.
                            notesHtml = New String(notesHtml.Where(Function(ch) Char.IsWhiteSpace(ch) OrElse ch >= " "c).ToArray())

                            ' LogoPath may hold either image bytes or a text reference, and each
                            ' form is handled separately.
                            If Not IsDBNull(rdr("LogoPath")) Then
                                Dim logoData As Object = rdr("LogoPath")
                                Try
                                    Dim logoFilePath As String = Path.Combine(assetsFolder, "logo.png")
                                    If TypeOf logoData Is Byte() Then
                                        Dim logoBytes As Byte() = DirectCast(logoData, Byte())
                                        ' Blobs up to 800000 bytes are embedded as a base64 data
                                        ' URI of about 1,066,668 characters (4/3 of the size).
                                        ' This keeps the page under the 2 MB limit WebView2 puts
                                        ' on NavigateToString content. Larger logos are written to
                                        ' the assets folder and served through the virtual host.
                                        If logoBytes.Length <= 800000 Then
                                            logoUrl = "data:image/png;base64," & Convert.ToBase64String(logoBytes)
                                        Else
                                            File.WriteAllBytes(logoFilePath, logoBytes)
                                            logoUrl = "https://report.local/logo.png"
                                        End If

                                    ElseIf TypeOf logoData Is String Then
                                        ' Data URIs and http/https addresses are used as they are.
                                        ' An existing local file is copied into the assets folder
                                        ' with a "logo_" prefix, so a path ending in shop.jpg is
                                        ' served as logo_shop.jpg. An empty or missing path keeps
                                        ' the default logo.
                                        Dim logoPath = logoData.ToString().Trim()
                                        If logoPath.StartsWith("data:image", StringComparison.OrdinalIgnoreCase) Then
                                            logoUrl = logoPath
                                        ElseIf logoPath.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then
                                            logoUrl = logoPath
                                        ElseIf logoPath <> "" AndAlso File.Exists(logoPath) Then
                                            Dim fileName = "logo_" & System.IO.Path.GetFileName(logoPath)
                                            Dim destinationPath = Path.Combine(assetsFolder, fileName)
                                            File.Copy(logoPath, destinationPath, True)
                                            logoUrl = "https://report.local/" & fileName
                                        End If
                                    End If
                                Catch
                                    ' Any failure while writing or copying the logo falls back to
                                    ' the default image, so the report still renders.
                                    logoUrl = "https://via.placeholder.com/150x50?text=LOGO"
                                End Try
                            End If
                        End If
                    End Using
                End Using

                ' 2. بيانات القرض والزبون
                Using cmd As New SqlClient.SqlCommand("
                SELECT L.TotalAmount, L.ReceivedAmount, L.RemainingAmount,
                       C.Name  AS CustomerName,
                       C.Phone AS CustomerPhone,
                       C.Address AS CustomerAddress
                FROM Loans L
                JOIN Customers C ON L.CustomerID = C.CustomerID
                WHERE L.LoanID = @LoanID
            ", con)

                    cmd.Parameters.AddWithValue("@LoanID", loanId)
                    Using rdr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                        If rdr.Read() Then
                            ' NULL amounts show as 0. The summary shows these stored totals rather
                            ' than sums recomputed from items or installments.
                            totalAmount = If(IsDBNull(rdr("TotalAmount")), 0D, Convert.ToDecimal(rdr("TotalAmount")))
                            loansReceivedAmount = If(IsDBNull(rdr("ReceivedAmount")), 0D, Convert.ToDecimal(rdr("ReceivedAmount")))
                            remainingAmount = If(IsDBNull(rdr("RemainingAmount")), 0D, Convert.ToDecimal(rdr("RemainingAmount")))
                            customerName = rdr("CustomerName").ToString()
                            customerPhone = rdr("CustomerPhone").ToString()
                            customerAddress = rdr("CustomerAddress").ToString()
                        End If
                    End Using
                End Using

                ' 3. المواد المباعة
                Using cmd As New SqlClient.SqlCommand("
                SELECT MaterialName, Quantity, UnitPrice
                FROM LoanItems
                WHERE LoanID = @LoanID
            ", con)

                    cmd.Parameters.AddWithValue("@LoanID", loanId)
                    Using rdr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                        While rdr.Read()
                            Dim materialName As String = rdr("MaterialName").ToString()
                            Dim qty As Decimal = If(IsDBNull(rdr("Quantity")), 0D, Convert.ToDecimal(rdr("Quantity")))
                            Dim price As Decimal = If(IsDBNull(rdr("UnitPrice")), 0D, Convert.ToDecimal(rdr("UnitPrice")))
                            ' Line total computed here, not read from the database. For example,
                            ' quantity 2 at 12500 gives 25000, which "#,0.##" prints as "25,000";
                            ' 1234.5 would print as "1,234.5".
                            Dim totalPrice As Decimal = qty * price

                            itemsHtml.AppendLine($"<tr class='compact-row'>
                        <td>{WebUtility.HtmlEncode(materialName)}</td>
                        <td>{qty}</td>
                        <td>{price:#,0.##}</td>
                        <td>{totalPrice:#,0.##}</td>
                    </tr>")
                        End While
                    End Using
                End Using

                ' 4. الأقساط
                Using cmd As New SqlClient.SqlCommand("
                SELECT DueDate, PayDate, Amount, Status
                FROM Installments
                WHERE LoanID = @LoanID
                ORDER BY DueDate
            ", con)

                    cmd.Parameters.AddWithValue("@LoanID", loanId)
                    Using rdr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                        While rdr.Read()
                            ' NULL dates show as "--". In a custom .NET format "/" becomes the
                            ' current culture's date separator.
                            Dim dueDate As String = If(IsDBNull(rdr("DueDate")), "--", Convert.ToDateTime(rdr("DueDate")).ToString("yyyy/MM/dd"))
                            Dim payDate As String = If(IsDBNull(rdr("PayDate")), "--", Convert.ToDateTime(rdr("PayDate")).ToString("yyyy/MM/dd"))
                            ' Both branches of If() are Decimal, so NULL formats as "0".
                            Dim amount As String = If(IsDBNull(rdr("Amount")), 0D, Convert.ToDecimal(rdr("Amount"))).ToString("#,0.##")
                            Dim status As String = rdr("Status").ToString()
                            ' Only an exact match with the one status text gets the green "paid"
                            ' style; every other value, including spacing variants, is styled as
                            ' unpaid.
                            Dim statusClass As String = If(status = "مدفوع", "paid", "unpaid")

                            installmentsHtml.AppendLine($"<tr class='compact-row'>
                        <td>{dueDate}</td>
                        <td>{payDate}</td>
                        <td>{amount}</td>
                        <td class='{statusClass}'>{status}</td>
                    </tr>")
                        End While
                    End Using
                End Using
            End Using

        Catch ex As Exception
            ' NavigateToString then shows only this red line in place of the report.
            Return $"<p style='color:red;'>خطأ في تحميل التقرير: {ex.Message}</p>"
        End Try
        ' Braces are doubled so the CSS blocks survive string interpolation, and doubled quotes
        ' build the onclick attribute. The @media print rule hides the .no-print buttons on paper
        ' and in the PDF from SendInvoiceToWhatsApp. The WhatsApp button posts 'sendToWhatsApp',
        ' which WebView2_WebMessageReceived listens for.
        Return $"
<!DOCTYPE html>
<html lang='ar' dir='rtl'>
<head>
    <meta charset='UTF-8'>
    <title>تقرير الاقساط</title>
    <style>
        body {{
            font-family: 'Arial', sans-serif;
            font-size: 10pt;
            line-height: 1.3;
            margin: 0;
            padding: 5mm;
            -webkit-print-color-adjust: exact;
            print-color-adjust: exact;
        }}
        @page {{ size: A4; margin: 5mm; }}
        @media print {{
            .no-print {{ display: none !important; }}
            body {{ padding: 0; margin: 0; }}
            table {{ page-break-inside: avoid !important; }}
        }}
        .header {{
            display: flex; justify-content: space-between; align-items: center;
            margin-bottom: 3mm; border-bottom: 1px solid #ddd; padding-bottom: 2mm;
        }}
        .company-name {{ font-size: 14pt; font-weight: bold; }}
        .report-title {{ font-size: 12pt; color: #555; }}
        .logo {{ height: 15mm; max-width: 40mm; object-fit: contain; }}
        .info-grid {{
            display: grid; grid-template-columns: repeat(auto-fit, minmax(60mm, 1fr));
            gap: 2mm; margin-bottom: 3mm; font-size: 9pt;
        }}
        table {{ width: 100%; border-collapse: collapse; font-size: 8pt; margin-bottom: 3mm; page-break-inside: avoid; }}
        th, td {{ border: 0.5pt solid #ddd; padding: 1mm 2mm; text-align: center; }}
        .compact-row td {{ padding: 0.5mm 1mm; }}
        .paid {{ color: #2e8b57; font-weight: bold; }}
        .unpaid {{ color: #d9534f; font-weight: bold; }}
        .summary {{ display: grid; grid-template-columns: repeat(3, 1fr); gap: 3mm; margin: 3mm 0; font-size: 9pt; page-break-inside: avoid; }}
        .signature-container {{ margin-top: 15mm; text-align: left; page-break-inside: avoid; direction: ltr; }}
        .signature-space {{ height: 20mm; width: 70mm; position: relative; }}
        .signature-line {{ border-top: 1px solid #333; width: 70mm; position: absolute; bottom: 5mm; left: 0; }}
        .signature-text {{ position: absolute; bottom: 0; left: 0; font-size: 12pt; padding-right: 5mm; background: white; }}
        .actions {{ display: flex; justify-content: center; gap: 5mm; margin-top: 5mm; }}
        .footer-note {{ margin-top: 3mm; padding: 2mm; font-size: 8pt; color: #666; text-align: center; border-top: 1px dashed #aaa; page-break-inside: avoid; }}
    </style>
</head>
<body>
    <div class='header'>
        <div>
            <div class='company-name'>{storeName}</div>
            <div class='report-title'>تقرير الأقساط - رقم الفاتورة {loanId}</div>
        </div>
        <img src='{logoUrl}' class='logo' alt='شعار المتجر'>
    </div>

    <div class='info-grid'>
        <div>
            <div><strong>اسم الزبون:</strong> {System.Net.WebUtility.HtmlEncode(customerName)}</div>
            <div><strong>الهاتف:</strong> {System.Net.WebUtility.HtmlEncode(customerPhone)}</div>
            <div><strong>العنوان:</strong> {System.Net.WebUtility.HtmlEncode(customerAddress)}</div>
        </div>
        <div>
            <div><strong>تاريخ الطباعة:</strong> {DateTime.Now:yyyy/MM/dd}</div>
            <div><strong>الوقت:</strong> {DateTime.Now:hh\:mm tt}</div>
            <div><strong>صفحة الفيسبوك:</strong> {facebookPage}</div>
        </div>
    </div>

    <div>تفاصيل المواد</div>
    <table>
        <thead>
            <tr><th>اسم المادة</th><th>العدد</th><th>سعر الوحدة</th><th>الإجمالي</th></tr>
        </thead>
        <tbody>{itemsHtml}</tbody>
    </table>

    <div>تفاصيل الأقساط</div>
    <table>
        <thead>
            <tr><th>تاريخ الاستحقاق</th><th>تاريخ الدفع</th><th>المبلغ المطلوب</th><th>الحالة</th></tr>
        </thead>
        <tbody>{installmentsHtml}</tbody>
    </table>

    <div class='summary'>
        <div><p><strong>إجمالي الاقساط</strong></p><p>{totalAmount:#,0.##} د.ع</p></div>
        <div><p><strong>المدفوع</strong></p><p>{loansReceivedAmount:#,0.##} د.ع</p></div>
        <div><p><strong>المتبقي</strong></p><p>{remainingAmount:#,0.##} د.ع</p></div>
    </div>

    <div class='footer-note'>{notesHtml}</div>

    <div class='signature-container'>
        <div class='signature-space'>
            <div class='signature-text'>التوقيع</div>
        </div>
    </div>


    <div class='actions no-print'>
        <button onclick='window.print()'
                style='background-color:#337ab7;color:white;padding:2mm 5mm;border:none;border-radius:3px;'>
            طباعة التقرير
        </button>
        <button onclick=""window.chrome.webview.postMessage('sendToWhatsApp')""
                style='background-color:#25d366;color:white;padding:2mm 5mm;border:none;border-radius:3px;'>
            إرسال عبر واتساب
        </button>
    </div>
</body>
</html>"
    End Function

    ''' <summary>
    ''' The order matters: the core must exist before handlers and host mapping are set up, and the
    ''' mapping must be in place before the page that refers to the virtual host is loaded.
    ''' </summary>
    Private Async Sub frmPrintLoanReport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Await WebView21.EnsureCoreWebView2Async()
            InitializeWebViewHandlers()
            Directory.CreateDirectory(assetsFolder)

            ' Allow lets the string-loaded page, which does not come from this host, request files
            ' from the assets folder.
            WebView21.CoreWebView2.SetVirtualHostNameToFolderMapping(
            "report.local", assetsFolder, CoreWebView2HostResourceAccessKind.Allow)
            WebView21.NavigateToString(GenerateLoanReportHtml())
        Catch ex As Exception
            MessageBox.Show("فشل في تحميل تقرير القسط: " & ex.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' A string posted from the page arrives as JSON with quotes around it, so Contains is used
    ''' rather than equality. Exceptions are caught here because one escaping an Async Sub would
    ''' surface as an unhandled error on the UI thread.
    ''' </summary>
    Private Async Sub WebView2_WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        Try
            ' تحقق من أن الرسالة تحتوي على طلب الإرسال
            If e.WebMessageAsJson?.Contains("sendToWhatsApp") = True Then
                ' إنشاء PDF ثم فتح واتساب
                Await SendInvoiceToWhatsApp()
            End If
        Catch ex As Exception
            MessageBox.Show("حدث خطأ أثناء معالجة الطلب: " & ex.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Runs in order: print the page to a PDF and check it, read the customer's phone, normalize
    ''' it, wait until the file is readable, then open the chat and the folder. Each failure shows a
    ''' message and stops before the later steps.
    ''' </summary>
    Private Async Function SendInvoiceToWhatsApp() As Task
        ' إعداد متغيرات الملف
        Dim invoicesFolder As String = "C:\Temp\WelbedorInvoices"
        If Not Directory.Exists(invoicesFolder) Then Directory.CreateDirectory(invoicesFolder)

        ' One file per loan, so sending the same loan again replaces its earlier PDF.
        Dim pdfFileName As String = $"Invoice_{loanId}.pdf"
        Dim pdfFilePath As String = Path.Combine(invoicesFolder, pdfFileName)

        Try
            ' تنظيف ملفات PDF قديمة
            If File.Exists(pdfFilePath) Then
                ' Removing the old file first means VerifyPdfFile cannot pass on a leftover file
                ' if the new print fails.
                File.Delete(pdfFilePath)
                Await Task.Delay(300)
            End If

            ' إنشاء ملف PDF
            Dim printSettings = WebView21.CoreWebView2.Environment.CreatePrintSettings()
            ' Backgrounds are printed, and the browser's own header and footer lines are left out
            ' of the PDF.
            printSettings.ShouldPrintBackgrounds = True
            printSettings.ShouldPrintHeaderAndFooter = False
            printSettings.Orientation = CoreWebView2PrintOrientation.Portrait

            ' Success is judged afterwards by VerifyPdfFile, not by the value this call returns.
            Await WebView21.CoreWebView2.PrintToPdfAsync(pdfFilePath, printSettings)
            Await Task.Delay(1000)

            If Not VerifyPdfFile(pdfFilePath) Then
                MessageBox.Show("فشل في التحقق من ملف PDF. الرجاء المحاولة مرة أخرى.", "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If
        Catch ex As Exception
            MessageBox.Show("فشل إنشاء ملف PDF: " & ex.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' جلب رقم هاتف الزبون من قاعدة البيانات
        Dim customerPhone As String = ""
        Try
            ' The phone is queried again because GenerateLoanReportHtml keeps its customer data in
            ' local variables.
            Using con As New SqlClient.SqlConnection(connectionString)
                con.Open()
                Dim sql As String = "
                    SELECT C.Phone
                    FROM Loans L
                    JOIN Customers C ON L.CustomerID = C.CustomerID
                    WHERE L.LoanID = @LoanID
                "
                Using cmd As New SqlClient.SqlCommand(sql, con)
                    cmd.Parameters.AddWithValue("@LoanID", loanId)
                    Dim result = cmd.ExecuteScalar()
                    If result IsNot Nothing AndAlso result IsNot DBNull.Value Then
                        customerPhone = result.ToString()
                    End If
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("فشل الحصول على رقم هاتف الزبون: " & ex.Message, "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        If String.IsNullOrWhiteSpace(customerPhone) Then
            MessageBox.Show("لا يوجد رقم هاتف مسجل للزبون", "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' Only the 11-digit "07" form or the 13-digit "9647" form passes; anything else stops
        ' here.
        Dim normalizedPhone As String = NormalizePhoneNumber(customerPhone)
        If normalizedPhone Is Nothing Then
            MessageBox.Show("رقم الهاتف غير صالح (يجب أن يبدأ بـ 07 ويتكون من 11 رقم)", "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' التحقق من أن الملف غير مقفول
        If Not WaitForFileAccess(pdfFilePath, 5) Then
            MessageBox.Show("الملف مقفول أو غير قابل للوصول. الرجاء المحاولة مرة أخرى.", "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' إظهار رسالة للمستخدم
        MessageBox.Show($"تم حفظ الملف في:{vbCrLf}{pdfFilePath}{vbCrLf}{vbCrLf}" &
                      "سيتم فتح واتساب في المتصفح..." & vbCrLf &
                      "الرجاء إرفاق الملف يدوياً من المكان المحفوظ",
                      "تم إنشاء الفاتورة", MessageBoxButtons.OK, MessageBoxIcon.Information)

        ' فتح واتساب في المتصفح
        Try
            ' Turns the local form into the international one without a plus, for example
            ' "07701234567" becomes "9647701234567".
            Dim iraqPhone As String = "964" & normalizedPhone.Substring(1)
            Dim whatsappUrl As String = $"https://web.whatsapp.com/send?phone={iraqPhone}"

            ' UseShellExecute makes the URL open in the default browser instead of being started
            ' as a program.
            Process.Start(New ProcessStartInfo(whatsappUrl) With {.UseShellExecute = True})
            Await Task.Delay(2000)

            ' Explorer opens the folder with the PDF selected, ready to drag into the chat or find
            ' in the attach dialog.
            Process.Start("explorer.exe", $"/select,""{pdfFilePath}""")

            MessageBox.Show("تم فتح واتساب والملف في نافذتين منفصلتين." & vbCrLf &
                          vbCrLf & "الخطوات:" & vbCrLf &
                          "1. سجل دخول واتساب (إذا لم تكن مسجل)" & vbCrLf &
                          "2. اضغط على أيقونة الإرفاق (📎)" & vbCrLf &
                          "3. اختر 'مستند' أو 'Document'" & vbCrLf &
                          "4. اختر الملف المحدد في النافذة الأخرى" & vbCrLf &
                          "5. اضغط إرسال",
                          "تعليمات الإرسال", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            ' Opening the chat failed, so the same link, built the same way, is shown for the user
            ' to open by hand, together with the file location.
            MessageBox.Show("فشل فتح واتساب تلقائياً." & vbCrLf &
                          "يمكنك فتح الرابط يدوياً:" & vbCrLf &
                          $"https://web.whatsapp.com/send?phone=964{normalizedPhone.Substring(1)}" & vbCrLf & vbCrLf &
                          "والملف محفوظ في:" & vbCrLf & pdfFilePath,
                          "ملاحظة", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Function

    ''' <summary>
    ''' Makes up to three attempts. Each one opens the chat, clicks attach, gives the file path to
    ''' the file input, adds an optional caption, waits for a preview, clicks send, and then waits
    ''' for a delivery tick. Returns True when a tick appears, or after a manual-send prompt and a
    ''' 30 s wait. Returns False on a DNS error or after the third failed attempt. Between attempts
    ''' it pauses and refreshes the page.
    ''' </summary>
    Private Async Function SendWhatsAppMessageWithFile(phone As String, filePath As String) As Task(Of Boolean)
        Dim maxRetries As Integer = 3
        Dim retryCount As Integer = 0

        While retryCount < maxRetries
            Dim shouldRetry As Boolean = False
            Try
                ' Initialize driver with optimized settings
                If driver Is Nothing Then
                    Dim service = ChromeDriverService.CreateDefaultService()
                    service.HideCommandPromptWindow = True

                    Dim options = New ChromeOptions()
                    ' A fixed profile folder keeps the login session between runs, so the QR login
                    ' is usually needed only once.
                    options.AddArgument("--user-data-dir=C:\Users\Public\WhatsAppSession")
                    options.AddArgument("--disable-notifications")
                    options.AddArgument("--disable-gpu")
                    options.AddArgument("--no-sandbox")

                    driver = New ChromeDriver(service, options)
                    driver.Navigate().GoToUrl("https://web.whatsapp.com")
                    ' The message box blocks until the user confirms, and a further 5 s is allowed
                    ' for the chat list to load.
                    MessageBox.Show("الرجاء تسجيل الدخول إلى واتساب ويب ثم اضغط موافق للمتابعة.", "تسجيل الدخول", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Await Task.Delay(5000)
                End If

                ' phone is expected in the 07 form; dropping the leading 0 and adding 964 gives
                ' the international number. An empty value throws here and counts as a failed
                ' attempt.
                Dim iraqPhone As String = $"964{phone.Substring(1)}"
                driver.Navigate().GoToUrl($"https://web.whatsapp.com/send?phone={iraqPhone}")
                Await Task.Delay(4000)

                ' Two icon variants are tried in order; a 12 s timeout throws and counts as a
                ' failed attempt.
                Dim attachButton = WaitAnyDisplayed(driver,
                    selectors:={
                        By.CssSelector("span[data-icon='plus-rounded']"),
                        By.CssSelector("span[data-icon='clip']")
                    },
                    timeoutSec:=12)
                AscendToClickable(attachButton).Click()
                Await Task.Delay(700)

                ' إرفاق الملف
                Dim fileInput = WaitForDocumentFileInput(driver, 12)
                ' Sending a path to a file input sets the file directly, without the operating
                ' system's file dialog.
                fileInput.SendKeys(filePath)
                Await Task.Delay(8000)

                ' إضافة رسالة
                Try
                    Dim messageInput = WaitAnyDisplayed(
                                    driver,
                                    selectors:={
                                        By.CssSelector("div[title='اكتب رسالة']"),
                                        By.CssSelector("div[title='Type a message']")
                                    },
                                    timeoutSec:=3
                                )
                    If messageInput IsNot Nothing Then
                        messageInput.SendKeys("مرحباً، إليك تفاصيل الفاتورة الخاصة بك.")
                    End If
                Catch
                End Try

                ' انتظار تحميل الملف
                Try
                    ' A preview must appear within 5 s. Otherwise the timeout is replaced by a
                    ' file-upload error that the outer handler counts as a failed attempt.
                    Dim wait = New WebDriverWait(driver, TimeSpan.FromSeconds(5))
                    wait.Until(Function(drv) As Boolean
                                   Dim previews = drv.FindElements(By.CssSelector(
                                        "div[data-testid='media-preview'], div[data-testid='document-preview'], span[data-icon='document']"))
                                   Return previews IsNot Nothing AndAlso previews.Count > 0
                               End Function)
                    Await Task.Delay(2000)


                Catch ex As Exception
                    Throw New Exception("فشل تحميل الملف في واتساب. الملف قد يكون غير مدعوم.")
                End Try

                ' إرسال الرسالة
                Dim sendButtonMissing As Boolean = False
                Try
                    Dim sendButton = WaitForSendButton(driver, 15)
                    If sendButton IsNot Nothing Then
                        sendButton.Click()
                    Else
                        sendButtonMissing = True
                    End If
                Catch ex As Exception
                    sendButtonMissing = True
                End Try

                If sendButtonMissing Then
                    MessageBox.Show("لم يتم العثور على زر الإرسال." & vbCrLf &
                    "الرجاء الضغط على زر الإرسال يدوياً في واتساب.",
                    "إرسال يدوي", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Await Task.Delay(30000)
                    Return True
                End If

                ' Any of the three tick icons counts as sent. None within 12 s throws a timeout,
                ' which is handled as a failed attempt.
                Dim sentWait = New WebDriverWait(driver, TimeSpan.FromSeconds(12))
                Dim sentResult = sentWait.Until(
                    Function(drv)

                        Return drv.FindElements(By.XPath("//span[@data-icon='msg-check' or @data-icon='msg-dblcheck' or @data-icon='msg-dblcheck-ack']")).FirstOrDefault()
                    End Function)

                If sentResult IsNot Nothing Then
                    Return True
                Else
                    Throw New Exception("لم يتم العثور على أيقونة تأكيد الإرسال.")
                End If

            Catch ex As OpenQA.Selenium.WebDriverException When ex.Message IsNot Nothing AndAlso ex.Message.Contains("net::ERR_NAME_NOT_RESOLVED")
                MessageBox.Show("حدث خطأ في الاتصال بالإنترنت أثناء فتح واتساب.", "خطأ اتصال", MessageBoxButtons.OK, MessageBoxIcon.Error)
                SafeResetDriver()
                Return False
            Catch ex As Exception
                ' Any other failure uses up one attempt; the third one reports the last error,
                ' discards the browser and returns False.
                retryCount += 1
                shouldRetry = retryCount < maxRetries
                If Not shouldRetry Then
                    MessageBox.Show($"فشل إرسال الملف بعد {maxRetries} محاولات." & vbCrLf &
                              $"التفاصيل: {ex.Message}",
                              "خطأ", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    SafeResetDriver()
                    Return False
                End If
            End Try

            ' Before the next attempt it waits 3 s and reloads the page. If the reload fails, the
            ' driver is reset so the next attempt starts a new browser and asks for login again.
            If shouldRetry Then
                Await Task.Delay(3000)

                Try
                    If driver IsNot Nothing Then
                        driver.Navigate().Refresh()
                        Await Task.Delay(4000)
                    End If
                Catch
                    SafeResetDriver()
                End Try
            End If
        End While

        Return False
    End Function

End Class
