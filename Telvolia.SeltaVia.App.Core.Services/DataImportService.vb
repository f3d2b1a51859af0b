Imports System.IO
Imports System.Text.RegularExpressions
Imports LumenWorks.Framework.IO.Csv

Public Class DataImportService
    ''' <summary>
    ''' Handlers receive the worksheet row just added and the last used row number. When headers are
    ''' on, the first report therefore carries row 2, not 1.
    ''' </summary>
    Public Delegate Sub ProcessingEventHandler(current_row As Integer, rows As Integer)
    Public Event Processing As ProcessingEventHandler

    Public Function ExcelToDataTable(excelFileName As String, Optional hasHeaders As Boolean = False) As DataTable
        Dim datatable_results As New DataTable("ExcelImport")

        Using package As New OfficeOpenXml.ExcelPackage(New FileInfo(excelFileName))
            Dim workbook = package.Workbook
            ' Only the first worksheet is read. The used range (Dimension) sets the row and column
            ' bounds.
            Dim worksheet = workbook.Worksheets.First
            Dim number_of_columns = worksheet.Dimension.End.Column
            Dim number_of_rows = worksheet.Dimension.End.Row

            For col = 1 To number_of_columns
                ' With headers, column names come from the text in row 1. Otherwise they are
                ' "Spalte 1", "Spalte 2" and so on. DataTable rejects two header cells with the
                ' same text.
                datatable_results.Columns.Add(IIf(hasHeaders, worksheet.Cells(1, col).Text, $"Spalte {col}"))
            Next

            ' Sheet column n is written to table column n-1 (cell.Start.Column - 1), so the loop
            ' maps one-to-one onto the columns created above.
            For row As Integer = worksheet.Dimension.Start.Row To number_of_rows

                ' Row 1 is skipped only when it supplied the headers. Every other row becomes one
                ' DataRow.
                If Not hasHeaders OrElse row <> 1 Then
                    Dim line As OfficeOpenXml.ExcelRange = worksheet.Cells(row, 1, row, worksheet.Dimension.End.Column)
                    Dim newRow As DataRow = datatable_results.NewRow()

                    For Each cell As OfficeOpenXml.ExcelRangeBase In line
                        ' Only cells with an explicit number format (not blank, not "@" text and
                        ' not "General") are tried as dates or times. All other cells keep their
                        ' displayed text.
                        If Not String.IsNullOrWhiteSpace(cell.Style.Numberformat.Format) AndAlso Not cell.Style.Numberformat.Format = "@" AndAlso Not cell.Style.Numberformat.Format = "General" Then
                            Dim dt As Date = Nothing
                            If Date.TryParse(cell.Text, dt) Then
                                ' A time-only text such as "14:30" parses with today's date. It is
                                ' caught here and stored as "14:30:00"; without this step it would
                                ' become a full date-time below. "00:00" has hour and minute 0, so
                                ' it falls through.
                                If Regex.IsMatch(cell.Text, "^\d*:\d*$") Then
                                    If dt.Hour > 0 OrElse dt.Minute > 0 Then
                                        newRow(cell.Start.Column - 1) = dt.ToString("HH:mm:ss")
                                        Continue For
                                    End If
                                End If

                                ' A parsed date with a time part keeps both. For example,
                                ' "03.05.2021 08:15" becomes "03.05.2021 08:15:00" when the
                                ' current culture parses that text.
                                If dt.Year > Date.MinValue.Year Then
                                    If dt.Hour > 0 OrElse dt.Minute > 0 Then
                                        newRow(cell.Start.Column - 1) = dt.ToString("dd.MM.yyyy HH:mm:ss")
                                        Continue For
                                    End If
                                End If

                                ' A date at midnight is stored without its time part. For example,
                                ' "03.05.2021" stays "03.05.2021".
                                If dt.Year > Date.MinValue.Year Then
                                    newRow(cell.Start.Column - 1) = dt.ToString("dd.MM.yyyy")
                                ElseIf dt.Hour > 0 OrElse dt.Minute > 0 Then
                                    newRow(cell.Start.Column - 1) = dt.ToString("HH:mm:ss")
                                Else
                                    newRow(cell.Start.Column - 1) = cell.Text
                                End If

                            Else
                                newRow(cell.Start.Column - 1) = cell.Text
                            End If
                        Else
                            newRow(cell.Start.Column - 1) = cell.Text
                        End If
                    Next

                    datatable_results.Rows.Add(newRow)

                    RaiseEvent Processing(row, number_of_rows)
                End If
            Next
        End Using

        Return datatable_results
    End Function

    Public Function CsvToDataTable(csvFilename As String, has_headers As Boolean, delimiter As Char) As DataTable
        Dim dt As New DataTable("CsvImport")

        ' The Char delimiter is converted to a string here. A space or tab delimiter therefore
        ' counts as whitespace, and the method returns Nothing instead of a table.
        If String.IsNullOrWhiteSpace(delimiter) Then
            Return Nothing
        Else
            ' CsvReader uses has_headers to decide whether the first record names the columns.
            ' DataTable.Load then reads every record through the reader before it is disposed.
            Using reader As New CsvReader(New StreamReader(csvFilename), has_headers, delimiter)
                dt.Load(reader)
            End Using

            Return dt
        End If
    End Function

End Class
