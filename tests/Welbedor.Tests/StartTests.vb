Imports System.Runtime.InteropServices
Imports Microsoft.Data.Sqlite
Imports Microsoft.Web.WebView2.Core

Public Class StartTests
    Inherits ProgramTest

    <Fact>
    Public Sub J1_PackagedStartup_writes_the_loader_and_opens_the_login_page()
        StartProgram()
        Dim login = OpenForm(Of login_email)()
        Assert.Matches("^\[frmLogin\] page: .+\.html$", WaitForLine("[frmLogin] page: "))

        Dim arch = RuntimeInformation.ProcessArchitecture.ToString().ToLowerInvariant()
        Dim folder = CoreWebView2Environment.LoaderDllFolderPath
        Assert.StartsWith(Path.Combine(Home, "share", "Welbedor pro", "native"), folder)
        Assert.EndsWith(arch, folder)
        Dim loader = File.ReadAllBytes(Path.Combine(folder, "WebView2Loader.dll"))
        Assert.Equal("MZ", Text.Encoding.ASCII.GetString(loader, 0, 2))
        Assert.Equal(Path.Combine(Home, "share", "Welbedor pro", "WebView2"), Environment.GetEnvironmentVariable("WEBVIEW2_USER_DATA_FOLDER"))
        OnUi(Sub() login.Close())
    End Sub

    <Fact>
    Public Sub J2_First_start_creates_the_schema_and_a_second_start_changes_nothing()
        StartProgram()
        Dim login = OpenForm(Of login_email)()
        WaitForLine("[frmLogin] page: ")
        OnUi(Sub() login.Close())

        Using db As New SqliteConnection("Data Source=" & Database & ";Pooling=False")
            db.Open()
            Dim ask = Function(sql As String) As List(Of String)
                          Dim rows As New List(Of String)
                          Using cmd As New SqliteCommand(sql, db), r = cmd.ExecuteReader()
                              While r.Read()
                                  rows.Add(String.Join("|", Enumerable.Range(0, r.FieldCount).Select(Function(i) Convert.ToString(r.GetValue(i)))))
                              End While
                          End Using
                          Return rows
                      End Function
            Dim tables = ask("SELECT name FROM sqlite_master WHERE type = 'table'")
            For Each table In {"add_item", "Customers", "Guarantors", "Loans", "Installments", "LoanItems", "PaymentHistory", "Users", "StoreSettings", "CustomerCredits", "Sales", "SalesItems", "DatabaseUpdates"}
                Assert.Contains(table, tables)
            Next
            ' Added columns, and DatabaseUpdater's decimal MonthlyValue and nullable LoanItems.ItemID.
            Assert.Contains("barcode", ask("SELECT name FROM pragma_table_info('add_item')"))
            Assert.Contains("cashSalePrice", ask("SELECT name FROM pragma_table_info('add_item')"))
            Assert.Contains("PurchasePrice", ask("SELECT name FROM pragma_table_info('LoanItems')"))
            Assert.Contains("PurchasePrice", ask("SELECT name FROM pragma_table_info('SalesItems')"))
            Assert.StartsWith("DECIMAL", ask("SELECT type FROM pragma_table_info('Loans') WHERE name = 'MonthlyValue'").Single(), StringComparison.OrdinalIgnoreCase)
            Assert.Equal("0", ask("SELECT ""notnull"" FROM pragma_table_info('LoanItems') WHERE name = 'ItemID'").Single())
            ' Foreign keys: "table|parent|on delete".
            Dim keys = ask("SELECT m.name, f.""table"", f.on_delete FROM sqlite_master m, pragma_foreign_key_list(m.name) f WHERE m.type = 'table'")
            For Each key In {"Installments|Loans|CASCADE", "LoanItems|Loans|CASCADE", "PaymentHistory|Installments|CASCADE", "SalesItems|Sales|CASCADE",
                             "LoanItems|add_item|NO ACTION", "SalesItems|add_item|NO ACTION", "Loans|Customers|NO ACTION", "Loans|Guarantors|NO ACTION", "CustomerCredits|Customers|NO ACTION"}
                Assert.Contains(key, keys)
            Next
            Assert.Equal(9, keys.Count)
            Assert.Equal({"FillOldPurchasePrices"}, ask("SELECT UpdateName FROM DatabaseUpdates"))

            ' Rows from before: a plain password, and a loan line with no purchase price.
            ask("INSERT INTO Users (Username, Password) VALUES ('admin', 'secret');
                 INSERT INTO add_item (materialName, quantity, purchasePrice, salePrice) VALUES ('ثلاجة', 3, 900, 1200);
                 INSERT INTO Customers (Name) VALUES ('أحمد');
                 INSERT INTO Loans (CustomerID, TotalAmount, ReceivedAmount, RemainingAmount) VALUES (1, 1200, 0, 1200);
                 INSERT INTO LoanItems (LoanID, ItemID, MaterialName, Quantity, UnitPrice) VALUES (1, 1, 'ثلاجة', 1, 1200);")
            Dim schema = ask("SELECT sql FROM sqlite_master ORDER BY name")

            db.Close()
            StartProgram()
            WaitFor(Function() Printed().Count(Function(l) l.StartsWith("[frmLogin] page: ")) = 2, "the second login page")
            db.Open()
            Assert.Equal(schema, ask("SELECT sql FROM sqlite_master ORDER BY name"))
            Assert.True(PasswordSecurity.IsHashed(ask("SELECT Password FROM Users").Single()))
            ' The backfill is recorded as done, so it does not run again.
            Assert.Equal({""}, ask("SELECT PurchasePrice FROM LoanItems"))
            Assert.Equal(1, ask("SELECT UpdateName FROM DatabaseUpdates").Count)
        End Using
    End Sub
End Class
