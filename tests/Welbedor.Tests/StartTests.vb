Imports System.Runtime.InteropServices
Imports Microsoft.Web.WebView2.Core

''' <summary>
''' Starts the program through PackagedStartup on this test's own data folder and UI thread, then
''' checks what a start leaves on disk, in the environment and in the database. Each test first
''' waits for the login form and its printed page line, and only then reads files or tables, since
''' that line shows startup has got that far. The schema test starts the program twice on one
''' folder: the rows it inserts between the starts show what the second start changes and what it
''' must leave alone.
''' </summary>
Public Class StartTests
    Inherits ProgramTest

    <Fact>
    Public Sub J1_PackagedStartup_writes_the_loader_and_opens_the_login_page()
        StartProgram()
        Dim login = OpenForm(Of login_email)()
        ' The pattern requires a non-empty page path ending in .html after the prefix.
        Assert.Matches("^\[frmLogin\] page: .+\.html$", WaitForLine("[frmLogin] page: "))

        Dim arch = RuntimeInformation.ProcessArchitecture.ToString().ToLowerInvariant()
        Dim folder = CoreWebView2Environment.LoaderDllFolderPath
        ' The loader folder lies under this test's LocalApplicationData and ends in the process
        ' architecture in lower case; on an X64 process, for example, it ends in x64.
        Assert.StartsWith(Path.Combine(Home, "share", "Welbedor pro", "native"), folder)
        Assert.EndsWith(arch, folder)
        Dim loader = File.ReadAllBytes(Path.Combine(folder, "WebView2Loader.dll"))
        ' Every PE image, a DLL included, begins with the bytes MZ, so this checks that the loader
        ' was written as an executable image.
        Assert.Equal("MZ", Text.Encoding.ASCII.GetString(loader, 0, 2))
        Assert.Equal(Path.Combine(Home, "share", "Welbedor pro", "WebView2"), Environment.GetEnvironmentVariable("WEBVIEW2_USER_DATA_FOLDER"))
        OnUi(Sub() login.Close())
    End Sub

    <Fact>
    Public Sub J2_First_start_creates_the_schema_and_a_second_start_changes_nothing()
        StartProgram()
        Dim login = OpenForm(Of login_email)()
        WaitForLine("[frmLogin] page: ")
        ' The first program's login is closed before its database file is read and the second
        ' start runs.
        OnUi(Sub() login.Close())

        Dim tables = Sql("SELECT name FROM sqlite_master WHERE type = 'table'")
        For Each table In {"add_item", "Customers", "Guarantors", "Loans", "Installments", "LoanItems", "PaymentHistory", "Users", "StoreSettings", "CustomerCredits", "Sales", "SalesItems", "DatabaseUpdates"}
            Assert.Contains(table, tables)
        Next
        ' Added columns, and DatabaseUpdater's decimal MonthlyValue and nullable LoanItems.ItemID.
        Assert.Contains("barcode", Sql("SELECT name FROM pragma_table_info('add_item')"))
        Assert.Contains("cashSalePrice", Sql("SELECT name FROM pragma_table_info('add_item')"))
        Assert.Contains("PurchasePrice", Sql("SELECT name FROM pragma_table_info('LoanItems')"))
        Assert.Contains("PurchasePrice", Sql("SELECT name FROM pragma_table_info('SalesItems')"))
        Assert.StartsWith("DECIMAL", Sql("SELECT type FROM pragma_table_info('Loans') WHERE name = 'MonthlyValue'").Single(), StringComparison.OrdinalIgnoreCase)
        Assert.Equal("0", Sql("SELECT ""notnull"" FROM pragma_table_info('LoanItems') WHERE name = 'ItemID'").Single())
        ' Foreign keys: "table|parent|on delete".
        Dim keys = Sql("SELECT m.name, f.""table"", f.on_delete FROM sqlite_master m, pragma_foreign_key_list(m.name) f WHERE m.type = 'table'")
        For Each key In {"Installments|Loans|CASCADE", "LoanItems|Loans|CASCADE", "PaymentHistory|Installments|CASCADE", "SalesItems|Sales|CASCADE",
                         "LoanItems|add_item|NO ACTION", "SalesItems|add_item|NO ACTION", "Loans|Customers|NO ACTION", "Loans|Guarantors|NO ACTION", "CustomerCredits|Customers|NO ACTION"}
            Assert.Contains(key, keys)
        Next
        ' The list above already names nine keys, so any foreign key added or dropped fails here.
        Assert.Equal(9, keys.Count)
        Assert.Equal({"FillOldPurchasePrices"}, Sql("SELECT UpdateName FROM DatabaseUpdates"))

        ' Rows from before: a plain password, and a loan line with no purchase price.
        Sql("INSERT INTO Users (Username, Password) VALUES ('admin', 'secret');
             INSERT INTO add_item (materialName, quantity, purchasePrice, salePrice) VALUES ('ثلاجة', 3, 900, 1200);
             INSERT INTO Customers (Name) VALUES ('أحمد');
             INSERT INTO Loans (CustomerID, TotalAmount, ReceivedAmount, RemainingAmount) VALUES (1, 1200, 0, 1200);
             INSERT INTO LoanItems (LoanID, ItemID, MaterialName, Quantity, UnitPrice) VALUES (1, 1, 'ثلاجة', 1, 1200);")
        ' The CREATE statements, ordered by name; the second start must reproduce them exactly.
        Dim schema = Sql("SELECT sql FROM sqlite_master ORDER BY name")

        StartProgram()
        ' Output is cleared only when the test is set up, so the second start's page is the second
        ' matching line.
        WaitFor(Function() Printed().Count(Function(l) l.StartsWith("[frmLogin] page: ")) = 2, "the second login page")
        Assert.Equal(schema, Sql("SELECT sql FROM sqlite_master ORDER BY name"))
        Assert.True(PasswordSecurity.IsHashed(Sql("SELECT Password FROM Users").Single()))
        ' The backfill is recorded as done, so it does not run again.
        Assert.Equal({""}, Sql("SELECT PurchasePrice FROM LoanItems"))
        ' Convert.ToString turns NULL into an empty string, so the check above means the price
        ' stayed unset.
        Assert.Equal(1, Sql("SELECT UpdateName FROM DatabaseUpdates").Count)
    End Sub
End Class
