Imports ZenvaVex
Imports ZenvaVex.ControlClass

Public Class ControlClassTests
    ''' <summary>
    ''' One back end is started for the whole class on a free loopback port. Every client in these
    ''' tests connects to it, so the template counters it holds are shared between tests.
    ''' </summary>
    Private Shared ReadOnly Port As Integer = StartBackEnd()
    ''' <summary>
    ''' The PostgreSQL host, database, user and password, in that order, come from the PG
    ''' environment variables, with local defaults when they are not set.
    ''' </summary>
    Private Shared ReadOnly Pg As String() = {If(Environment.GetEnvironmentVariable("PGHOST"), "127.0.0.1"), If(Environment.GetEnvironmentVariable("PGDATABASE"), "backend"), If(Environment.GetEnvironmentVariable("PGUSER"), "backend"), If(Environment.GetEnvironmentVariable("PGPASSWORD"), "backend")}

    Private Shared Function FreePort() As Integer
        ' Binding to port 0 makes the system choose an unused port. The port is read and released
        ' at once, so nothing is listening on it when the caller gets it.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Function

    Private Shared Function StartBackEnd() As Integer
        ' The function name serves as the result variable, so the chosen port is both passed to
        ' Start and returned.
        StartBackEnd = FreePort()
        BackEnd.BackEnd.Start(StartBackEnd)
    End Function

    ''' <summary>
    ''' Gives a client that is already connected and fails the test if it cannot connect.
    ''' </summary>
    Private Shared Function Connected() As ControlClass
        Dim client As New ControlClass
        client.Connection("127.0.0.1", Port)
        Assert.True(client.GetConnection)
        Return client
    End Function

    Private Shared Function Logo(ByVal client As ControlClass, ByVal controlType As LogoObjectControlType, ByVal value As String, Optional ByVal dataType As ObjectDataObjectType = ObjectDataObjectType.Tanımsız) As Boolean
        ' The value is sent as UTF-8, and the data type defaults to Tanımsız.
        Return client.LogoObjectControl(controlType, dataType, Encoding.UTF8.GetBytes(value))
    End Function

    ''' <summary>
    ''' Sets only the firm, user and password that SetConnection requires; the period is left unset.
    ''' </summary>
    Private Shared Function LoggedIn() As ControlClass
        Dim client = Connected()
        Logo(client, LogoObjectControlType.LogoObject_SetFirma, "001")
        Logo(client, LogoObjectControlType.LogoObject_SetUser, "LOGO")
        Logo(client, LogoObjectControlType.LogoObject_SetPassword, "secret")
        Assert.True(Logo(client, LogoObjectControlType.LogoObject_SetConnection, ""))
        Return client
    End Function

    Private Shared Function Received(ByVal client As ControlClass) As String
        ' ReceivedData holds the answer to the client's most recent call.
        Return Encoding.UTF8.GetString(client.ReceivedData)
    End Function

    <Fact>
    Public Sub SqlControl_Query_Add_RefusesATableNameTwiceUntilCleared()
        ' No connection is needed here, because queued queries stay in the client until GetData or
        ' Clear.
        Dim client As New ControlClass
        Assert.Equal("", client.SqlControl_Query_Add("SELECT 1", "t"))
        ' Adding a second query under the same table name is refused with a message instead of an
        ' empty string.
        Assert.Equal("Aynı Tablo İsminden Zaten Var.", client.SqlControl_Query_Add("SELECT 2", "t"))
        client.SqlControl_Query_Clear()
        Assert.Equal("", client.SqlControl_Query_Add("SELECT 2", "t"))
    End Sub

    <Fact>
    Public Sub Connection_OpensAndCloses_AndFailsWhereNothingListens()
        Dim client As New ControlClass
        Dim opened, closed As Boolean
        AddHandler client.ConnectionOpen, Sub() opened = True
        AddHandler client.ConnectionClose, Sub() closed = True
        Assert.True(client.Connection("127.0.0.1", Port))
        Assert.True(opened)
        Assert.True(client.GetConnection)
        client.Close()
        ' ConnectionClose may be raised after Close returns, so the test polls for up to ten
        ' seconds.
        Dim deadline = Now.AddSeconds(10)
        While Not closed AndAlso Now < deadline
            Threading.Thread.Sleep(10)
        End While
        Assert.True(closed)

        Dim nowhere As New ControlClass
        ' A freshly released port has no listener, so the expected result is failure with a
        ' non-empty ErrorString.
        Assert.False(nowhere.Connection("127.0.0.1", FreePort()))
        Assert.False(nowhere.GetConnection)
        Assert.NotEqual("", nowhere.ErrorString)
    End Sub

    <Fact>
    Public Sub SetConnection_NeedsFirmUserAndPassword()
        Dim client = Connected()
        ' Before log-in, GetConnection is expected to fail.
        Assert.False(Logo(client, LogoObjectControlType.LogoObject_GetConnection, ""))
        Logo(client, LogoObjectControlType.LogoObject_SetFirma, "001")
        Logo(client, LogoObjectControlType.LogoObject_SetUser, "LOGO")
        Assert.False(Logo(client, LogoObjectControlType.LogoObject_SetConnection, ""))
        ' The test expects the error text to carry the LogoObjectControlError tag.
        Assert.Contains("LogoObjectControlError", client.ErrorString)
        Logo(client, LogoObjectControlType.LogoObject_SetPassword, "secret")
        Assert.True(Logo(client, LogoObjectControlType.LogoObject_SetConnection, ""))
        Assert.True(Logo(client, LogoObjectControlType.LogoObject_GetConnection, ""))
    End Sub

    <Fact>
    Public Sub Records_AreAddedAndRemoved_AndCheckedWhenTheCheckIsOn()
        Dim client = LoggedIn()
        Assert.True(Logo(client, LogoObjectControlType.LogoObject_NewRecord, "<ITEM/>", ObjectDataObjectType.Cari_Kart))
        Dim reference = Received(client)
        ' The reference from NewRecord removes the record once. The second removal fails because
        ' the record is gone.
        Assert.True(Logo(client, LogoObjectControlType.LogoObject_RemoveRecord, reference, ObjectDataObjectType.Cari_Kart))
        Assert.False(Logo(client, LogoObjectControlType.LogoObject_RemoveRecord, reference, ObjectDataObjectType.Cari_Kart))

        ' Malformed XML is accepted while the check is off and rejected once SetCheckTrue is on.
        Assert.True(Logo(client, LogoObjectControlType.LogoObject_NewRecord, "<ITEM>", ObjectDataObjectType.Cari_Kart))
        Logo(client, LogoObjectControlType.LogoObject_SetCheckTrue, "")
        Assert.False(Logo(client, LogoObjectControlType.LogoObject_NewRecord, "<ITEM>", ObjectDataObjectType.Cari_Kart))
    End Sub

    <Fact>
    Public Sub LogoObjectGetStockPrice_IsThePriceOfTheMaterialTimesTheAmount()
        Dim client = LoggedIn()
        Logo(client, LogoObjectControlType.LogoObject_NewRecord, "<ITEM><PRICE>2.5</PRICE></ITEM>", ObjectDataObjectType.Malzeme)
        ' The material's reference is passed as the stock code, and with the amount 4 the price
        ' 2.5 gives 10.
        Assert.True(client.LogoObjectGetStockPrice(Fiyattipi.Tanımlı_Satış_Fiyatı, Received(client), "2026-12-15", "0", "4", "1", "0"))
        Assert.Equal("10", Received(client))
    End Sub

    <Fact>
    Public Sub CSLibraryControl_HandsItsDataBack()
        Dim client = Connected()
        ' The back end hands the CSLibrary data back unchanged, so the same bytes are received.
        Assert.True(client.CSLibraryControl("Echo", Encoding.UTF8.GetBytes("data")))
        Assert.Equal("data", Received(client))
    End Sub

    <Fact>
    Public Sub WriteErrorLog_AddsItsLineToTheDaysFile()
        Dim client As New ControlClass
        ' The GUID makes the line unique, so a line left by an earlier run cannot satisfy the
        ' assertion.
        Dim line = "test " & Guid.NewGuid().ToString()
        client.WriteErrorLog(line)
        Dim file = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs", "ZenvaVex-" & Now.ToString("yyyy-MM-dd") & ".log")
        Assert.Contains(IO.File.ReadAllLines(file), Function(l) l.StartsWith("[ERROR]") AndAlso l.EndsWith(line))
    End Sub

    <Fact>
    Public Sub SqlControl_Query_GetData_ReturnsEachQueryAsATable_OrTheDatabasesMessage()
        Dim client = Connected()
        client.SqlControl_Query_Add("SELECT 1 AS one", "first")
        client.SqlControl_Query_Add("SELECT 'b' AS two", "second")
        Assert.True(client.SqlControl_Query_GetData(GetDataType.DatasetXml, Pg(0), Pg(1), Pg(2), Pg(3)))
        Dim ds As New Data.DataSet
        ' XML without a schema is read back with its columns as strings, which is why the expected
        ' value is "1" and not 1.
        ds.ReadXml(New IO.StringReader(Received(client)))
        Assert.Equal("1", ds.Tables("first").Rows(0)("one"))
        Assert.Equal("b", ds.Tables("second").Rows(0)("two"))
        Assert.True(client.SqlControl_Query_GetData(GetDataType.JSON, Pg(0), Pg(1), Pg(2), Pg(3)))
        ' The JSON maps each table name to an array of its rows, with the number 1 left unquoted.
        Assert.Equal("{""first"":[{""one"":1}],""second"":[{""two"":""b""}]}", Received(client))

        ' The first two queries stay queued, so this third one makes the whole call fail, and the
        ' database's message names the missing table.
        client.SqlControl_Query_Add("SELECT * FROM no_such_table", "third")
        Assert.False(client.SqlControl_Query_GetData(GetDataType.JSON, Pg(0), Pg(1), Pg(2), Pg(3)))
        Assert.Contains("no_such_table", client.ErrorString)
    End Sub

    <Fact>
    Public Sub DataFirmaDonemWrite_ProvesTheDatabaseSettings()
        Dim client = Connected()
        Assert.True(client.DataFirmaDonemWrite(Pg(0), Pg(1), "reports", Pg(2), Pg(3), "SELECT 1", "SELECT 2", "SELECT 3", "1", "001"))
        ' The same settings with a wrong password are expected to fail the database log-in, with a
        ' message that mentions the password.
        Assert.False(client.DataFirmaDonemWrite(Pg(0), Pg(1), "reports", Pg(2), "wrong", "SELECT 1", "SELECT 2", "SELECT 3", "1", "001"))
        Assert.Contains("password", client.ErrorString)
    End Sub

    <Fact>
    Public Sub FirmaBilgisiGonder_AndFirmaKontrol_AgainstTheSessionsFirm()
        Dim client = LoggedIn()
        Assert.True(client.FirmaBilgisiGonder("ACME LTD"))
        Assert.False(client.FirmaBilgisiGonder(""))
        ' "001" is the firm set by LoggedIn. Any other firm fails, and the error names it.
        Assert.True(client.FirmaKontrol("001"))
        Assert.False(client.FirmaKontrol("002"))
        Assert.Contains("002", client.ErrorString)
    End Sub

    <Fact>
    Public Sub Templates_AreListed_Numbered_AndCommitted()
        Dim client = Connected()
        Assert.Equal("1;IRS-{FISNO}-{SAYAC}" & vbNewLine & "2;{STOKKODU}-{MIKTAR}{BIRIM}-{SAYAC}", client.SablonListesiAl("SATIS", "IRSALIYE"))
        ' No template number has been taken on this connection yet, so there is nothing to commit.
        Assert.False(client.SablonNoGuncelle())
        ' Template 2 is filled with stock code ST01, amount 5 and unit AD. The counter starts at 0
        ' and moves up by the step 3, giving ST01-5AD-3.
        Assert.Equal("ST01-5AD-3", client.SablonNoAl("SATIS", "IRSALIYE", "2", 3, "ST01", "AD", "5", "F1", "B1"))
        Assert.True(client.SablonNoGuncelle())
        ' Because 3 was committed, a step of 1 gives 4.
        Assert.Equal("ST01-5AD-4", client.SablonNoAl("SATIS", "IRSALIYE", "2", 1, "ST01", "AD", "5", "F1", "B1"))
        ' An unknown template yields an empty string.
        Assert.Equal("", client.SablonNoAl("SATIS", "IRSALIYE", "9", 1, "ST01", "AD", "5", "F1", "B1"))
    End Sub
End Class
