' Uses ControlClass as a Windows Forms program would, against the back end at the host and port given.
Imports ZenvaVex
Imports ZenvaVex.ControlClass

Module Program
    ''' <summary>
    ''' One client serves every call below, so ErrorString and ReceivedData always describe the call
    ''' made just before they are read.
    ''' </summary>
    Private Client As New ControlClass

    Private Sub Show(ByVal what As String, ByVal ok As Boolean, Optional ByVal result As String = "")
        Console.WriteLine(what & ": " & If(ok, "ok " & result, "failed: " & Client.ErrorString))
    End Sub

    Private Sub Logo(ByVal controlType As LogoObjectControlType, ByVal value As String, Optional ByVal dataType As ObjectDataObjectType = ObjectDataObjectType.Tanımsız)
        ' VB evaluates arguments left to right, so ReceivedData is read after LogoObjectControl
        ' has finished and holds that call's answer.
        Show(controlType.ToString(), Client.LogoObjectControl(controlType, dataType, Encoding.UTF8.GetBytes(value)), Encoding.UTF8.GetString(Client.ReceivedData))
    End Sub

    Sub Main(ByVal args As String())
        ' The host comes from the first command-line argument and the port from the second; with
        ' fewer than two arguments this line throws.
        Client.Connection(args(0), args(1))
        Show("Connection", Client.GetConnection)
        If Not Client.GetConnection Then Return

        ' The firm, period, user and password must be set before SetConnection, which logs in with
        ' them.
        Logo(LogoObjectControlType.LogoObject_SetFirma, "001")
        Logo(LogoObjectControlType.LogoObject_SetDonem, "01")
        Logo(LogoObjectControlType.LogoObject_SetUser, "LOGO")
        Logo(LogoObjectControlType.LogoObject_SetPassword, "secret")
        Logo(LogoObjectControlType.LogoObject_SetConnection, "")
        Logo(LogoObjectControlType.LogoObject_NewRecord, "<ITEM><CODE>ST01</CODE><PRICE>12.5</PRICE></ITEM>", ObjectDataObjectType.Malzeme)
        ' The stock code argument is read before the call runs, so it is the reference that
        ' NewRecord returned. The result is read after the call. Against the back end the tests
        ' use, the price 12.5 times the amount "2" gives 25.
        Show("LogoObjectGetStockPrice", Client.LogoObjectGetStockPrice(Fiyattipi.Tanımlı_Satış_Fiyatı, Encoding.UTF8.GetString(Client.ReceivedData), Today.ToString("yyyy-MM-dd"), "0", "2", "1", "0"), Encoding.UTF8.GetString(Client.ReceivedData))

        ' Both queries are queued under distinct table names, and GetData sends them together.
        Client.SqlControl_Query_Add("SELECT current_database() AS database", "info")
        Client.SqlControl_Query_Add("SELECT n FROM generate_series(1, 3) AS n", "numbers")
        ' An environment variable that is not set gives Nothing, so the fallback is used.
        Dim pg = Function(name As String, fallback As String) If(Environment.GetEnvironmentVariable(name), fallback)
        Show("SqlControl_Query_GetData", Client.SqlControl_Query_GetData(GetDataType.DatasetXml, pg("PGHOST", "127.0.0.1"), pg("PGDATABASE", "backend"), pg("PGUSER", "backend"), pg("PGPASSWORD", "backend")), vbNewLine & Encoding.UTF8.GetString(Client.ReceivedData))

        ' SablonNoAl gives an empty string when it fails, which is why the next line tests for
        ' that.
        Dim number = Client.SablonNoAl("SATIS", "IRSALIYE", "1", 1, "ST01", "AD", "2", "F0001", "B0001")
        Show("SablonNoAl", number <> "", number)
        Client.Close()
    End Sub
End Module
