''' <summary>
''' Tests Form1's CSV import into a SQL Server Compact database, plus one check that the built
''' program opens its import window. Each test gets a fresh instance, so the constructor opens a
''' connection with the form's connection string and empties tblETData first. EtFile writes CSV
''' files to the temp folder. Import calls the private load_et_csv by reflection on a worker thread,
''' while the test thread records and closes each message box it opens. Results are then checked
''' with scalar SQL through Query.
''' </summary>
Public Class Form1Tests
    Private Const Header As String = "PIXEL_ID,DATE_DT,POTENTIAL,REFERENCE,SOLAR,MAX_HUMIDITY,MIN_HUMIDITY,MAX_TEMPERATURE,MIN_TEMPERATURE,WIND"
    Private ReadOnly form As New Form1()
    ''' <summary>
    ''' Query reuses this one command, whose connection the constructor opens and keeps open.
    ''' </summary>
    Private ReadOnly command As New SqlCeCommand()

    Public Sub New()
        Dim connection As New SqlCeConnection(form.ConnectionString)
        connection.Open()
        command.Connection = connection
        Query("DELETE FROM tblETData")
    End Sub

    Private Function Query(ByVal sql As String) As Object
        command.CommandText = sql
        ' ExecuteScalar gives the first column of the first row; COUNT(*) comes back as a Long, so
        ' the asserts compare with 10L and 0L.
        Return command.ExecuteScalar()
    End Function

    ' An ET file of a header and a row for pixels 1 and 2 on each day of June 2011 from firstDay to
    ' lastDay, each with this ET; blankLineAt puts a blank line before that line.
    Private Function EtFile(ByVal name As String, ByVal firstDay As Integer, ByVal lastDay As Integer, ByVal et As Double, Optional ByVal blankLineAt As Integer = 0) As String
        Dim lines As New List(Of String) From {Header}
        For day = firstDay To lastDay
            For pixel = 1 To 2
                ' For pixel 2, day 5 and et 6.5 this gives "2,2011-06-05,6.5,4.1,…";
                ' InvariantCulture keeps the decimal separator a dot.
                lines.Add(String.Format(CultureInfo.InvariantCulture, "{0},2011-06-{1:00},{2},4.1,20.5,80,30,31.5,15.2,2.3", pixel, day, et))
            Next
        Next
        ' The header is index 0, so blankLineAt 3 with days 1 to 2 puts the blank line before the
        ' third data row.
        If blankLineAt > 0 Then lines.Insert(blankLineAt, "")
        Dim file As String = Path.Combine(Path.GetTempPath(), name)
        System.IO.File.WriteAllLines(file, lines)
        Return file
    End Function

    ' Runs Form1's import on a thread of its own, as Button1 does, closes each message box that it
    ' raises and returns their texts (Mono's message box keeps its text in msgbox_text). An exception
    ' that leaves the import, which would end the program, fails the test.
    Private Function Import(ByVal ParamArray files() As String) As List(Of String)
        Dim load As MethodInfo = GetType(Form1).GetMethod("load_et_csv", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim failure As Exception = Nothing
        Dim importthread As New Thread(Sub()
                                           Try
                                               load.Invoke(form, New Object() {files})
                                           Catch ex As TargetInvocationException
                                               failure = ex.InnerException
                                           End Try
                                       End Sub)
        Dim messages As New List(Of String)
        importthread.Start()
        ' The message boxes block the import thread until closed, so the loop polls every 100 ms
        ' until that thread ends. Each box is closed through Invoke on the thread that owns it.
        Do While importthread.IsAlive
            For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
                messages.Add(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                box.Invoke(Sub() box.Close())
            Next
            Thread.Sleep(100)
        Loop
        Assert.Null(failure)
        Return messages
    End Function

    <Fact>
    Public Sub TheProgramStartsOnForm1WithItsImportButton()
        Using program As Process = Process.Start("mono", GetType(Form1).Assembly.Location)
            ' --sync makes xdotool wait until a visible window titled exactly "Import CSV"
            ' appears; the test allows it 30 seconds.
            Using search As Process = Process.Start("xdotool", "search --sync --onlyvisible --name ""^Import CSV$""")
                Assert.True(search.WaitForExit(30000))
            End Using
            program.Kill()
        End Using
    End Sub

    <Fact>
    Public Sub ImportCopiesEachFileIntoTblETDataAndEmptiesTheStagingTable()
        ' a.csv has 3 days × 2 pixels = 6 rows and b.csv has 2 × 2 = 4, so 10 rows are expected.
        Assert.Empty(Import(EtFile("a.csv", 1, 3, 5.5), EtFile("b.csv", 4, 5, 6.5)))
        Assert.Equal(10L, Query("SELECT COUNT(*) FROM tblETData"))
        Assert.Equal(6.5, Query("SELECT ET FROM tblETData WHERE Pixel = 2 AND Dates = '2011-06-05'"))
        Assert.Equal(0L, Query("SELECT COUNT(*) FROM import_et"))
    End Sub

    <Fact>
    Public Sub AStoredFileIsReportedAndAnOverlappingOneReplacesTheStoredRowsOfItsSpan()
        Import(EtFile("a.csv", 1, 3, 5.5))
        Assert.Contains("already included", Assert.Single(Import(EtFile("a.csv", 1, 3, 5.5))))
        Assert.Empty(Import(EtFile("overlap.csv", 3, 4, 7.5)))
        ' The overlap file replaces day 3's 2 rows and adds day 4. That leaves 4 rows at 7.5 and 4
        ' rows at 5.5 from days 1 to 2, so 8 rows in all.
        Assert.Equal(8L, Query("SELECT COUNT(*) FROM tblETData"))
        Assert.Equal(4L, Query("SELECT COUNT(*) FROM tblETData WHERE ET = 7.5"))
    End Sub

    <Fact>
    Public Sub AFileWhoseRecordsAreNotItsLinesStopsTheImport()
        Dim messages As List(Of String) = Import(EtFile("blank.csv", 1, 2, 5.5, blankLineAt:=3), EtFile("after.csv", 3, 3, 5.5))
        Assert.StartsWith("There was a problem with the import", Assert.Single(messages))
        ' The failure in blank.csv ends the import before after.csv, so no rows remain.
        Assert.Equal(0L, Query("SELECT COUNT(*) FROM tblETData"))
    End Sub

    <Fact>
    Public Sub AFileThatTblETDataRefusesIsReported()
        Dim file As String = EtFile("nodate.csv", 1, 2, 5.5)
        ' Empties the date of pixel 1 on June 1, so that row lacks a value for Dates.
        System.IO.File.WriteAllText(file, System.IO.File.ReadAllText(file).Replace("1,2011-06-01,", "1,,"))
        Assert.Contains("Dates", Assert.Single(Import(file)))
    End Sub

    <Fact>
    Public Sub AMissingDatabaseIsReportedAndEndsTheImport()
        ' This file does not exist, and its name puts "missing" into the expected message.
        form.ConnectionString = "Data Source=" & Path.Combine(Path.GetTempPath(), "missing.sdf")
        Assert.Contains("missing", Assert.Single(Import(EtFile("a.csv", 1, 1, 5.5))))
    End Sub
End Class
