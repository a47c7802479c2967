Imports System.Net
Imports System.Text.Json

''' <summary>
''' Items and stock (J12–J15) and cash sales (J28–J32), through the dashboard's sidebar after a
''' free trial, with the checks they rest on: required fields, duplicates, stock guards, escaping.
''' </summary>
Public Class ItemsSalesTests
    Inherits ProgramTest

    ' ---- Helpers ----

    ''' <summary>From the login page to the dashboard with a free trial.</summary>
    Private Sub Dashboard()
        ' The login message travels as a quoted JSON string whose content is itself JSON, hence
        ' the doubled and backslashed quotes; the login page line is awaited first so the trial is
        ' only sent once the login form has written its page.
        StartProgram()
        WaitForLine("[frmLogin] page: ")
        Send("frmLogin ""{\""action\"":\""trial\""}""").Wait()
        ' The dashboard page line is awaited before returning, so every test begins with the
        ' sidebar ready to take a click.
        OpenForm(Of frmDashboard)()
        WaitForLine("[frmDashboard] page: ")
    End Sub

    ''' <summary>Clicks the sidebar item id, waits for the form T and returns its page.</summary>
    Private Function Open(Of T As Form)(id As String, pageName As String) As String
        ' The sidebar id is sent as a quoted JSON string, and the Send task is awaited before
        ' OpenForm(Of T) looks for the form it opens. pageName is separate from T because a form's
        ' printed name can differ from its type: frm_materials prints its lines under "Form1".
        Send("frmDashboard """ & id & """").Wait()
        OpenForm(Of T)()
        ' WaitForLine hands back the whole "[name] page: path" line, and PageOf turns it into the
        ' page text.
        Return PageOf(WaitForLine("[" & pageName & "] page: "))
    End Function

    ''' <summary>The page's submitForm message for an item.</summary>
    Private Shared Function ItemMessage(action As String, name As String, barcode As String, quantity As String,
                                        Optional id As Integer = 0, Optional originalQuantity As Integer = 0, Optional purchasePrice As String = "900") As String
        ' quantity and purchasePrice go in unquoted, so a test can send raw JSON tokens such as
        ' null or -1. name, barcode and action are quoted but not escaped, so they must not hold a
        ' double quote. The defaults id 0 and originalQuantity 0 fit an insert. For example,
        ' ItemMessage("insert", "ثلاجة", "111", "5") yields quantity 5 and purchasePrice 900.
        Return $"{{""id"":{id},""name"":""{name}"",""barcode"":""{barcode}"",""quantity"":{quantity},""originalQuantity"":{originalQuantity},""purchasePrice"":{purchasePrice},""cashSalePrice"":1100,""salePrice"":1200,""supplier"":""المورد"",""notes"":"""",""action"":""{action}""}}"
    End Function

    ''' <summary>The page's postSave message; lines are "id:name:quantity:price".</summary>
    Private Shared Function SaleMessage(action As String, customer As String, ParamArray lines As String()) As String
        ' Each line splits on ':' into id, name, quantity and price, so a name holding a colon
        ' would shift the fields.
        Dim items = lines.Select(Function(l) l.Split(":"c)).ToList()
        ' The total is the sum of quantity × price per line: "1:ثلاجة:2:1100" gives 2 × 1100 =
        ' 2200, the TotalAmount J28 expects. CDec and the interpolated total both follow the
        ' current culture.
        Dim total = items.Sum(Function(p) CDec(p(2)) * CDec(p(3)))
        ' The sale date is today, formatted yyyy-MM-dd through the current culture's calendar. The
        ' lines are written as JSON objects with name quoted but not escaped.
        Return $"{{""action"":""{action}"",""data"":{{""customerName"":""{customer}"",""customerPhone"":""0770"",""saleDate"":""{DateTime.Today:yyyy-MM-dd}"",""items"":[" &
            String.Join(",", items.Select(Function(p) $"{{""id"":{p(0)},""name"":""{p(1)}"",""quantity"":{p(2)},""price"":{p(3)}}}")) &
            $"],""totalAmount"":{total}}}}}"
    End Function

    ''' <summary>A page the stand-in wrote, from its printed line.</summary>
    Private Shared Function PageOf(line As String) As String
        ' The file path is everything after the last space, so a title before it may contain
        ' spaces (as in the invoice view line) but the path itself must not.
        Return File.ReadAllText(line.Substring(line.LastIndexOf(" "c) + 1))
    End Function

    ''' <summary>The html of the last updateSales message the sales list got, decoded.</summary>
    Private Function LastSalesRows() As String
        ' Last picks the newest message frmSalesView printed, so after a filter, search or refresh
        ' the rows are that action's reply. Repeated calls without a new Send read the same line.
        Dim line = Printed().Last(Function(l) l.StartsWith("[frmSalesView] message: "))
        Using doc = JsonDocument.Parse(line.Substring("[frmSalesView] message: ".Length))
            Assert.Equal("updateSales", doc.RootElement.GetProperty("action").GetString())
            ' The html is decoded so tests can compare Arabic cells and tags as plain text.
            Return WebUtility.HtmlDecode(doc.RootElement.GetProperty("data").GetProperty("html").GetString())
        End Using
    End Function

    ''' <summary>
    ''' Writes straight into add_item with fixed prices 900, 1100 and 1200, without changing any
    ''' sale. The name and barcode sit inside single-quoted SQL literals, so they must not hold an
    ''' apostrophe. The tests rely on the first seeded item getting id 1.
    ''' </summary>
    Private Sub SeedItem(name As String, barcode As String, quantity As Integer)
        Sql($"INSERT INTO add_item (materialName, barcode, quantity, purchasePrice, cashSalePrice, salePrice) VALUES ('{name}', '{barcode}', {quantity}, 900, 1100, 1200)")
    End Sub

    ''' <summary>A sale already saved (stock already taken) of quantity of item 1 on date.</summary>
    Private Sub SeedSale(customer As String, saleDate As DateTime, quantity As Integer)
        ' last_insert_rowid() ties the SalesItems row to the Sales row just inserted, so both
        ' statements must run in one Sql call. The line is always item 1 at 1100 with cost 900,
        ' and TotalAmount is quantity × 1100: for example, 2 gives 2200. add_item is left
        ' unchanged.
        Sql($"INSERT INTO Sales (CustomerName, CustomerPhone, SaleDate, TotalAmount) VALUES ('{customer}', '0770', '{saleDate:yyyy-MM-dd}', {quantity * 1100});
              INSERT INTO SalesItems (SaleID, ItemID, MaterialName, Quantity, UnitPrice, PurchasePrice) VALUES (last_insert_rowid(), 1, 'ثلاجة', {quantity}, 1100, 900);")
    End Sub

    ''' <summary>Opens the sales list and, from it, the sale for editing.</summary>
    Private Function EditSale(id As Integer) As frmSaleEntry
        ' Waiting for the recalculateTotalAmount script line means the loaded sale has reached the
        ' page before a test posts a save to the edit form.
        Open(Of frmSalesView)("print-sale", "frmSalesView")
        Send("frmSalesView {""action"":""editInvoice"",""data"":{""id"":" & id & "}}").Wait()
        Dim form = OpenForm(Of frmSaleEntry)()
        WaitForLine("[frmSaleEntry] script: recalculateTotalAmount();")
        Return form
    End Function

    ' ---- Items (J12–J15) ----

    <Fact>
    Public Sub J12_Add_item_stores_it_and_lists_it_on_the_rebuilt_page()
        Dashboard()
        Open(Of frm_add_item)("add-item", "frm_add_item")
        ' The Send is not awaited until after the box is answered, because the save shows a
        ' message box and does not finish while the box is open.
        Dim save = Send("frm_add_item " & ItemMessage("insert", "ثلاجة", "111", "5"))
        Assert.Equal("نجاح: ✅ تمت إضافة المادة بنجاح", AnswerMessageBox())
        save.Wait()
        ' Sql returns each row as its columns joined with '|'; the supplier comes from the fixed
        ' value in ItemMessage.
        Assert.Equal({"ثلاجة|111|5|900|1100|1200|المورد"}, Sql("SELECT materialName, barcode, quantity, purchasePrice, cashSalePrice, salePrice, supplier FROM add_item"))
        Dim pages = Printed().Where(Function(l) l.StartsWith("[frm_add_item] page: ")).ToList()
        ' There are two page lines: the one written on opening, and the one written when the list
        ' is rebuilt after the insert.
        Assert.Equal(2, pages.Count)
        ' The new item shows up in the rebuilt page's data-name attribute, HTML-encoded.
        Assert.Contains("data-name=""" & WebUtility.HtmlEncode("ثلاجة") & """", PageOf(pages.Last()))
    End Sub

    <Fact>
    Public Sub J13_Edit_item_saves_the_new_values()
        Dashboard()
        SeedItem("ثلاجة", "111", 5)
        Open(Of frm_add_item)("add-item", "frm_add_item")
        ' originalQuantity 5 matches the stored quantity, so the new quantity 7 is taken along
        ' with the new name, barcode and price 950.
        Dim save = Send("frm_add_item " & ItemMessage("update", "ثلاجة كبيرة", "112", "7", id:=1, originalQuantity:=5, purchasePrice:="950"))
        Assert.Equal("نجاح: ✅ تم تحديث المادة بنجاح", AnswerMessageBox())
        save.Wait()
        Assert.Equal({"ثلاجة كبيرة|112|7|950"}, Sql("SELECT materialName, barcode, quantity, purchasePrice FROM add_item"))
    End Sub

    <Fact>
    Public Sub J14_Delete_item_removes_it()
        Dashboard()
        SeedItem("ثلاجة", "111", 5)
        SeedItem("غسالة", "222", 2)
        Dim page = Open(Of frm_add_item)("add-item", "frm_add_item")
        ' The page offers a delete for item 1 before the delete message is posted.
        Assert.Contains("onclick='deleteItem(1)'", page)
        Dim delete = Send("frm_add_item {""action"":""delete"",""id"":1}")
        Assert.Equal("نجاح: ✅ تم حذف المادة بنجاح", AnswerMessageBox())
        delete.Wait()
        ' Only the second seeded item remains.
        Assert.Equal({"غسالة"}, Sql("SELECT materialName FROM add_item"))
    End Sub

    <Fact>
    Public Sub J15_Materials_list_gets_the_products_after_the_page_loads()
        Dashboard()
        SeedItem("ثلاجة", "111", 5)
        SeedItem("غسالة", "222", 2)
        ' frm_materials prints its lines as "Form1", hence the separate page name.
        Open(Of frm_materials)("materials", "Form1")
        ' The products do not come in the page; they arrive afterwards as the JSON argument of a
        ' loadProducts(...) script call.
        Dim script = WaitForLine("[Form1] script: loadProducts(")
        ' Removing the prefix and the trailing ')' leaves the JSON array, which ends in ']' so
        ' TrimEnd stops there.
        Dim json = script.Substring("[Form1] script: loadProducts(".Length).TrimEnd(")"c)
        Using doc = JsonDocument.Parse(json)
            ' "0.##" formats 5 and 5.00 alike as "5", so the check does not depend on how the
            ' program writes decimals.
            Dim products = doc.RootElement.EnumerateArray().Select(Function(p) p.GetProperty("name").GetString() & "|" & p.GetProperty("quantity").GetDecimal().ToString("0.##") & "|" & p.GetProperty("salePrice").GetDecimal().ToString("0.##")).ToList()
            Assert.Equal({"ثلاجة|5|1200", "غسالة|2|1200"}, products)
        End Using
    End Sub

    <Fact>
    Public Sub Item_checks_refuse_a_blank_name_an_unreadable_number_and_negative_values()
        Dashboard()
        Open(Of frm_add_item)("add-item", "frm_add_item")
        ' Each case pairs a message with the alert it must raise: a whitespace-only name, a JSON
        ' null quantity, a negative purchase price, and a negative quantity.
        For Each c In {(ItemMessage("insert", "   ", "", "5"), "تنبيه: اكتب اسم المادة."),
                       (ItemMessage("insert", "ثلاجة", "", "null"), "تنبيه: اكتب رقماً صحيحاً في حقل (الكمية)."),
                       (ItemMessage("insert", "ثلاجة", "", "5", purchasePrice:="-1"), "تنبيه: الأسعار لا تكون بالسالب."),
                       (ItemMessage("insert", "ثلاجة", "", "-2"), "تنبيه: الكمية لا تكون بالسالب.")}
            Dim save = Send("frm_add_item " & c.Item1)
            Assert.Equal(c.Item2, AnswerMessageBox())
            save.Wait()
        Next
        ' None of the four refused inserts left a row.
        Assert.Empty(Sql("SELECT id FROM add_item"))
    End Sub

    <Fact>
    Public Sub Duplicate_names_and_barcodes_are_refused_or_merged_only_when_confirmed()
        Dashboard()
        SeedItem("ثلاجة", "111", 5)
        SeedItem("غسالة", "222", 2)
        Open(Of frm_add_item)("add-item", "frm_add_item")
        ' Adding: another item's barcode is refused; the same name asks before adding the quantity.
        Dim save = Send("frm_add_item " & ItemMessage("insert", "مكواة", "111", "1"))
        ' Barcode 111 belongs to item 1, so a new item using it is refused before any question is
        ' asked.
        Assert.StartsWith("تنبيه: الباركود مستخدم للمادة (ثلاجة).", AnswerMessageBox())
        save.Wait()
        save = Send("frm_add_item " & ItemMessage("insert", "ثلاجة", "111", "3", purchasePrice:="950"))
        ' The same name with an existing item asks first. Answering No leads to a second, cancel
        ' box, so two boxes are answered before the save finishes.
        Assert.StartsWith("تنبيه: ⚠️ المادة (ثلاجة) موجودة مسبقًا وكميتها 5،", AnswerMessageBox("No"))
        Assert.Equal("إلغاء: ❌ لم يتم تنفيذ أي عملية.", AnswerMessageBox())
        save.Wait()
        ' After the No, item 1 keeps quantity 5 and cost 900.
        Assert.Equal("ثلاجة|5|900", Sql("SELECT materialName, quantity, purchasePrice FROM add_item WHERE id = 1").Single())
        save = Send("frm_add_item " & ItemMessage("insert", "ثلاجة", "111", "3", purchasePrice:="950"))
        AnswerMessageBox("Yes")
        Assert.Equal("نجاح: ✅ تم تحديث المادة وإضافة الكمية.", AnswerMessageBox())
        save.Wait()
        ' After the Yes, the quantity is merged, 5 + 3 = 8, and the sent purchase price 950
        ' replaces 900.
        Assert.Equal("ثلاجة|8|950", Sql("SELECT materialName, quantity, purchasePrice FROM add_item WHERE id = 1").Single())
        ' Editing: another item's name or barcode is refused.
        save = Send("frm_add_item " & ItemMessage("update", "ثلاجة", "222", "2", id:=2, originalQuantity:=2))
        Assert.Equal("تنبيه: توجد مادة أخرى بنفس الاسم. لم يحفظ شيء.", AnswerMessageBox())
        save.Wait()
        save = Send("frm_add_item " & ItemMessage("update", "غسالة", "111", "2", id:=2, originalQuantity:=2))
        Assert.Equal("تنبيه: الباركود مستخدم لمادة أخرى. لم يحفظ شيء.", AnswerMessageBox())
        save.Wait()
        Assert.Equal({"1|ثلاجة|111", "2|غسالة|222"}, Sql("SELECT id, materialName, barcode FROM add_item ORDER BY id"))
    End Sub

    <Fact>
    Public Sub Editing_an_item_keeps_stock_that_moved_since_it_was_opened()
        Dashboard()
        SeedItem("ثلاجة", "111", 10)
        Open(Of frm_add_item)("add-item", "frm_add_item")
        ' A sale takes 2 while the item is open at 10.
        Sql("UPDATE add_item SET quantity = 8")
        ' The quantity sent (15) differs from originalQuantity (10), and the stored 8 differs from
        ' 10 too, so the whole update is refused, naming 8 as the current stock.
        Dim save = Send("frm_add_item " & ItemMessage("update", "ثلاجة", "111", "15", id:=1, originalQuantity:=10, purchasePrice:="950"))
        Assert.Equal("تنبيه: كمية المادة تغيرت بعد فتحها، والمتوفر الآن 8. لم يحفظ شيء. افتح المادة من جديد.", AnswerMessageBox())
        save.Wait()
        ' Neither the quantity nor the price 950 was stored.
        Assert.Equal("8|900", Sql("SELECT quantity, purchasePrice FROM add_item").Single())
        ' The quantity left as opened: the other fields are saved and the stored quantity stays.
        save = Send("frm_add_item " & ItemMessage("update", "ثلاجة", "111", "10", id:=1, originalQuantity:=10, purchasePrice:="950"))
        Assert.Equal("نجاح: ✅ تم تحديث المادة بنجاح", AnswerMessageBox())
        save.Wait()
        ' The price 950 is saved while the quantity stays at the stored 8, not the 10 the page
        ' sent.
        Assert.Equal("8|950", Sql("SELECT quantity, purchasePrice FROM add_item").Single())
    End Sub

    <Fact>
    Public Sub A_sold_item_cannot_be_deleted()
        Dashboard()
        SeedItem("ثلاجة", "111", 3)
        ' The seeded sale's line points at item 1, so the delete fails. Only the start of the box
        ' is checked, since the rest carries the error's own text.
        SeedSale("علي", DateTime.Today, 2)
        Open(Of frm_add_item)("add-item", "frm_add_item")
        Dim delete = Send("frm_add_item {""action"":""delete"",""id"":1}")
        Assert.StartsWith("خطأ: ❌ خطأ أثناء العملية: ", AnswerMessageBox())
        delete.Wait()
        Assert.Equal({"ثلاجة"}, Sql("SELECT materialName FROM add_item"))
    End Sub

    ' ---- Cash sales (J28–J32) ----

    <Fact>
    Public Sub J28_New_cash_sale_is_saved_and_takes_the_stock()
        Dashboard()
        SeedItem("ثلاجة", "111", 5)
        Open(Of frmSaleEntry)("sale-entry", "frmSaleEntry")
        ' A plain save shows no box; it answers the page with a resetForm message instead.
        Send("frmSaleEntry " & SaleMessage("saveSale", "علي", "1:ثلاجة:2:1100")).Wait()
        Assert.Equal({"1|علي|0770|" & DateTime.Today.ToString("yyyy-MM-dd") & "|2200"}, Sql("SELECT SaleID, CustomerName, CustomerPhone, SaleDate, TotalAmount FROM Sales"))
        ' The line's PurchasePrice 900 is copied from the item at the time of the sale.
        Assert.Equal({"1|1|ثلاجة|2|1100|900"}, Sql("SELECT SaleID, ItemID, MaterialName, Quantity, UnitPrice, PurchasePrice FROM SalesItems"))
        ' 5 in stock − 2 sold = 3.
        Assert.Equal("3", Sql("SELECT quantity FROM add_item").Single())
        Dim reset = WaitForLine("[frmSaleEntry] message: ")
        Using doc = JsonDocument.Parse(reset.Substring("[frmSaleEntry] message: ".Length))
            Assert.Equal("resetForm", doc.RootElement.GetProperty("action").GetString())
            Assert.Equal("✅ تم حفظ الفاتورة بنجاح", doc.RootElement.GetProperty("message").GetString())
            ' The refreshed stock rows show 3; the pattern also accepts a decimal form such as
            ' 3.00.
            Assert.Matches("<td>3(\.0+)?</td>", doc.RootElement.GetProperty("stockRows").GetString())
        End Using
    End Sub

    <Fact>
    Public Sub J29_Save_and_print_opens_the_report_of_the_new_sale()
        Dashboard()
        SeedItem("ثلاجة", "111", 5)
        Open(Of frmSaleEntry)("sale-entry", "frmSaleEntry")
        ' Reports left open by earlier tests are not this one.
        Dim earlier = OnUi(Function() Application.OpenForms.OfType(Of frmPrintSaleReport)().ToList())
        Dim save = Send("frmSaleEntry " & SaleMessage("saveAndPrintSale", "حسن", "1:ثلاجة:1:1100"))
        Dim report As frmPrintSaleReport = Nothing
        WaitFor(Function()
                    ' A report counts only once it is visible and was not in the earlier list.
                    report = Application.OpenForms.OfType(Of frmPrintSaleReport)().FirstOrDefault(Function(f) f.Visible AndAlso Not earlier.Contains(f))
                    Return report IsNot Nothing
                End Function, "the new sale's report")
        Dim page = PageOf(WaitForLine("[frmPrintSaleReport] page: "))
        Assert.Contains("<strong>رقم الفاتورة:</strong> 1<br>", page)
        Assert.Contains(WebUtility.HtmlEncode("حسن"), page)
        ' The expected price uses "#,0.##" in the current culture, so 1100 is expected with its
        ' group separator.
        Assert.Contains("<td>1</td><td>" & 1100.ToString("#,0.##") & "</td>", page)
        ' The report is closed before the save's final box is answered, which is the order the
        ' save shows them.
        OnUi(Sub() report.Close())
        Assert.Equal("تنبيه: ✅ تم حفظ وطباعة الفاتورة بنجاح", AnswerMessageBox())
        save.Wait()
        ' 5 in stock − 1 sold = 4.
        Assert.Equal("4", Sql("SELECT quantity FROM add_item").Single())
    End Sub

    <Fact>
    Public Sub J30_Edit_a_sale_from_the_sales_list()
        Dashboard()
        ' The 8 in stock already reflects the 2 taken by the seeded sale.
        SeedItem("ثلاجة", "111", 8)
        SeedSale("علي", DateTime.Today, 2)
        Dim entry = EditSale(1)
        ' The loaded line reaches the page as addToSaleFromData(id, JSON name, quantity 2, price
        ' 1100). All printed lines are joined so the call can be found wherever it was printed.
        Assert.Contains("[frmSaleEntry] script: addToSaleFromData(1, " & JsonSerializer.Serialize("ثلاجة") & ", 2, 1100", String.Join(vbLf, Printed()))
        ' The edit changes the quantity to 3 at 1000, giving a total of 3000.
        Send("frmSaleEntry " & SaleMessage("saveSale", "علي حسن", "1:ثلاجة:3:1000")).Wait()
        ' Unlike a new sale, which resets its form, an edit closes the entry form once it is
        ' saved.
        WaitFor(Function() entry.IsDisposed, "the edit form to close")
        Assert.Equal({"1|علي حسن|3000"}, Sql("SELECT SaleID, CustomerName, TotalAmount FROM Sales"))
        Assert.Equal({"1|3|1000"}, Sql("SELECT SaleID, Quantity, UnitPrice FROM SalesItems"))
        ' The old 2 return and the new 3 are taken: 8 + 2 − 3 = 7.
        Assert.Equal("7", Sql("SELECT quantity FROM add_item").Single())
    End Sub

    <Fact>
    Public Sub J31_Sales_list_shows_this_month_and_filters_searches_and_refreshes()
        Dashboard()
        SeedItem("ثلاجة", "111", 10)
        ' There are three sales: one today, one in a past month, and one on the last day of this
        ' month.
        SeedSale("علي", DateTime.Today, 1)
        SeedSale("حسن", New DateTime(2024, 3, 10), 2)
        SeedSale("سعد", New DateTime(Date.Today.Year, Date.Today.Month, 1).AddMonths(1).AddDays(-1), 1)
        ' Both at 15:00 on the last day of a range: the filter's and this month's.
        Sql("UPDATE Sales SET SaleDate = SaleDate || ' 15:00:00' WHERE SaleID > 1")
        ' The default list holds this month only, so sale 2 from the past month is absent.
        Dim page = WebUtility.HtmlDecode(Open(Of frmSalesView)("print-sale", "frmSalesView"))
        Assert.Contains("<td>علي</td>", page)
        Assert.Contains("<td>سعد</td>", page)
        Assert.DoesNotContain("<td>حسن</td>", page)
        ' The filter's range ends on sale 2's date, and its reply replaces the rows with that
        ' range's sales only.
        Send("frmSalesView {""action"":""filterSales"",""data"":{""fromDate"":""2024-03-01"",""toDate"":""2024-03-10""}}").Wait()
        Assert.Contains("<td>حسن</td>", LastSalesRows())
        Assert.DoesNotContain("<td>علي</td>", LastSalesRows())
        ' The search text is a prefix of sale 1's customer and matches neither other customer.
        Send("frmSalesView {""action"":""searchCustomer"",""data"":{""text"":""عل""}}").Wait()
        Assert.Contains("<td>علي</td>", LastSalesRows())
        Assert.DoesNotContain("<td>حسن</td>", LastSalesRows())
        ' Refresh brings back this month's list, which leaves sale 2 out again.
        Send("frmSalesView {""action"":""refreshSales""}").Wait()
        Assert.Contains("viewInvoice(1)", LastSalesRows())
        Assert.DoesNotContain("viewInvoice(2)", LastSalesRows())
    End Sub

    <Fact>
    Public Sub Prices_and_totals_reach_the_pages_with_a_decimal_point_on_a_machine_with_a_decimal_comma()
        Dashboard()
        ' The message is built before the culture changes, so CDec, the total and the date use the
        ' culture in effect before ps-AF's decimal comma and Hijri calendar.
        Dim sale = SaleMessage("saveSale", "حسن", "1:ثلاجة:1:1100.25")
        ' ps-AF writes 1234.5 as "1.234,5" and has a Hijri calendar.
        UseCulture("ps-AF")
        ' The sale price 1100.25 and the total 1234.5 have fractional parts, so a comma-writing
        ' culture would show up in the pages.
        Sql("INSERT INTO add_item (materialName, barcode, quantity, purchasePrice, cashSalePrice, salePrice) VALUES ('ثلاجة', '111', 5, 900, 1100.25, 1200);
             INSERT INTO Sales (CustomerName, CustomerPhone, SaleDate, TotalAmount) VALUES ('علي', '0770', '2024-03-10', 1234.5);
             INSERT INTO SalesItems (SaleID, ItemID, MaterialName, Quantity, UnitPrice, PurchasePrice) VALUES (1, 1, 'ثلاجة', 1, 1234.5, 900);")
        ' Both the items page and the sale entry's stock rows must write 1100.25 with a point.
        Assert.Contains("<td>1100.25</td>", Open(Of frm_add_item)("add-item", "frm_add_item"))
        Assert.Contains("<td>1100.25</td>", Open(Of frmSaleEntry)("sale-entry", "frmSaleEntry"))
        Send("frmSaleEntry " & sale).Wait()
        ' The stored sale date is the Gregorian date in yyyy-MM-dd, not a date from the Hijri
        ' calendar.
        Assert.Equal({Date.Today.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)}, Sql("SELECT SaleDate FROM Sales WHERE CustomerName = 'حسن'"))
        Open(Of frmSalesView)("print-sale", "frmSalesView")
        Send("frmSalesView {""action"":""filterSales"",""data"":{""fromDate"":""2024-03-01"",""toDate"":""2024-03-10""}}").Wait()
        ' The list's total carries a group comma and a decimal point, whatever the machine's
        ' culture.
        Assert.Contains("<td>1,234.5</td>", LastSalesRows())
    End Sub

    <Fact>
    Public Sub J31_View_and_print_an_invoice_from_the_sales_list()
        Dashboard()
        SeedItem("ثلاجة", "111", 10)
        SeedSale("علي", DateTime.Today, 2)
        Open(Of frmSalesView)("print-sale", "frmSalesView")
        Send("frmSalesView {""action"":""viewInvoice"",""data"":{""id"":1}}").Wait()
        ' The invoice view prints under an empty form name, followed by its title; PageOf still
        ' finds the path after the last space.
        Dim view = WebUtility.HtmlDecode(PageOf(WaitForLine("[] page: تفاصيل الفاتورة ")))
        Assert.Contains("تفاصيل الفاتورة رقم 1", view)
        Assert.Contains("<td>ثلاجة</td>", view)
        Send("frmSalesView {""action"":""printInvoice"",""data"":{""id"":1}}").Wait()
        ' Printing opens a frmPrintSaleReport whose page holds the customer and the sold line.
        OpenForm(Of frmPrintSaleReport)()
        Dim report = WebUtility.HtmlDecode(PageOf(WaitForLine("[frmPrintSaleReport] page: ")))
        Assert.Contains("<strong>اسم الزبون:</strong> علي<br>", report)
        Assert.Contains("<td>ثلاجة</td><td>2</td>", report)
    End Sub

    <Fact>
    Public Sub J32_Delete_a_sale_returns_its_stock_only_when_confirmed()
        Dashboard()
        SeedItem("ثلاجة", "111", 3)
        SeedSale("علي", DateTime.Today, 2)
        Open(Of frmSalesView)("print-sale", "frmSalesView")
        Dim delete = Send("frmSalesView {""action"":""deleteInvoice"",""data"":{""id"":1}}")
        ' Answering No leaves the sale in place.
        Assert.StartsWith("تأكيد الحذف: ⚠️ هل أنت متأكد من حذف الفاتورة رقم 1؟", AnswerMessageBox("No"))
        delete.Wait()
        Assert.Equal(1, Sql("SELECT SaleID FROM Sales").Count)
        delete = Send("frmSalesView {""action"":""deleteInvoice"",""data"":{""id"":1}}")
        AnswerMessageBox("Yes")
        ' The Yes is followed by a second box reporting success, so two boxes are answered for one
        ' delete.
        Assert.Equal("نجاح: ✅ تم حذف الفاتورة بنجاح وتم إرجاع جميع المواد إلى المخزن", AnswerMessageBox())
        delete.Wait()
        Assert.Empty(Sql("SELECT SaleID FROM Sales UNION ALL SELECT SaleID FROM SalesItems"))
        ' The 2 sold come back: 3 + 2 = 5.
        Assert.Equal("5", Sql("SELECT quantity FROM add_item").Single())
    End Sub

    <Fact>
    Public Sub A_sale_beyond_the_stock_or_with_a_forged_quantity_saves_nothing()
        Dashboard()
        SeedItem("ثلاجة", "111", 5)
        SeedItem("غسالة", "222", 1)
        Open(Of frmSaleEntry)("sale-entry", "frmSaleEntry")
        ' The first line fits; the second does not, so the first one's stock comes back too.
        Dim save = Send("frmSaleEntry " & SaleMessage("saveSale", "علي", "1:ثلاجة:2:1100", "2:غسالة:3:600"))
        Assert.Equal("خطأ: ❌ فشل في الحفظ: الكمية في المخزن لا تكفي للمادة (غسالة). المتوفر: 1، المطلوب: 3", AnswerMessageBox())
        save.Wait()
        ' A quantity of 0 is refused as invalid before any stock check.
        save = Send("frmSaleEntry " & SaleMessage("saveSale", "علي", "1:ثلاجة:0:1100"))
        Assert.Equal("خطأ: ❌ فشل في الحفظ: كمية أو سعر المادة (ثلاجة) غير صالح.", AnswerMessageBox())
        save.Wait()
        ' Each refused save tells the page saveFailed, once per attempt.
        Assert.Equal(2, Printed().Count(Function(l) l = "[frmSaleEntry] message: {""action"":""saveFailed""}"))
        Assert.Empty(Sql("SELECT SaleID FROM Sales UNION ALL SELECT SaleID FROM SalesItems"))
        ' Both items keep their seeded stock, so nothing from the first line was kept.
        Assert.Equal({"5", "1"}, Sql("SELECT quantity FROM add_item ORDER BY id"))
    End Sub

    <Fact>
    Public Sub Editing_a_sale_rebalances_stock_and_keeps_the_line_cost()
        Dashboard()
        SeedItem("ثلاجة", "111", 3)
        ' The 3 in stock already reflect the 5 taken by the seeded sale.
        SeedSale("علي", DateTime.Today, 5)
        ' The item's purchase price changes after the sale; the sold line keeps its own cost.
        Sql("UPDATE add_item SET purchasePrice = 950")
        ' 5 come back (8 in stock), so 9 is more than there is: nothing changes, the form stays open.
        Dim entry = EditSale(1)
        ' The sale's own 5 count back, so 3 + 5 = 8 is available, and 9 is refused with those
        ' figures.
        Dim save = Send("frmSaleEntry " & SaleMessage("saveSale", "علي", "1:ثلاجة:9:1100"))
        Assert.Equal("خطأ: ❌ فشل في الحفظ: الكمية في المخزن لا تكفي للمادة (ثلاجة). المتوفر: 8، المطلوب: 9", AnswerMessageBox())
        save.Wait()
        ' The refusal leaves the stock and the line just as they were.
        Assert.Equal("3", Sql("SELECT quantity FROM add_item").Single())
        Assert.Equal({"5|900"}, Sql("SELECT Quantity, PurchasePrice FROM SalesItems"))
        ' 7 fits: 8 - 7 leaves 1.
        Send("frmSaleEntry " & SaleMessage("saveSale", "علي", "1:ثلاجة:7:1100")).Wait()
        WaitFor(Function() entry.IsDisposed, "the edit form to close")
        ' The stock falls to 1.
        Assert.Equal("1", Sql("SELECT quantity FROM add_item").Single())
        ' The edited line keeps cost 900 from the sale, not the item's new 950.
        Assert.Equal({"7|900"}, Sql("SELECT Quantity, PurchasePrice FROM SalesItems"))
    End Sub

    <Fact>
    Public Sub Stored_text_is_escaped_on_the_item_sale_and_sales_list_pages()
        Dashboard()
        ' The name mixes tags, double quotes and an ampersand, and the customer mixes apostrophes
        ' with a closing script tag.
        Const name As String = "<b>""A&B""</b>"
        Const customer As String = "<i>'O'</i></script>"
        ' Doubled apostrophes in the SQL literal store the barcode as x'1; the notes hold a script
        ' tag that must come out encoded.
        Sql("INSERT INTO add_item (materialName, barcode, quantity, purchasePrice, cashSalePrice, salePrice, notes) VALUES ('<b>""A&B""</b>', 'x''1', 4, 900, 1100, 1200, '<script>n</script>')")
        Sql("INSERT INTO Sales (CustomerName, CustomerPhone, SaleDate, TotalAmount) VALUES ('<i>''O''</i></script>', '0770', date('now', 'localtime'), 1100);
             INSERT INTO SalesItems (SaleID, ItemID, MaterialName, Quantity, UnitPrice, PurchasePrice) VALUES (1, 1, '<b>""A&B""</b>', 1, 1100, 900);")
        ' The item page: in the row's data attributes and cells.
        Dim items = Open(Of frm_add_item)("add-item", "frm_add_item")
        Assert.Contains("data-name=""" & WebUtility.HtmlEncode(name) & """", items)
        Assert.Contains("<td>" & WebUtility.HtmlEncode("<script>n</script>") & "</td>", items)
        ' Neither the raw name nor the raw notes may appear anywhere in the page.
        Assert.DoesNotContain(name, items)
        Assert.DoesNotContain("<script>n", items)
        ' The sales list rows, and the sale entry's stock rows and loaded sale.
        Dim list = Open(Of frmSalesView)("print-sale", "frmSalesView")
        Assert.Contains("<td>" & WebUtility.HtmlEncode(customer) & "</td>", list)
        Assert.DoesNotContain(customer, list)
        Send("frmSalesView {""action"":""editInvoice"",""data"":{""id"":1}}").Wait()
        OpenForm(Of frmSaleEntry)()
        Dim entry = PageOf(WaitForLine("[frmSaleEntry] page: "))
        ' The barcode sits in a single-quoted attribute, so its apostrophe must be encoded;
        ' WebUtility.HtmlEncode writes it as &#39;.
        Assert.Contains("data-barcode='" & WebUtility.HtmlEncode("x'1") & "'", entry)
        Assert.Contains("<td>" & WebUtility.HtmlEncode(name) & "</td>", entry)
        Dim script = WaitForLine("[frmSaleEntry] script: addToSaleFromData(")
        Assert.StartsWith("[frmSaleEntry] script: addToSaleFromData(1, " & JsonSerializer.Serialize(name) & ", 1, 1100", script)
        Dim header = Printed().First(Function(l) l.Contains("getElementById('customerName').value"))
        ' The customer is set by a script line as a JSON string. Because the default encoder
        ' escapes '<' and '>', the closing script tag never appears as written.
        Assert.Contains("getElementById('customerName').value = " & JsonSerializer.Serialize(customer) & ";", header)
        Assert.DoesNotContain("</script>", header)
    End Sub
End Class
