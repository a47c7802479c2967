' Brings a local SQL Server instance up to the schema the application expects, and can be run on
' every start. CreateDatabaseIfNotExists opens one connection to the server and creates the
' database with an Arabic case-insensitive collation if it is absent. It then moves the connection
' into that database and runs, in order, the table script, the add_item column additions and the
' foreign-key script. Each step is guarded so that running it again changes nothing already
' present. It finishes by passing the same open connection to DatabaseUpdater.Apply, and any
' exception along the way becomes an error dialog and a False result.
Imports System.Data.SqlClient

Module CreateWelbedorDatabase

    ''' <summary>
    ''' Returns True only when every script, including DatabaseUpdater.Apply, ran without throwing.
    ''' Callers get False after the user has already seen the error dialog, so no exception escapes
    ''' this method.
    ''' </summary>
    Public Function CreateDatabaseIfNotExists() As Boolean
        ' No Initial Catalog is given, so the connection starts in the login's default database
        ' until ChangeDatabase switches it. The server is the default local instance, reached with
        ' Windows authentication.
        Dim connectionString As String = "Server=.;Integrated Security=True;"
        ' Used by both the sys.databases check and ChangeDatabase, so changing it here retargets
        ' every later step, including DatabaseUpdater.Apply.
        Dim dbName As String = "Welbedor_pro"

        Try
            Using connection As New SqlConnection(connectionString)
                connection.Open()

                ' إنشاء قاعدة البيانات إذا لم تكن موجودة
                Dim createDbQuery As String = $"
                IF NOT EXISTS (SELECT name FROM sys.databases WHERE name = '{dbName}')
                BEGIN
                    CREATE DATABASE [{dbName}] COLLATE Arabic_100_CI_AS
                END"
                ' This must run before ChangeDatabase, which fails if the database does not exist
                ' yet. On an existing database the IF NOT EXISTS guard makes the batch do nothing.
                Using cmd As New SqlCommand(createDbQuery, connection)
                    cmd.ExecuteNonQuery()
                End Using

                ' استخدام قاعدة البيانات
                connection.ChangeDatabase(dbName)


                ' add_item is created on its own, first, because AddMissingColumnsToAddItem alters
                ' it next and the foreign keys from LoanItems and SalesItems reference
                ' add_item(id).
                Dim tableQuery As String = "
                IF OBJECT_ID('add_item') IS NULL BEGIN
                    CREATE TABLE add_item (
                        id INT IDENTITY(1,1) PRIMARY KEY,
                        materialName NVARCHAR(100) NOT NULL,
                        quantity DECIMAL(18,2) NOT NULL,
                        purchasePrice DECIMAL(18,2) NOT NULL,
                        salePrice DECIMAL(18,2) NOT NULL,
                        supplier NVARCHAR(100),
                        notes NVARCHAR(MAX)
                    )
                END"
                Using cmd As New SqlCommand(tableQuery, connection)
                    cmd.ExecuteNonQuery()
                End Using

                ' On a fresh database this adds barcode and cashSalePrice, which the CREATE TABLE
                ' above lacks. On an older database it adds only whichever of the two is still
                ' missing.
                AddMissingColumnsToAddItem(connection)


                ' Each table has its own OBJECT_ID guard, so an existing table keeps its current
                ' definition. A column added to one of these CREATE TABLE statements will not
                ' reach databases where that table already exists; those need a separate
                ' COL_LENGTH step like the ones in AddMissingColumnsToAddItem or DatabaseUpdater.
                Dim otherTablesQuery As String = "
                IF OBJECT_ID('Customers') IS NULL BEGIN
                    CREATE TABLE Customers (
                        CustomerID INT IDENTITY(1,1) PRIMARY KEY,
                        Name NVARCHAR(100),
                        Phone NVARCHAR(20),
                        NationalID NVARCHAR(20),
                        Address NVARCHAR(200),
                        Balance DECIMAL(18,2) DEFAULT 0,
                        CreditBalance DECIMAL(18,2) DEFAULT 0
                    )
                END

                IF OBJECT_ID('Guarantors') IS NULL BEGIN
                    CREATE TABLE Guarantors (
                        GuarantorID INT IDENTITY(1,1) PRIMARY KEY,
                        Name NVARCHAR(100),
                        Phone NVARCHAR(20),
                        NationalID NVARCHAR(20),
                        Address NVARCHAR(200)
                    )
                END

                IF OBJECT_ID('Loans') IS NULL BEGIN
                    CREATE TABLE Loans (
                        LoanID INT IDENTITY(1,1) PRIMARY KEY,
                        CustomerID INT,
                        GuarantorID INT,
                        PurchaseDate DATE,
                        DueDate DATE,
                        EndDate DATE,
                        DistributionType NVARCHAR(20),
                        MonthlyValue INT,
                        MonthsCount INT,
                        FreeAmount INT,
                        TotalAmount DECIMAL(18,2) NOT NULL,
                        ReceivedAmount DECIMAL(18,2) NOT NULL,
                        RemainingAmount DECIMAL(18,2) NOT NULL
                    )
                END

                IF OBJECT_ID('Installments') IS NULL BEGIN
                    CREATE TABLE Installments (
                        InstallmentID INT IDENTITY(1,1) PRIMARY KEY,
                        LoanID INT,
                        Amount DECIMAL(18,2) NOT NULL,
                        PayDate DATE,
                        DueDate DATE,
                        Status NVARCHAR(50),
                        PaidAmount DECIMAL(18,2) NOT NULL,
                        PaymentDate DATE
                    )
                END

                IF OBJECT_ID('LoanItems') IS NULL BEGIN
                    CREATE TABLE LoanItems (
                        Id INT IDENTITY(1,1) PRIMARY KEY,
                        LoanID INT NOT NULL,
                        ItemID INT NOT NULL,
                        MaterialName NVARCHAR(100) NOT NULL,
                        Quantity DECIMAL(18,2) NOT NULL,
                        UnitPrice DECIMAL(18,2) NOT NULL,
                        TotalPrice AS (Quantity * UnitPrice) PERSISTED
                    )
                END

                IF OBJECT_ID('PaymentHistory') IS NULL BEGIN
                    CREATE TABLE PaymentHistory (
                        PaymentID INT IDENTITY(1,1) PRIMARY KEY,
                        LoanID INT NOT NULL,
                        InstallmentID INT NOT NULL,
                        Amount DECIMAL(18,2) NOT NULL,
                        PaymentDate DATETIME NOT NULL,
                        PaymentType NVARCHAR(50),
                        IsExcessPayment BIT DEFAULT 0
                    )
                END

                IF OBJECT_ID('Users') IS NULL BEGIN
                    CREATE TABLE Users (
                        ID INT IDENTITY(1,1) PRIMARY KEY,
                        Username NVARCHAR(100) NOT NULL UNIQUE,
                        Password NVARCHAR(100) NOT NULL
                    )
                END

                IF OBJECT_ID('StoreSettings') IS NULL BEGIN
                    CREATE TABLE StoreSettings (
                        ID INT IDENTITY(1,1) PRIMARY KEY,
                        StoreName NVARCHAR(200),
                        Address NVARCHAR(300),
                        Phone1 NVARCHAR(50),
                        Phone2 NVARCHAR(50),
                        FacebookPage NVARCHAR(300),
                        Notes NVARCHAR(MAX),
                        CreatedAt DATETIME DEFAULT GETDATE(),
                        LogoPath IMAGE
                    )
                END

                IF OBJECT_ID('CustomerCredits') IS NULL BEGIN
                    CREATE TABLE CustomerCredits (
                        CreditID INT IDENTITY(1,1) PRIMARY KEY,
                        CustomerID INT NOT NULL,
                        Amount DECIMAL(18,2) NOT NULL,
                        TransactionDate DATETIME NOT NULL,
                        Notes NVARCHAR(255)
                    )
                END

                IF OBJECT_ID('Sales') IS NULL BEGIN
                    CREATE TABLE Sales (
                        SaleID INT IDENTITY(1,1) PRIMARY KEY,
                        CustomerName NVARCHAR(100) NOT NULL,
                        CustomerPhone NVARCHAR(20) NOT NULL,
                        SaleDate DATE NOT NULL,
                        TotalAmount DECIMAL(18,2) NOT NULL
                    )
                END

                IF OBJECT_ID('SalesItems') IS NULL BEGIN
                    CREATE TABLE SalesItems (
                        SaleItemID INT IDENTITY(1,1) PRIMARY KEY,
                        SaleID INT NOT NULL,
                        ItemID INT NOT NULL,
                        MaterialName NVARCHAR(100) NOT NULL,
                        Quantity INT NOT NULL,
                        UnitPrice DECIMAL(18,2) NOT NULL,
                        TotalPrice AS (Quantity * UnitPrice) PERSISTED
                    )
                END"

                ' The whole batch runs as one command. No constraints link these tables yet, so
                ' their order inside the batch does not matter. In LoanItems and SalesItems,
                ' TotalPrice is a persisted computed column that inserts must not supply; for
                ' example, Quantity 3 and UnitPrice 2.50 store 7.50.
                Using cmd As New SqlCommand(otherTablesQuery, connection)
                    cmd.ExecuteNonQuery()
                End Using

                ' إضافة العلاقات (Foreign Keys) بعد التأكد من الجداول
                Dim fkQuery As String = "
                IF NOT EXISTS (SELECT * FROM sys.foreign_keys WHERE name = 'FK_CustomerCredits_Customers')
                    ALTER TABLE CustomerCredits ADD CONSTRAINT FK_CustomerCredits_Customers FOREIGN KEY(CustomerID) REFERENCES Customers(CustomerID)

                IF NOT EXISTS (SELECT * FROM sys.foreign_keys WHERE name = 'FK_Installments_LoanID')
                    ALTER TABLE Installments ADD CONSTRAINT FK_Installments_LoanID FOREIGN KEY(LoanID) REFERENCES Loans(LoanID) ON DELETE CASCADE

                IF NOT EXISTS (SELECT * FROM sys.foreign_keys WHERE name = 'FK_LoanItems_add_item')
                    ALTER TABLE LoanItems ADD CONSTRAINT FK_LoanItems_add_item FOREIGN KEY(ItemID) REFERENCES add_item(id)

                IF NOT EXISTS (SELECT * FROM sys.foreign_keys WHERE name = 'FK_LoanItems_LoanID')
                    ALTER TABLE LoanItems ADD CONSTRAINT FK_LoanItems_LoanID FOREIGN KEY(LoanID) REFERENCES Loans(LoanID) ON DELETE CASCADE

                IF NOT EXISTS (SELECT * FROM sys.foreign_keys WHERE name = 'FK_Loans_Customers')
                    ALTER TABLE Loans ADD CONSTRAINT FK_Loans_Customers FOREIGN KEY(CustomerID) REFERENCES Customers(CustomerID)

                IF NOT EXISTS (SELECT * FROM sys.foreign_keys WHERE name = 'FK_Loans_Guarantors')
                    ALTER TABLE Loans ADD CONSTRAINT FK_Loans_Guarantors FOREIGN KEY(GuarantorID) REFERENCES Guarantors(GuarantorID)

                IF NOT EXISTS (SELECT * FROM sys.foreign_keys WHERE name = 'FK_PaymentHistory_InstallmentID')
                    ALTER TABLE PaymentHistory ADD CONSTRAINT FK_PaymentHistory_InstallmentID FOREIGN KEY(InstallmentID) REFERENCES Installments(InstallmentID) ON DELETE CASCADE

                IF NOT EXISTS (SELECT * FROM sys.foreign_keys WHERE name = 'FK_SalesItems_Sales')
                    ALTER TABLE SalesItems ADD CONSTRAINT FK_SalesItems_Sales FOREIGN KEY(SaleID) REFERENCES Sales(SaleID) ON DELETE CASCADE

                IF NOT EXISTS (SELECT * FROM sys.foreign_keys WHERE name = 'FK_SalesItems_add_item')
                    ALTER TABLE SalesItems ADD CONSTRAINT FK_SalesItems_add_item FOREIGN KEY(ItemID) REFERENCES add_item(id)
                "

                ' Each key is guarded by its name in sys.foreign_keys, so renaming one here would
                ' add a second constraint on databases that already hold the old one. Deleting a
                ' Loans row removes its Installments and LoanItems, and each removed installment
                ' takes its PaymentHistory rows with it. Deleting a Sales row removes its
                ' SalesItems. Customers, Guarantors and add_item rows cannot be deleted while
                ' referenced, because those keys have no cascade.
                Using cmd As New SqlCommand(fkQuery, connection)
                    cmd.ExecuteNonQuery()
                End Using
                ' === Apply schema and data upgrades ===
                DatabaseUpdater.Apply(connection)

            End Using

            Return True

        Catch ex As Exception
            ' The dialog is shown here, so callers only need the Boolean result. ex.Message is
            ' appended under the fixed text to help with diagnosis.
            MsgBox("حدث خطأ أثناء الاتصال بقاعدة البيانات أو إنشاء الجداول. يرجى التأكد من تشغيل SQL Server المحلي." & vbCrLf & vbCrLf &
                   "الخطأ الفني: " & ex.Message,
                   MsgBoxStyle.Critical, "خطأ في تشغيل النظام")

            Return False
        End Try
    End Function
    ''' <summary>
    ''' Needs the caller's open connection to already be in the target database. Each column is
    ''' added only when COL_LENGTH reports it absent, and both are nullable, so existing rows need
    ''' no value.
    ''' </summary>
    Private Sub AddMissingColumnsToAddItem(connection As SqlConnection)
        Dim addBarcodeQuery As String = "IF COL_LENGTH('add_item', 'barcode') IS NULL ALTER TABLE add_item ADD barcode NVARCHAR(100)"
        Dim addCashSalePriceQuery As String = "IF COL_LENGTH('add_item', 'cashSalePrice') IS NULL ALTER TABLE add_item ADD cashSalePrice DECIMAL(18,2)"

        Using cmd1 As New SqlCommand(addBarcodeQuery, connection)
            cmd1.ExecuteNonQuery()
        End Using

        Using cmd2 As New SqlCommand(addCashSalePriceQuery, connection)
            cmd2.ExecuteNonQuery()
        End Using
    End Sub

