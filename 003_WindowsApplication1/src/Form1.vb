' Lets the user pick one or more CSV files and loads them into a local SQL Server Compact database
' on a background thread. Each file is first bulk-copied into the staging table import_et, and its
' row count is checked against the file's line count minus the header row. If the counts match,
' three of its columns are copied into tblETData. If that copy throws, the staged rows' date range
' is used to replace rows in that range, or to skip the file when the range already holds the same
' number of rows. The staging table is emptied before and after each file.
Imports System
Imports System.Data
Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Threading
Imports FileHelpers


Public Class Form1
    ''' <summary>
    ''' The database file is expected next to the running executable.
    ''' </summary>
    Public access_db As String = My.Application.Info.DirectoryPath & "\engine.sdf"
    Public ConnectionString As String = "Data Source=" & access_db & ";Persist Security Info=False;Max Database Size=4091;"

    ''' <summary>
    ''' Returns False if the connection cannot be opened or a file's row count does not match its
    ''' line count; otherwise True, even when a file's import threw, because those errors are only
    ''' shown in a message box.
    ''' </summary>
    Private Function load_et_csv(ByVal files() As String) As Boolean

        Dim RecordCount As Integer = 0
        Dim ImportPercent As Integer
        Dim FileLineCount As Long
        Dim sqlcecmd As New SqlCeCommand
        Dim dt As New DataTable
        Dim sqlbulk As New ErikEJ.SqlCe.SqlCeBulkCopy(ConnectionString)
        ' The first copier writes all ten CSV columns to staging; the second maps PIXEL_ID,
        ' DATE_DT and POTENTIAL to Pixel, Dates and ET in the main table.
        Dim sqlbulk2 As New ErikEJ.SqlCe.SqlCeBulkCopy(ConnectionString)
        Dim conengine As New Data.SqlServerCe.SqlCeConnection
        Dim rowcount As Long = 0

        Try
            If Not conengine.State = ConnectionState.Open Then
                conengine.ConnectionString = ConnectionString
                conengine.Open()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try


        sqlcecmd.Connection = conengine

        'clear table before you import data = why we created the new temp tbl
        sqlcecmd.CommandText = "DELETE FROM [import_et];"
        sqlcecmd.ExecuteNonQuery()
        sqlbulk.DestinationTableName = "import_et"
        sqlbulk.ColumnMappings.Add("PIXEL_ID", "PIXEL_ID")
        sqlbulk.ColumnMappings.Add("DATE_DT", "DATE_DT")
        sqlbulk.ColumnMappings.Add("POTENTIAL", "POTENTIAL")
        sqlbulk.ColumnMappings.Add("REFERENCE", "REFERENCE")
        sqlbulk.ColumnMappings.Add("SOLAR", "SOLAR")
        sqlbulk.ColumnMappings.Add("MAX_HUMIDITY", "MAX_HUMIDITY")
        sqlbulk.ColumnMappings.Add("MIN_HUMIDITY", "MIN_HUMIDITY")
        sqlbulk.ColumnMappings.Add("MAX_TEMPERATURE", "MAX_TEMPERATURE")
        sqlbulk.ColumnMappings.Add("MIN_TEMPERATURE", "MIN_TEMPERATURE")
        sqlbulk.ColumnMappings.Add("WIND", "WIND")

        sqlbulk2.DestinationTableName = "tblETData"
        sqlbulk2.ColumnMappings.Add("PIXEL_ID", "Pixel")
        sqlbulk2.ColumnMappings.Add("DATE_DT", "Dates")
        sqlbulk2.ColumnMappings.Add("POTENTIAL", "ET")

        ' For a single file the percentage is -1; with five files (upper bound 4), i = 2 gives 100
        ' * 2 / 4 = 50.
        For i = 0 To files.GetUpperBound(0)
            If files.GetUpperBound(0) = 0 Then
                ImportPercent = -1
            Else
                ImportPercent = 100 * i / files.GetUpperBound(0)
            End If

            Try
                sqlcecmd.Parameters.Clear()
                sqlcecmd.CommandText = "DELETE FROM [import_et];"
                sqlcecmd.ExecuteNonQuery()

                ' Counts every line, header included, so a valid file has one more line than rows.
                FileLineCount = Linecount(files(i))

                ' With the header flag set, column names come from the first line and must match
                ' the source names mapped above.
                dt = FileHelpers.CsvEngine.CsvToDataTable(files(i), "importet", ","c, True)
                sqlbulk.WriteToServer(dt)

                sqlcecmd.CommandText = "SELECT COUNT(PIXEL_ID) AS RECCOUNT FROM [import_et];"
                RecordCount = sqlcecmd.ExecuteScalar

                ' Example: a 101-line file should stage 100 records, and 100 + 1 = 101 passes.
                If RecordCount + 1 <> FileLineCount Then
                    MsgBox("There was a problem with the import. Record count: " & RecordCount & " | Line count: " & FileLineCount - 1)
                    sqlbulk2.Close()
                    sqlbulk.Close()
                    conengine.Close()
                    Return False

                Else

                    Try
                        ' Copies from the same DataTable that was just staged, not from the
                        ' staging table.
                        sqlbulk2.WriteToServer(dt)
                    Catch ex As Exception

                        ' Fallback when the direct copy fails: the staged rows' earliest and
                        ' latest dates define the range to check.
                        Dim minetDate As Date
                        Dim maxetDate As Date
                        sqlcecmd.CommandText = "SELECT Min(DATE_DT) AS MinOfDATES FROM import_et;"
                        minetDate = sqlcecmd.ExecuteScalar

                        sqlcecmd.CommandText = "SELECT Max(DATE_DT) AS MaxOfDATES FROM import_et;"
                        maxetDate = sqlcecmd.ExecuteScalar

                        Dim datecount As Long
                        sqlcecmd.Parameters.Clear()
                        sqlcecmd.Parameters.AddWithValue("@minDate", minetDate)
                        sqlcecmd.Parameters.AddWithValue("@maxDate", maxetDate)
                        sqlcecmd.CommandText = "Select COUNT(Pixel) AS Pixelcount FROM tblETData WHERE (Dates >= @minDate) AND (Dates <= @maxDate)"
                        datecount = sqlcecmd.ExecuteScalar


                        ' A matching count is taken to mean the file is already present; otherwise
                        ' rows in the range are deleted and the file is copied again.
                        If datecount <> FileLineCount - 1 Then


                            If datecount > 0 Then

                                ' Reuses the @minDate and @maxDate parameters still attached to
                                ' the command.
                                sqlcecmd.CommandText = "DELETE FROM tblETData WHERE (((DATES)<=@maxDate And (DATES)>=@minDate));"
                                sqlcecmd.ExecuteNonQuery()


                            End If
                            sqlbulk2.WriteToServer(dt)
                        Else
                            MsgBox("The data you are trying to import is already included in the Hydrologic Engine Dataset.")
                        End If
                        sqlcecmd.Parameters.Clear()

                    End Try

                    ' Clearing staging after each file leaves it empty for the next iteration.
                    dt.Clear()
                    sqlcecmd.CommandText = "DELETE FROM [import_et];"
                    sqlcecmd.ExecuteNonQuery()
                    Application.DoEvents()

                End If

            Catch ex As Exception
                ' The failure is reported and the loop moves on to the next file.
                MsgBox(ex.Message)
            End Try

            dt.Dispose()

        Next
        sqlbulk2.Close()
        sqlbulk.Close()

        If conengine.State <> ConnectionState.Closed Then
            conengine.Close()
        End If

        Return True

    End Function

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Dim fileimporter As New OpenFileDialog
        ' Set filter options and filter index.
        fileimporter.Filter = "Comma Separated Text|*.csv|All files (*.*)|*.*"
        fileimporter.FilterIndex = 1
        fileimporter.Multiselect = True
        fileimporter.RestoreDirectory = True

        Dim userChoice As DialogResult

        userChoice = fileimporter.ShowDialog()

        ' See if the DialogResult is OK.

        If userChoice = DialogResult.OK Then
            Dim selectedFiles() As String = fileimporter.FileNames

            ' Runs the import off the UI thread; its Boolean result is not used here, so outcomes
            ' appear only through message boxes.
            Dim importthread As New Thread(Sub() load_et_csv(selectedFiles))
            importthread.Start()

        End If

    End Sub

    Public Function Linecount(ByVal FilePath As String) As Long

        Return File.ReadAllLines(FilePath).Length

    End Function

End Class
