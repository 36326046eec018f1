' Stand-in for the back-end server that ControlClass talks to over WebSocket; the real one drives the ERP's
' business objects and the company's databases. Each connection keeps one ERP object session (firm, period,
' user, password, data check, log-in, records by DataType), the firm and period settings, the firm's title and
' the template number it took; the templates of Sablonlar.txt and their counters are shared by all connections.
' SQL runs on PostgreSQL. Every command answers "ok" or "error", then the answer or message, compressed.
Imports WebSocketSharp
Imports WebSocketSharp.Server
Imports Npgsql
Imports ZenvaVex
Imports ZenvaVex.ControlClass

''' <summary>
''' Start loads each line of Sablonlar.txt as a template keyed by its first three
''' semicolon-separated fields, with its counter at zero, then serves Session on the loopback
''' address. A session takes each request as two frames: a text frame whose "|"-separated fields
''' name the command, then a binary frame of compressed data, answered by "ok" or "error" and a
''' compressed reply. SablonNoAl copies the shared counter plus an offset into the session without
''' changing it, and only SablonNoGuncelle later stores that value back, under the same lock Start
''' uses. ERP object calls other than the log-in settings need SetConnection first.
''' </summary>
Public Module BackEnd
    Public ReadOnly Sablonlar As New Dictionary(Of String, String)
    Public ReadOnly Sayaclar As New Dictionary(Of String, Integer)

    Sub Main(ByVal args As String())
        Start(CInt(args(0)))
        Console.WriteLine("Back end stand-in listening on ws://127.0.0.1:" & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Function Start(ByVal port As Integer) As WebSocketServer
        SyncLock Sayaclar
            Sablonlar.Clear()
            Sayaclar.Clear()
            For Each line In IO.File.ReadAllLines(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sablonlar.txt"))
                Dim f = line.Split(New Char() {";"c}, 4)
                Dim key = f(0) & ";" & f(1) & ";" & f(2)
                Sablonlar(key) = f(3)
                Sayaclar(key) = 0
            Next
        End SyncLock
        Dim server As New WebSocketServer(System.Net.IPAddress.Loopback, port)
        server.AddWebSocketService(Of Session)("/")
        server.Start()
        Return server
    End Function
End Module

Public Class Session
    Inherits WebSocketBehavior

    Private Command As String()
    Private Firma, Donem, Kullanici, Sifre, FirmaUnvan As String
    Private Check, Connected As Boolean
    Private ReadOnly Records As New Dictionary(Of String, String)
    Private LastRef As Integer
    Private FirmaDonemAyarlari As String()
    Private SablonKey As String
    Private SablonSayac As Integer

    Protected Overrides Sub OnMessage(ByVal e As MessageEventArgs)
        If e.IsText Then
            Command = e.Data.Split("|"c)
            Return
        End If
        Dim answer As Byte()
        Try
            If Command(0) = "CSLibrary" Then
                answer = e.RawData
            Else
                answer = Text.Encoding.UTF8.GetBytes(Run(Text.Encoding.UTF8.GetString(DECompressByte(e.RawData))))
            End If
            Send("ok")
        Catch ex As Exception
            answer = Text.Encoding.UTF8.GetBytes(ex.Message)
            Send("error")
        End Try
        Send(CompressByte(answer))
    End Sub

    Private Function Run(ByVal data As String) As String
        Dim p = Split(Command(1), "<#>")
        Select Case Command(0)
            Case "LogoObject"
                Return LogoObject(CType(CInt(Command(1)), LogoObjectControlType), Command(2), data)
            Case "SQLToGetDataSetXmlString", "SQLToGetJSONString"
                Dim ds As New DataSet
                Using con = Connect(p(1), p(2), p(3), p(4))
                    For Each query In Split(data, "<->")
                        Dim q = Split(query, "<#>")
                        Dim table As New DataTable(q(2))
                        Using adapter As New NpgsqlDataAdapter(q(1), con)
                            adapter.Fill(table)
                        End Using
                        ds.Tables.Add(table)
                    Next
                End Using
                Return If(Command(0) = "SQLToGetJSONString", Newtonsoft.Json.JsonConvert.SerializeObject(ds), ds.GetXml())
            Case "DataFirmaDonemWrite"
                Connect(p(1), p(2), p(4), p(5)).Dispose()
                FirmaDonemAyarlari = p
                Return "ok"
            Case "FirmaBilgisi"
                If p(1) = "" Then Throw New Exception("The firm's title is empty.")
                FirmaUnvan = p(1)
                Return FirmaUnvan
            Case "GetObjectFirmNo"
                If data <> Firma Then Throw New Exception("Firm " & data & " is not the session's firm " & Firma & ".")
                Return Firma
            Case "SablonListesiAl"
                Dim d = Split(data, "<#>")
                Dim list As New List(Of String)
                For Each t In Sablonlar
                    If t.Key.StartsWith(d(1) & ";" & d(2) & ";") Then list.Add(Split(t.Key, ";")(2) & ";" & t.Value)
                Next
                Return String.Join(vbNewLine, list)
            Case "SablonNoAl"
                Dim d = Split(data, "<#>")
                Dim key = d(1) & ";" & d(2) & ";" & d(3)
                If Not Sablonlar.ContainsKey(key) Then Throw New Exception("No template " & key & ".")
                SyncLock Sayaclar
                    SablonSayac = Sayaclar(key) + CInt(d(4))
                End SyncLock
                SablonKey = key
                Return Sablonlar(key).Replace("{STOKKODU}", d(5)).Replace("{BIRIM}", d(6)).Replace("{MIKTAR}", d(7)).Replace("{FISNO}", d(8)).Replace("{BELGENO}", d(9)).Replace("{SAYAC}", SablonSayac)
            Case "SablonNoGuncelle"
                If SablonKey Is Nothing Then Throw New Exception("No template number was taken.")
                SyncLock Sayaclar
                    Sayaclar(SablonKey) = SablonSayac
                End SyncLock
                Return SablonSayac
        End Select
        Throw New Exception("Unknown command " & Command(0) & ".")
    End Function

    Private Function LogoObject(ByVal controlType As LogoObjectControlType, ByVal dataType As String, ByVal data As String) As String
        Select Case controlType
            Case LogoObjectControlType.LogoObject_SetCheckTrue, LogoObjectControlType.LogoObject_SetCheckFalse
                Check = controlType = LogoObjectControlType.LogoObject_SetCheckTrue
            Case LogoObjectControlType.LogoObject_SetFirma
                Firma = data
            Case LogoObjectControlType.LogoObject_SetDonem
                Donem = data
            Case LogoObjectControlType.LogoObject_SetUser
                Kullanici = data
            Case LogoObjectControlType.LogoObject_SetPassword
                Sifre = data
            Case LogoObjectControlType.LogoObject_SetConnection
                If String.IsNullOrEmpty(Firma) OrElse String.IsNullOrEmpty(Kullanici) OrElse String.IsNullOrEmpty(Sifre) Then
                    Throw New Exception("Firm, user and password must be set before logging in.")
                End If
                Connected = True
            Case Else
                If Not Connected Then Throw New Exception("The ERP session is not logged in.")
                Select Case controlType
                    Case LogoObjectControlType.LogoObject_NewRecord
                        If Check Then
                            Dim doc As New Xml.XmlDocument
                            doc.LoadXml(data)
                        End If
                        LastRef += 1
                        Records(dataType & "|" & LastRef) = data
                        Return LastRef
                    Case LogoObjectControlType.LogoObject_RemoveRecord
                        If Not Records.Remove(dataType & "|" & data) Then Throw New Exception("No record " & data & " of type " & dataType & ".")
                    Case LogoObjectControlType.LogoObject_GetStockPrice
                        Dim d = Split(data, "<#>")
                        Dim record As String = Nothing
                        If Not Records.TryGetValue(ObjectDataObjectType.Malzeme & "|" & d(2), record) Then Throw New Exception("No material " & d(2) & ".")
                        Dim doc As New Xml.XmlDocument
                        doc.LoadXml(record)
                        Dim inv = Globalization.CultureInfo.InvariantCulture
                        Return (Double.Parse(doc.SelectSingleNode("//PRICE").InnerText, inv) * Double.Parse(d(5), inv)).ToString(inv)
                End Select
        End Select
        Return "ok"
    End Function

    Private Function Connect(ByVal server As String, ByVal database As String, ByVal user As String, ByVal password As String) As NpgsqlConnection
        Dim builder As New NpgsqlConnectionStringBuilder With {.Host = server, .Database = database, .Username = user, .Password = password}
        Dim con As New NpgsqlConnection(builder.ConnectionString)
        con.Open()
        Return con
    End Function
End Class