End Module

' === Schema/data upgrades for SQL Server installs ===
' Runs each time the database is checked; every step first checks whether it
' is still needed, and one-time data steps are recorded once applied.
Public Class DatabaseUpdater

    ''' <summary>
    ''' Runs on the connection that CreateDatabaseIfNotExists left in the target database. The
    ''' MonthlyValue step is skipped once the column is no longer int, and the ItemID step is
    ''' skipped once the column allows NULL. XACT_ABORT rolls back the dropped key if the column
    ''' change fails. The backfill runs last because it writes the PurchasePrice columns added by
    ''' the first steps, and it fills only lines whose ItemID still matches an add_item row.
    ''' </summary>
    Public Shared Sub Apply(connection As SqlConnection)
        ' Purchase price is stored on each line for both loans and cash sales.
        AddColumnIfMissing(connection, "LoanItems", "PurchasePrice", "DECIMAL(18,2) NULL")
        AddColumnIfMissing(connection, "SalesItems", "PurchasePrice", "DECIMAL(18,2) NULL")

        ' Monthly installment value becomes a nullable decimal.
        RunSql(connection, "
            IF EXISTS (SELECT 1 FROM sys.columns
                       WHERE object_id = OBJECT_ID('Loans') AND name = 'MonthlyValue' AND TYPE_NAME(user_type_id) = 'int')
                ALTER TABLE Loans ALTER COLUMN MonthlyValue DECIMAL(18,2) NULL")

        ' A loan line may now have no stock item: drop the FK constraint
        ' (only if it exists), allow NULL, and re-add the FK.
        RunSql(connection, "
            IF EXISTS (SELECT 1 FROM sys.columns
                       WHERE object_id = OBJECT_ID('LoanItems') AND name = 'ItemID' AND is_nullable = 0)
            BEGIN
                SET XACT_ABORT ON;
                BEGIN TRANSACTION;
                DECLARE @hadKey BIT = CASE WHEN EXISTS (SELECT 1 FROM sys.foreign_keys WHERE name = 'FK_LoanItems_add_item') THEN 1 ELSE 0 END;
                IF @hadKey = 1 ALTER TABLE LoanItems DROP CONSTRAINT FK_LoanItems_add_item;
                ALTER TABLE LoanItems ALTER COLUMN ItemID INT NULL;
                IF @hadKey = 1 ALTER TABLE LoanItems ADD CONSTRAINT FK_LoanItems_add_item FOREIGN KEY (ItemID) REFERENCES add_item(id);
                COMMIT TRANSACTION;
            END")

        ' Convert legacy plain-text passwords to salted hashes.
        HashPlainPasswords(connection)

        ' One-time: backfill purchase price for lines saved before the column existed.
        RunOnce(connection, "FillOldPurchasePrices", "
            UPDATE LI SET PurchasePrice = A.purchasePrice
            FROM LoanItems LI JOIN add_item A ON LI.ItemID = A.id
            WHERE LI.PurchasePrice IS NULL;

            UPDATE SI SET PurchasePrice = A.purchasePrice
            FROM SalesItems SI JOIN add_item A ON SI.ItemID = A.id
            WHERE SI.PurchasePrice IS NULL;")
    End Sub

    ''' <summary>
    ''' Creates the marker table if needed, then runs script and records updateName in one
    ''' transaction, but only if that name is not yet recorded; a later call with the same name does
    ''' nothing. script is pasted as text inside a BEGIN...END block. It must therefore be valid
    ''' there and must not commit or roll back on its own, since the surrounding transaction is
    ''' opened and committed here.
    ''' </summary>
    Private Shared Sub RunOnce(connection As SqlConnection, updateName As String, script As String)
        ' Runs as its own command before the transactional batch, so DatabaseUpdates exists when
        ' that batch reads and writes it.
        RunSql(connection, "
            IF OBJECT_ID('DatabaseUpdates') IS NULL
                CREATE TABLE DatabaseUpdates (
                    UpdateName NVARCHAR(100) NOT NULL PRIMARY KEY,
                    AppliedAt DATETIME NOT NULL DEFAULT GETDATE()
                )")

        ' Serialize the check+apply between concurrent instances and commit the
        ' marker only with the change, so the change can never be recorded
        ' without being applied.
        Dim query As String = "
            SET XACT_ABORT ON;
            BEGIN TRANSACTION;
            IF NOT EXISTS (SELECT 1 FROM DatabaseUpdates WITH (UPDLOCK, HOLDLOCK) WHERE UpdateName = @updateName)
            BEGIN
                " & script & "
                INSERT INTO DatabaseUpdates (UpdateName) VALUES (@updateName);
            END
            COMMIT TRANSACTION;"

        Using cmd As New SqlCommand(query, connection)
            cmd.Parameters.AddWithValue("@updateName", updateName)
            ' Raises the limit from the default 30 seconds to 300. A backfill updates every
            ' matching line row in single statements.
            cmd.CommandTimeout = 300
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Reads every user first and updates afterwards, because the open SqlDataReader occupies the
    ''' connection. Issuing UPDATE commands while it reads would fail on a connection without
    ''' multiple active result sets.
    ''' </summary>
    Private Shared Sub HashPlainPasswords(connection As SqlConnection)
        Dim plainPasswords As New List(Of KeyValuePair(Of Integer, String))

        Using cmd As New SqlCommand("SELECT ID, Password FROM Users", connection)
            Using reader As SqlDataReader = cmd.ExecuteReader()
                While reader.Read()
                    Dim stored As String = reader("Password").ToString()
                    ' A value counts as hashed only if it starts with pbkdf2$ and splits into
                    ' exactly four $-separated parts. For example, pbkdf2$100000$a$b is kept,
                    ' while any other text, including an empty string, is collected for hashing.
                    If Not PasswordSecurity.IsHashed(stored) Then
                        plainPasswords.Add(New KeyValuePair(Of Integer, String)(Convert.ToInt32(reader("ID")), stored))
                    End If
                End While
            End Using
        End Using

        ' Only unhashed rows are updated, so running it on every start is harmless.
        For Each plain In plainPasswords
            Using cmd As New SqlCommand("UPDATE Users SET Password = @password WHERE ID = @id", connection)
                ' Hash draws a fresh random salt for each row, so two users with the same plain
                ' password end up with different stored values.
                cmd.Parameters.AddWithValue("@password", PasswordSecurity.Hash(plain.Value))
                cmd.Parameters.AddWithValue("@id", plain.Key)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' table, column and definition are placed into the statement text as given, so they must be
    ''' literal identifiers and a type clause. COL_LENGTH returns NULL only when the column is
    ''' absent, which makes a repeat call do nothing.
    ''' </summary>
    Private Shared Sub AddColumnIfMissing(connection As SqlConnection, table As String, column As String, definition As String)
        RunSql(connection, $"IF COL_LENGTH('{table}', '{column}') IS NULL ALTER TABLE {table} ADD {column} {definition}")
    End Sub

    ''' <summary>
    ''' Runs one batch with no parameters and the default command timeout, and ignores the
    ''' affected-row count.
    ''' </summary>
    Private Shared Sub RunSql(connection As SqlConnection, query As String)
        Using cmd As New SqlCommand(query, connection)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Class
