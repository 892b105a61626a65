Imports Mono.Data.Sqlite

Public Class SaveTests
    ''' <summary>
    ''' The schema is read once for the class, from the test assembly's folder, so ScaleSales.sql
    ''' must be copied there.
    ''' </summary>
    Private Shared ReadOnly Schema As String = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ScaleSales.sql"))

    ''' <summary>A deli database made from src/ScaleSales.sql, or from the given SQL.</summary>
    Private Shared Function NewDb(Optional Sql As String = Nothing) As String
        ' GetTempFileName creates an empty file, which SQLite opens as an empty database. The
        ' whole script then runs in one ExecuteNonQuery.
        NewDb = IO.Path.GetTempFileName
        Using c As New SqliteConnection("Data Source=" & NewDb), cmd As New SqliteCommand(If(Sql, Schema), c)
            c.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Function

    Private Shared Function Conn(File As String, Enabled As Boolean, Scope As Boolean) As BaseConnectionString
        ' Enabled decides whether the plug-in writes to this connection at all. Scope decides
        ' whether it writes inside a TransactionScope, which the last test shows is rolled back as
        ' a whole.
        Return New BaseConnectionString With {.ConnectionString = "Provider=VFPOLEDB.1;Data Source=" & File, .Enabled = Enabled, .SupportsTransactionScope = Scope}
    End Function

    ''' <summary>The rows written, a text each; the stamp gives its length, 19 without milliseconds.</summary>
    Private Shared Function Rows(File As String) As List(Of String)
        Rows = New List(Of String)
        ' SSDate is cast to text so that the test sees the stored form. The stamp changes on every
        ' run, so only its length is compared. Ordering by rowid gives the insert order.
        Using c As New SqliteConnection("Data Source=" & File), cmd As New SqliteCommand("Select SSScaleNo, SSReceipt, SSRowNo, Cast(SSDate As Text), SSWeight, SSAmount, SSPLU, SSTranCode, SSDocRef, Length(SSStamp) From ScaleSales Order By rowid", c)
            c.Open()
            Using r = cmd.ExecuteReader
                While r.Read
                    Rows.Add(String.Join("|", Enumerable.Range(0, r.FieldCount).Select(Function(i) r.GetValue(i))))
                End While
            End Using
        End Using
    End Function

    ''' <summary>Saves a receipt of scale 7 through the plug-in; Errors gets what it wrote to standard error.</summary>
    Private Shared Function Save(ByRef Errors As String, ParamArray Conns As BaseConnectionString()) As Boolean
        Dim oTransaction As New Transaction2
        oTransaction.TransactionHeader.THDate = New Date(2026, 12, 15, 12, 30, 45, 678)
        oTransaction.ScaleReceiptData.ScaleSerial = 7
        oTransaction.ScaleReceiptData.ReceiptNo = "R00012345678"
        ' The lines are out of row order, and row 3 has type X. The expected rows show that row 3
        ' is not written, while the others are written in RowNo order (1, 2, 4, 5) and renumbered
        ' 0001 to 0004.
        For Each L In {"5 A 4 1 4", "1 S 123 0.5 2.5", "3 X 9 1 1", "2 R 7 2 3.1", "4 N 8 1 0.99"}
            Dim F = L.Split(" "c)
            oTransaction.TransactionLines.Add(New TransactionLine With {.RowNo = F(0), .ItemObject = New Item With {.ItmType = F(1), .ItmCode = F(2)}, .Qty = Val(F(3)), .TotValueTI = Val(F(4))})
        Next
        ' The plug-in's messages go to standard error. Finally restores the real stream even if
        ' SaveTransaction throws, and Errors still receives what was written.
        Dim Err As New IO.StringWriter, StdErr = Console.Error
        Console.SetError(Err)
        Try
            ' Only the connections are set, and every other setting keeps its default.
            Return New Host(New clsPluginSettings With {.ConnectionStrings = Conns.ToList}.SerializeToXML).Plugin.SaveTransaction(oTransaction)
        Finally
            Console.SetError(StdErr)
            Errors = Err.ToString
        End Try
    End Function

    <Fact> Public Sub SavesTheDeliLinesOnEveryEnabledConnection()
        Dim Scoped = NewDb(), Plain = NewDb(), Disabled = NewDb(), Errors = ""
        Assert.True(Save(Errors, Conn(Scoped, True, True), Conn(Plain, True, False), Conn(Disabled, False, False)), Errors)
        ' Worked example for scale 7 and receipt "R00012345678": the row starts "007|0012345678".
        ' The date 12:30:45.678 is stored without its milliseconds, and the PLU is "@" followed by
        ' the type and code, as in "@S123". The two empty fields are SSTranCode and SSDocRef, and
        ' the stamp has 19 characters.
        Dim Lines = {"0001|2026-12-15 12:30:45|0.5|2.5|@S123|||19", "0002|2026-12-15 12:30:45|2|3.1|@R7|||19",
            "0003|2026-12-15 12:30:45|1|0.99|@N8|||19", "0004|2026-12-15 12:30:45|1|4|@A4|||19"}
        Assert.Equal(Lines.Select(Function(l) "007|0012345678|" & l), Rows(Scoped))
        ' The scoped and plain connections must receive identical rows, and the disabled one must
        ' receive none.
        Assert.Equal(Rows(Scoped), Rows(Plain))
        Assert.Empty(Rows(Disabled))
    End Sub

    <Fact> Public Sub FailsWithoutAnEnabledConnection()
        Dim Errors = ""
        Assert.False(Save(Errors, Conn(NewDb(), False, True)))
        Assert.Contains("There is no active connection string in the Deli Plugin 'Saves Transaction to a Deli Table'!", Errors)
    End Sub

    <Fact> Public Sub AFailedConnectionFailsTheSaveButTheOthersAreWritten()
        Dim Good = NewDb(), Errors = ""
        ' The first connection points at an empty file with no ScaleSales table, so it fails. The
        ' second still receives all 4 rows, so a failure does not stop the connections after it.
        Assert.False(Save(Errors, Conn(IO.Path.GetTempFileName, True, False), Conn(Good, True, True)))
        Assert.Contains("Could not save to VFP Table!", Errors)
        Assert.Equal(4, Rows(Good).Count)
    End Sub

    <Fact> Public Sub ALineFailingPartWayRollsBackOnlyTheScopedConnection()
        ' The check rejects the third row to be written, @N8, after @S123 and @R7 have gone into
        ' each database.
        Dim Sql = Schema.Replace("SSPLU Char(20)", "SSPLU Char(20) Check (SSPLU <> '@N8')")
        Dim Scoped = NewDb(Sql), Plain = NewDb(Sql), Errors = ""
        Assert.False(Save(Errors, Conn(Scoped, True, True), Conn(Plain, True, False)))
        ' The scoped database keeps nothing, while the plain one keeps the two rows written before
        ' the failure.
        Assert.Empty(Rows(Scoped))
        Assert.Equal({"@S123", "@R7"}, Rows(Plain).Select(Function(r) r.Split("|"c)(6)))
    End Sub
End Class
