Imports CloudApi
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' A site's export file synced to the cloud API stand-in by the site's processor, started with
''' StartTask as the service starts it.
''' </summary>
Public Class SyncTests
    Implements IDisposable

    Private ReadOnly server As New CloudApiServer(New Uri(ApiUrl).Port)

    Public Sub New()
        server.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Stop()
    End Sub

    ''' <summary>
    ''' Returns one table's records under a site key. The default KEY1 matches Site's default key.
    ''' </summary>
    Private Function Records(table As String, Optional siteKey As String = "KEY1") As List(Of JObject)
        Return server.TablesOf(siteKey)(table).Values.ToList()
    End Function

    Private Function Unit(name As String) As JObject
        ' Single makes a missing or duplicated unit fail the test. User uses SingleOrDefault
        ' instead, so it returns Nothing for a removed user.
        Return Records("units").Single(Function(u) u("UnitName").ToString() = name)
    End Function

    Private Function User(name As String) As JObject
        Return Records("users").SingleOrDefault(Function(u) u("UserName").ToString() = name)
    End Function

    Private Function UserNumberOn(unitName As String, userName As String) As Integer
        ' Finds the link whose unit and user ObjectIDs both match and returns 0 when there is
        ' none.
        Dim link = Records("userstounits").SingleOrDefault(Function(l) l("UnitId").Equals(Unit(unitName)("ObjectID")) And l("UserId").Equals(User(userName)("ObjectID")))
        Return If(link Is Nothing, 0, CInt(link("UserNumber")))
    End Function

    Private Function CardOf(number As Integer) As JObject
        ' CardNumber is compared as a Long.
        Return Records("cards").SingleOrDefault(Function(c) CLng(c("CardNumber")) = number)
    End Function

    Private Function FirstFile(format As String) As List(Of String)
        ' The records are rented A101, suspended A102 and vacant A103. Every format except
        ' DIGIGATE.FIL also gets a second A102 tenant with user number 2 at index 2, giving four
        ' records. The DIGIGATE record ignores userNumber.
        FirstFile = New List(Of String) From {
            Record(format, "A101", "1111", "Smith", "John", "R"),
            Record(format, "A102", "2222", "Doe", "Jane", "S"),
            Record(format, "A103", "", "", "", "V")}
        If format <> "DIGIGATE.FIL" Then FirstFile.Insert(2, Record(format, "A102", "3333", "Roe", "Max", "R", 2))
    End Function

    <Theory>
    <InlineData("PTI.DAT")>
    <InlineData("DIGIGATE.FIL")>
    <InlineData("")>
    Public Sub An_export_file_leaves_users_units_cards_and_links_as_its_records_say(format As String)
        ' An empty format falls to Record's Case Else layout.
        WriteSettings({Site(format)})

        Dim result = RunFile(FirstFile(format))

        Dim count = FirstFile(format).Count
        ' There are no errors, so the header is, for example, "4,0,0" for PTI.DAT or "3,0,0" for
        ' DIGIGATE.FIL.
        Assert.Equal($"{count},0,0", result(0))
        Assert.Contains(result, Function(l) l.StartsWith("A101,Rented,") And l.Contains("John"))
        Assert.Contains("A103,Vacant,", result)
        Assert.True(CBool(Unit("A101")("IsRented")) And Not CBool(Unit("A101")("IsSuspended")))
        Assert.True(CBool(Unit("A102")("IsRented")) And CBool(Unit("A102")("IsSuspended")))
        Assert.False(CBool(Unit("A103")("IsRented")))
        Assert.Equal(1, UserNumberOn("A101", "John Smith"))
        Assert.Equal(1, UserNumberOn("A102", "Jane Doe"))
        Assert.True(CBool(User("Jane Doe")("IsSuspended")))
        Assert.Equal(User("John Smith")("ObjectID"), CardOf(1111)("UserId"))
        Assert.Contains(Records("cardstounits"), Function(l) l("CardId").Equals(CardOf(2222)("ObjectID")) And l("UnitId").Equals(Unit("A102")("ObjectID")))
        Assert.Contains(Records("userstoaccesslevels"), Function(l) l("UserId").Equals(User("John Smith")("ObjectID")))
        If format <> "DIGIGATE.FIL" Then
            Assert.Equal(2, UserNumberOn("A102", "Max Roe"))
            Assert.Contains(Records("cardstounits"), Function(l) l("CardId").Equals(CardOf(3333)("ObjectID")) And l("UnitId").Equals(Unit("A102")("ObjectID")))
        End If
        ' There must be exactly one processed-data upload holding one data record per file record,
        ' and exactly one result upload.
        Assert.Equal(count, server.ProcessData.Single()("DataRecords").Count())
        Assert.Single(server.ProcessResults)
        ' No ".proc" file may be left behind.
        Assert.False(IO.File.Exists(IO.Path.Combine(Folder, "pti.dat.proc")))
    End Sub

    <Fact>
    Public Sub A_second_file_vacates_a_unit_renames_a_tenant_takes_a_trailing_Z_as_user_2_and_refuses_a_code_of_another_user()
        WriteSettings({Site("PTI.DAT")})
        RunFile(FirstFile("PTI.DAT"))
        Dim janeId = User("Jane Doe")("ObjectID")

        ' This second file runs against the cloud state left by the first run.
        Dim result = RunFile({
            Record("PTI.DAT", "A101", "", "", "", "V"),
            Record("PTI.DAT", "A102", "2222", "Poe", "Jane", "S"),
            Record("PTI.DAT", "A102Z", "3333", "Roe", "Max", "R"),
            Record("PTI.DAT", "A103", "", "", "", "V"),
            Record("PTI.DAT", "A104", "2222", "Brown", "Bob", "R")})

        Assert.False(CBool(Unit("A101")("IsRented")))
        ' Vacating A101 removes John Smith and his card 1111.
        Assert.Null(User("John Smith"))
        Assert.Null(CardOf(1111))
        ' The same ObjectID under a new name shows Jane was renamed, not replaced.
        Assert.Equal(janeId, User("Jane Poe")("ObjectID"))
        Assert.Equal(1, UserNumberOn("A102", "Jane Poe"))
        Assert.Equal(2, UserNumberOn("A102", "Max Roe"))
        Assert.DoesNotContain(Records("units"), Function(u) u("UnitName").ToString() = "A102Z")
        Assert.Null(User("Bob Brown"))
        Assert.False(CBool(Unit("A104")("IsRented")))
        Assert.Equal("5,1,5", result(0))
        Assert.Contains("Access Code '2222' is already assigned to another user.", result)
    End Sub

    <Fact>
    Public Sub Two_sites_with_the_same_unit_and_code_each_keep_their_own_tenant_under_their_site_key()
        ' Each site has its own key, export file and result file. RunFiles gives the files to the
        ' processors in settings order.
        Dim west = Site("PTI.DAT", "KEYW")
        west.SiteName = "West"
        west.PMSDataFilePath = IO.Path.Combine(Folder, "west.dat")
        west.ResultDataFilePath = IO.Path.Combine(Folder, "WestResult.dat")
        WriteSettings({Site("PTI.DAT", "KEYE"), west})

        Dim results = RunFiles({Record("PTI.DAT", "D401", "8001", "Ng", "Tom", "R")}, {Record("PTI.DAT", "D401", "8001", "Bee", "Ann", "R")})

        For Each tenant In {("KEYE", "Tom Ng"), ("KEYW", "Ann Bee")}
            Dim unit = Records("units", tenant.Item1).Single()
            Dim user = Records("users", tenant.Item1).Single()
            Assert.Equal("D401", unit("UnitName").ToString())
            Assert.True(CBool(unit("IsRented")))
            Assert.Equal(tenant.Item2, user("UserName").ToString())
            Assert.Equal(user("ObjectID"), Records("userstounits", tenant.Item1).Single(Function(l) l("UnitId").Equals(unit("ObjectID")))("UserId"))
            Assert.Equal(user("ObjectID"), Records("cards", tenant.Item1).Single(Function(c) CLng(c("CardNumber")) = 8001)("UserId"))
        Next
        ' Each result holds only the header and one record line, so neither site adds data record
        ' lines.
        Assert.All(results, Sub(r) Assert.Equal("1,0,0", r(0)))
        Assert.All(results, Sub(r) Assert.Equal(2, r.Length))
    End Sub

    <Fact>
    Public Sub Refused_credentials_change_nothing_and_report_the_error()
        WriteSettings({Site("PTI.DAT", siteKey:="")})

        Dim result = RunFile(FirstFile("PTI.DAT"))

        ' Four records were read before sign-in failed, giving one error and no first error line.
        Assert.Equal("4,1,0", result(0))
        Assert.Contains("ex.Message=Sign in failed", result)
        Assert.Contains(LogLines.ToArray(), Function(l) l.StartsWith("**E**") And l.Contains("Sign in failed"))
        ' The throw comes before APIInsertProcessedData, so nothing is uploaded.
        Assert.Empty(server.ProcessData)
    End Sub
End Class
