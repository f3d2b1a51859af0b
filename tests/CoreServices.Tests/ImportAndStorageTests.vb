Imports OfficeOpenXml
Imports Telvolia.SeltaVia.App.Core.Services

''' <summary>
''' Checks that DataImportService reads CSV and Excel files into DataTables, that DatabaseService
''' stores apps per user in a local database file, and that EncryptionService round-trips text. Each
''' test creates its own temporary file or folder and removes it at the end. The database test
''' points the application data folder at a fresh folder through an environment variable and
''' restores the variable afterwards.
''' </summary>
Public Class ImportAndStorageTests

    <Fact>
    Public Sub CsvFileBecomesTableWithHeaderColumnsAndQuotedFields()
        Dim file = Path.GetTempFileName()
        ' The first quoted field contains the separator, which must stay inside the field. The
        ' trailing line feed must not add an empty row.
        IO.File.WriteAllText(file, "Name;Ort" & vbLf & """Meier; Hans"";Bonn" & vbLf & "Schulz;Köln" & vbLf)

        ' True makes the first line supply the column names.
        Dim table = New DataImportService().CsvToDataTable(file, True, ";"c)

        Assert.Equal({"Name", "Ort"}, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(2, table.Rows.Count)
        Assert.Equal("Meier; Hans", CStr(table.Rows(0)("Name")))
        Assert.Equal("Köln", CStr(table.Rows(1)("Ort")))
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub ExcelFileBecomesTableAndDateCellsAreWrittenAsGermanDates()
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xlsx")
        Using package As New ExcelPackage(New FileInfo(file))
            Dim sheet = package.Workbook.Worksheets.Add("Daten")
            sheet.Cells(1, 1).Value = "Name"
            sheet.Cells(1, 2).Value = "Termin"
            sheet.Cells(2, 1).Value = "Meier"
            sheet.Cells(2, 2).Value = New Date(2024, 3, 15)
            ' The cell carries its own number format, but the value is expected back with day,
            ' month and year separated by dots.
            sheet.Cells(2, 2).Style.Numberformat.Format = "yyyy-mm-dd"
            ' Row 3 has only a name, so its date cell stays empty.
            sheet.Cells(3, 1).Value = "Schulz"
            package.Save()
        End Using
        Dim processed As New List(Of Integer)
        Dim service As New DataImportService()
        ' Processing passes the sheet row being read. With headers these are rows 2 and 3; without
        ' headers, rows 1 to 3. That gives the expected sequence 2, 3, 1, 2, 3.
        AddHandler service.Processing, Sub(row, rows) processed.Add(row)

        Dim withHeaders = service.ExcelToDataTable(file, True)
        ' Without headers the columns get generated names, and the header line becomes a data row,
        ' giving three rows.
        Dim withoutHeaders = service.ExcelToDataTable(file)

        Assert.Equal({"Name", "Termin"}, withHeaders.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(2, withHeaders.Rows.Count)
        Assert.Equal("15.03.2024", CStr(withHeaders.Rows(0)("Termin")))
        Assert.Equal("Schulz", CStr(withHeaders.Rows(1)("Name")))
        Assert.Equal({"Spalte 1", "Spalte 2"}, withoutHeaders.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(3, withoutHeaders.Rows.Count)
        Assert.Equal({2, 3, 1, 2, 3}, processed)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub ExcelSheetStartingRightOfColumnAKeepsEachCellInItsColumn()
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xlsx")
        Using package As New ExcelPackage(New FileInfo(file))
            Dim sheet = package.Workbook.Worksheets.Add("Daten")
            ' The data starts in column B, and the table keeps column positions, so "Name" is at
            ' index 1 rather than 0.
            sheet.Cells(1, 2).Value = "Name"
            sheet.Cells(1, 3).Value = "Ort"
            sheet.Cells(2, 2).Value = "Meier"
            sheet.Cells(2, 3).Value = "Bonn"
            package.Save()
        End Using

        Dim table = New DataImportService().ExcelToDataTable(file, True)

        Assert.Equal("Name", table.Columns(1).ColumnName)
        Assert.Equal("Bonn", CStr(Assert.Single(table.Rows.Cast(Of DataRow))("Ort")))
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub DatabaseKeepsAppsPerUserAndClearEmptiesOnlyThatUser()
        ' On Linux the application data folder follows XDG_CONFIG_HOME (when the folder exists), so
        ' the database file lands in a temporary folder.
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        Dim before = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", folder)
        Try
            Dim db As New DatabaseService()
            Dim id = Guid.NewGuid()
            ' Saving the same Id twice as a regular app keeps only the latest name and JSON.
            ' Saving it again with the demo flag puts it in the demo list, while the regular list
            ' still shows the second save.
            db.AddOrUpdateApp(id, "Alt", DateTimeOffset.Now, "{}", False, False, "anna@firma")
            db.AddOrUpdateApp(id, "Neu", DateTimeOffset.Now, "{""a"":1}", False, False, "anna@firma")
            db.AddOrUpdateApp(id, "Demo", DateTimeOffset.Now, "{}", True, False, "anna@firma")
            db.AddOrUpdateApp(Guid.NewGuid(), "Vorlage", DateTimeOffset.Now, "{}", False, True, "anna@firma")
            db.AddOrUpdateApp(Guid.NewGuid(), "Andere", DateTimeOffset.Now, "{}", False, False, "bert@firma")

            Dim apps = db.GetAppSyncList("anna@firma")
            Assert.Equal("Neu", Assert.Single(apps).Name)
            Assert.Equal("{""a"":1}", apps(0).Json)
            Assert.Equal(id, apps(0).Id)
            Assert.Equal("Demo", Assert.Single(db.GetAppsSyncDemoList("anna@firma")).Name)
            Assert.Equal("Vorlage", Assert.Single(db.GetAppsSyncTemplateList("anna@firma")).Name)
            ' The database file is created under the folder named by the variable, in the
            ' DORNETOR/DalnoFen subfolder.
            Assert.True(IO.File.Exists(Path.Combine(folder, "DORNETOR", "DalnoFen", "AppDesigner.db3")))

            ' Clear removes only this user's entries; the other user's app must survive.
            db.Clear("anna@firma")

            Assert.Empty(db.GetAppSyncList("anna@firma"))
            Assert.Empty(db.GetAppsSyncDemoList("anna@firma"))
            Assert.Equal("Andere", Assert.Single(db.GetAppSyncList("bert@firma")).Name)
        Finally
            ' The earlier value is restored so that later tests see the original folder.
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", before)
        End Try
    End Sub

    <Fact>
    Public Sub EncryptedTextIsUnreadableAndDecryptsBack()
        Dim secret = "Passwort ä1"

        Dim encrypted = EncryptionService.Encrypt(secret)

        Assert.NotEqual(secret, encrypted)
        Assert.Equal(secret, EncryptionService.Decrypt(encrypted))
        ' An explicit key gives a different ciphertext from the default key, and Decrypt with that
        ' same key restores the text.
        Dim withOwnKey = EncryptionService.Encrypt(secret, "anderer Schlüssel")
        Assert.NotEqual(encrypted, withOwnKey)
        Assert.Equal(secret, EncryptionService.Decrypt(withOwnKey, "anderer Schlüssel"))
    End Sub

End Class
