Imports Xunit

''' <summary>GetUpdate, GetFilteredUpdate, UploadData and their test methods.</summary>
Public Class UpdateAndUploadTests

    ''' <summary>
    ''' Shared so that successive NewId calls draw from one sequence instead of each creating a new
    ''' generator.
    ''' </summary>
    Private Shared ReadOnly Random As New Random()

    Private Shared Function NewId() As String
        ' IDs fall between 1000 and Integer.MaxValue - 1, above the IDs 1 and 2 that the seeded
        ' rows used here have.
        Return Random.Next(1000, Integer.MaxValue).ToString()
    End Function

    <Fact>
    Public Sub GetUpdateReturnsExactlyTheRowsChangedSinceTheDevicesTimestamp()
        ' Starting from the newest timestamp the device already holds keeps rows left by earlier
        ' tests out of this test's results.
        Dim since As ULong = NewestTimestamp("DemoHHReplication", "Customer", 50)
        Dim a As String = NewId(), b As String = NewId()
        ' Inserting a and b and then modifying a gives a a later timestamp than b, so the update
        ' lists b before a. Rows come in timestamp order, and the timestamp is the fourth value of
        ' each row here.
        UploadData("DemoHHReplication", "Customer", "insert", 50, Recordset("CustomerID,Name,RouteID", "CustomerID", {a, "Bakery", "5"}, {b, "Chemist", "6"}))
        UploadData("DemoHHReplication", "Customer", "modify", 50, Recordset("CustomerID,Name,RouteID", "CustomerID", {a, "Big Bakery", "5"}))

        Dim res As XElement = GetUpdate("DemoHHReplication", "Customer", 50, since)
        Assert.Equal("complete", res.Text("status"))
        Dim changed As List(Of List(Of String)) = Rows(res)
        Assert.Equal({b, a}, changed.Select(Function(r) r(0)))
        Assert.Equal("Big Bakery", changed(1)(1))
        ' Every returned timestamp is strictly greater than since, so a row stamped exactly at
        ' since is not sent again.
        Assert.True(changed.All(Function(r) ULong.Parse(r(3)) > since))

        Dim newest As ULong = changed.Max(Function(r) ULong.Parse(r(3)))
        ' Asking again from the newest returned timestamp yields no rows, which is how a device
        ' knows it is caught up.
        Assert.Empty(Rows(GetUpdate("DemoHHReplication", "Customer", 50, newest)))
    End Sub

    <Fact>
    Public Sub GetUpdateIsPartialBeyondTheTablesMaxRowsAndTheNextCallGetsTheRest()
        Dim since As ULong = NewestTimestamp("DemoHHReplication", "Customer", 50)
        ' 101 IDs are drawn and Distinct drops any repeat, so the list normally holds 101 IDs: one
        ' more than the 100 rows the first call returns.
        Dim ids As List(Of String) = Enumerable.Range(0, 101).Select(Function(i) NewId()).Distinct().ToList()
        UploadData("DemoHHReplication", "Customer", "insert", 50, Recordset("CustomerID,Name", "CustomerID", ids.Select(Function(id) {id, "Shop"}).ToArray()))

        Dim first As XElement = GetUpdate("DemoHHReplication", "Customer", 50, since)
        ' The first call stops after 100 rows, in upload order, and reports partial.
        Assert.Equal("partial", first.Text("status"))
        Assert.Equal(ids.Take(100), Rows(first).Select(Function(r) r(0)))
        ' Passing the last row's timestamp as the next start fetches the remainder; with 101 IDs
        ' that is one row and status complete.
        Dim rest As XElement = GetUpdate("DemoHHReplication", "Customer", 50, ULong.Parse(Rows(first).Last()(3)))
        Assert.Equal("complete", rest.Text("status"))
        Assert.Equal(ids.Skip(100), Rows(rest).Select(Function(r) r(0)))
    End Sub

    <Fact>
    Public Sub GetUpdateAnswersDevicesThatCallAtTheSameTime()
        ' Fifty threads call GetUpdate from timestamp 0 at once and keep only the response
        ' element's name, so a Fault from any one of them fails the check.
        Dim answers(49) As String
        Dim threads As List(Of Threading.Thread) = Enumerable.Range(0, answers.Length).Select(Function(i) New Threading.Thread(
            Sub() answers(i) = GetUpdate("DemoHHReplication", "Customer", 50, 0).Name.LocalName)).ToList()
        threads.ForEach(Sub(t) t.Start())
        threads.ForEach(Sub(t) t.Join())
        Assert.All(answers, Sub(a) Assert.Equal("GetUpdateResponse", a))
    End Sub

    <Fact>
    Public Sub GetUpdateGivesRep002ForATableTheDeviceDatabaseDoesNotHold()
        ' A table the device database does not hold gives REP002.
        AssertFault(GetUpdate("DemoHHReplication", "NoSuchTable", 50, 0), "Server", "REP002")
    End Sub

    <Fact>
    Public Sub GetFilteredUpdateReturnsOnlyTheRowsOfThatFilter()
        Dim since As ULong = NewestTimestamp("DemoHHReplication", "Customer", 50)
        Dim a As String = NewId(), b As String = NewId()
        ' Filter ID 9 selects only b, whose RouteID is 9; the test form below shows the filter
        ' matching that third column.
        UploadData("DemoHHReplication", "Customer", "insert", 50, Recordset("CustomerID,Name,RouteID", "CustomerID", {a, "Route 8", "8"}, {b, "Route 9", "9"}))
        Dim res As XElement = GetUpdate("DemoHHReplication", "Customer", 50, since, 9)
        Assert.Equal("complete", res.Text("status"))
        Assert.Equal({b}, Rows(res).Select(Function(r) r(0)))
    End Sub

    <Fact>
    Public Sub TestFormsReturnTheTablesRows()
        Dim all As XElement = Post("GetUpdateTest", "str_Operation", "getupdate", "str_DatabaseName", "DemoHHReplication",
                                   "str_TableName", "Customer", "str_TableVersion", "1.0", "int_OrganisationID", "50")
        ' No timestamp is sent, so the form returns every row; seeded customer 1 must be among
        ' them, compared on its first three values.
        Assert.Contains({"1", "Corner Shop", "1"}, Rows(all).Select(Function(r) r.Take(3)))
        Dim filtered As XElement = Post("GetFilteredUpdateTest", "str_Operation", "getupdate", "str_DatabaseName", "DemoHHReplication",
                                        "str_TableName", "Customer", "str_TableVersion", "1.0", "int_OrganisationID", "50", "filterId", "2")
        ' With filterId 2, the third value (RouteID in the column order used above) is 2 in every
        ' returned row.
        Assert.Equal({"2"}, Rows(filtered).Select(Function(r) r(2)).Distinct())
    End Sub

    <Fact>
    Public Sub UploadDataInsertsAndLogsAFailedRowWhileTheOthersGoIn()
        Dim a As String = NewId(), b As String = NewId()
        Dim since As ULong = NewestTimestamp("SolsaVik", "TestPerson", 2)
        ' This first insert of a succeeds, so repeating a in the next recordset breaks the unique
        ' key.
        UploadData("SolsaVik", "TestPerson", "insert", 2, Recordset("PersonID,FirstName", "PersonID", {a, "First"}))
        Dim res As XElement = UploadData("SolsaVik", "TestPerson", "insert", 2, Recordset("PersonID,FirstName,LastName,JobTitle", "PersonID", {a, "Again", "y", "x"}, {b, "Second", "", Nothing}))
        ' The ack stays ok even though one row failed, because b still goes in after a's failure.
        Assert.Equal("ok", res.Text("ack"))

        Dim stored As List(Of List(Of String)) = Rows(GetUpdate("SolsaVik", "TestPerson", 2, since))
        Assert.Equal({a, b}, stored.Select(Function(r) r(0)))
        ' Empty and NULL stay distinct: LastName comes back as an empty string, while JobTitle
        ' comes back as Nothing because Rows maps an empty element with an attribute (xsi:nil) to
        ' Nothing.
        Assert.Equal({"Second", "", Nothing}, stored(1).Skip(1).Take(3))
        ' Exactly one error row is logged for the failed insert. It holds the database message and
        ' the row's values as name=value pairs joined by "; ".
        Dim statuses As List(Of String()) = LogRows("Operation = 'insert' AND XmlRowValues LIKE 'PersonID=" & a & ";%'")
        Assert.Single(statuses)
        Assert.Equal("error", statuses(0)(1))
        Assert.Contains("UNIQUE", statuses(0)(2))
        Assert.Equal("PersonID=" & a & "; FirstName=Again; LastName=y; JobTitle=x", statuses(0)(3))
    End Sub

    <Fact>
    Public Sub CheckedModifyRefusesAStaleVersionAndAcceptsTheCurrentOne()
        Dim id As String = NewId()
        UploadData("SolsaVik", "TestPerson", "insert", 2, Recordset("PersonID,FirstName", "PersonID", {id, "Ann"}))
        ' The row's last value, the same one NewestTimestamp reads, serves as the version token
        ' that checkedmodify receives in the Version column.
        Dim version As String = Rows(GetUpdate("SolsaVik", "TestPerson", 2, 0)).Single(Function(r) r(0) = id).Last()
        Dim columns As String = "PersonID,FirstName,Version"

        ' The token matches, so the change is applied, and the stored value changes, so sending
        ' the same token again is stale.
        UploadData("SolsaVik", "TestPerson", "checkedmodify", 2, Recordset(columns, "PersonID", {id, "Anne", version}))
        Dim stored As List(Of String) = Rows(GetUpdate("SolsaVik", "TestPerson", 2, 0)).Single(Function(r) r(0) = id)
        Assert.Equal("Anne", stored(1))

        ' The old token is refused: the name stays Anne, and the log records status refused for
        ' this row.
        UploadData("SolsaVik", "TestPerson", "checkedmodify", 2, Recordset(columns, "PersonID", {id, "Stale", version}))
        Assert.Equal("Anne", Rows(GetUpdate("SolsaVik", "TestPerson", 2, 0)).Single(Function(r) r(0) = id)(1))
        Assert.Equal("refused", LogRows("XmlRowValues LIKE 'PersonID=" & id & "; FirstName=Stale;%'").Single()(1))
    End Sub

    <Fact>
    Public Sub DatedModifyRefusesAnOlderDateModified()
        Dim id As String = NewId()
        Dim columns As String = "PersonID,FirstName,DateModified"
        ' datedmodify compares the sent DateModified with the stored one: a date a month earlier
        ' is ignored, and a date a month later is applied.
        UploadData("SolsaVik", "TestPerson", "insert", 2, Recordset(columns, "PersonID", {id, "Ann", "2026-03-01T10:00:00"}))
        UploadData("SolsaVik", "TestPerson", "datedmodify", 2, Recordset(columns, "PersonID", {id, "Older", "2026-02-01T10:00:00"}))
        UploadData("SolsaVik", "TestPerson", "datedmodify", 2, Recordset(columns, "PersonID", {id, "Newer", "2026-04-01T10:00:00"}))
        Dim stored As List(Of String) = Rows(GetUpdate("SolsaVik", "TestPerson", 2, 0)).Single(Function(r) r(0) = id)
        Assert.Equal("Newer", stored(1))
        ' The stored date is the sixth value and comes back with milliseconds appended.
        Assert.Equal("2026-04-01T10:00:00.000", stored(5))
    End Sub

    <Fact>
    Public Sub UploadDataAnswersAnEmptyRecordsetAndAnUnknownDatabase()
        ' A recordset with columns but no rows gets an ack text instead of a fault; an unknown
        ' database name gives REP003.
        Assert.Equal("no rows to upload", UploadData("SolsaVik", "TestPerson", "insert", 2, Recordset("PersonID", "PersonID")).Text("ack"))
        AssertFault(UploadData("NoSuchDatabase", "TestPerson", "insert", 2, Recordset("PersonID", "PersonID", {"1"})), "Server", "REP003")
    End Sub

    <Fact>
    Public Sub UploadDataTestCopiesTheTestPersonIntoSolsaVik()
        Dim since As ULong = NewestTimestamp("SolsaVik", "TestPerson", 2)
        ' The form copies person 2 with operation modify; since isolates that single changed row
        ' in the update.
        Assert.Equal("ok", Post("UploadDataTest", "str_Operation", "modify", "int_OrganisationID", "2", "PersonID", "2").Text("ack"))
        Dim person As List(Of String) = Rows(GetUpdate("SolsaVik", "TestPerson", 2, since)).Single()
        ' Values are compared as returned text, with the boolean as False and the date carrying
        ' milliseconds.
        Assert.Equal({"2", "Sean", "Walsh", "Engineer", "False", "2026-06-01T09:00:00.000"}, person.Take(6))
    End Sub

End Class
