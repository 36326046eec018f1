Imports WebSocket4Net

''' <summary>
''' Client for a WebSocket server. Every request follows the same steps: send a text header of the
''' form "Command|fields|fields|", send one binary frame, then spin on Application.DoEvents until an
''' event handler clears waitsleep. Only one request can be outstanding at a time, because all
''' requests share waitsleep, waitsleepStr, ErrorString and ReceivedData.
''' </summary>
Public Class ControlClass

    ''' <summary>
    ''' Each value travels as its number inside the LogoObject header, because VB's &amp; turns the
    ''' enum into its numeric text. For example, LogoObject_NewRecord with DataType Cari_Kart sends
    ''' "LogoObject|9|30|".
    ''' </summary>
    Public Enum LogoObjectControlType
        LogoObject_SetCheckTrue = 1
        LogoObject_SetCheckFalse = 2

        LogoObject_SetFirma = 3
        LogoObject_SetDonem = 4

        LogoObject_SetUser = 5
        LogoObject_SetPassword = 6
        LogoObject_GetConnection = 7
        LogoObject_SetConnection = 8

        LogoObject_NewRecord = 9
        LogoObject_RemoveRecord = 10

        LogoObject_GetStockPrice = 11
    End Enum

    ''' <summary>
    ''' The numeric value fills the second field of the LogoObject header. Tanımsız is sent as "-1",
    ''' and LogoObjectGetStockPrice leaves this field empty instead.
    ''' </summary>
    Public Enum ObjectDataObjectType
        Tanımsız = -1
        Malzeme = 0
        Malzeme_Fişi = 1
        Alınan_Hizmet_Kartı = 2
        Satış_Sipariş = 3
        Alım_Sipariş = 4
        Alım_İndirim_Kartı = 5
        Alım_masraf_kartı = 6
        Satış_İndirim_Kartı = 7
        Satış_Masraf_Kartı = 8
        Alım_Promosyon = 9
        Satıs_Promosyon = 10
        Mal_Alım_Fiyat_Kartı = 11
        Hizmet_Alım_Fiyat_Kartı = 12
        Malzeme_Satış_Fiyatı = 13
        Hizmet_Satış_Fiyatı = 14
        Satıcı_Cari_Bağlatısı = 15
        Alım_İrsaliye = 16
        Satış_İrsaliye = 17
        Alım_Fatura = 18
        Satış_Fatura = 19
        Çek_Senet_Devir = 20
        Çek_Senet_Bordorsu = 21
        Banka_Kartı = 22
        Banka_Hesap_Kartı = 23
        Banka_Fişi = 24
        Muhasebe_Hesap_Kartı = 25
        Muhasebe_Fişi = 26
        Masraf_Merkezi = 27
        Kasa_Kartları = 28
        Kasa_İşlemleri = 29
        Cari_Kart = 30
        Cari_Fiş = 31
        Ödeme_Planı = 32
        Birim_Seti = 33
        Cari_Sevkiyat_Adresleri = 34
        Sabit_Kıymet_Kaydı = 35
        Malzeme_Farklı_Dilde_Açıklamalar = 36
        Cari_Kart_Farklı_Dil_Açıklamaları = 37
        Banka_Kartı_Farklı_Dilde_Açıklamalar = 38
        Hesap_Kartı_Farklı_Dil_Açıklamalar = 39
        Müşteri_Yabancı_Dil_Açıklamaları = 40
        Alternatifler = 41
        Malzeme_Reçetesi = 42
        Seri_Lot_Tablosu = 43
        Malzeme_Özellikleri = 44
        İş_İstasyonu_Özellikleri = 45
        İş_İstasyonu = 46
        İş_İstasyonu_Grubu = 47
        Çalışan = 48
        Çalışan_Grupları = 49
        İş_İstasyonu_Maliyetleri = 50
        Çalışan_Maliyetleri = 51
        Vardiya = 52
        Vardiya_Ataması = 53
        Ürün_Reçetesi = 54
        Operasyonlar = 55
        Rota_Tanımı = 56
        Reçete_Sabitleri = 57
        Kalite_Kontrol_Seti = 58
        Teslimat_Kodu = 59
        Grup_Kodları = 60
        Satıcı_Pozisyon_Kodları = 61
        Ödeme_Planı_Grup_Kodu = 62
        Özel_Kodlar = 63
        Yetki_Kodları = 64
        Satıcı_Cari_Bağlantısı_Satış_Yönetimi_Flagi_Açıkken = 65
        Satıcı_Rota_Baglantısı = 66
        Satıcı_Hedef_Bağlantısı = 67
        Alım_Kampanyası = 68
        Satış_Kampanya = 69
        Dağıtım_Aracı = 70
        Dağıtım_Rotası = 71
        Dağıtım_Emri = 72
        Ülke_Bilgileri = 73
        Şehir_Bilgileri = 74
        Posta_Kodu_Bilgisi = 75
        İlçe_Bilgileri = 76
        Semt = 77
        Malzeme_Sınıfı_Ataması = 78
        Standart_Maliyet_Periodları = 79
        Malzeme_Standart_Maliyeti = 80
        İş_İstasyonu_Standart_Maliyeti = 81
        Çalışan_Standart_Maliyeti = 82
        Standart_Reçete_Maliyeti = 83
        İş_istasyonu_İstisnaları = 84
        Verilen_Hizmet_Kartı = 85
        Ek_Vergi_Kartı = 86
        Ürün_Hattı = 87
        Talep_Karşılama = 88
        Fiyat_Farkı_Faturası = 89
        Proje_Kartı = 90
        Geri_Ödeme_Planları = 91
        Dağıtım_Şablonları = 92
        Stok_Yeri_Kodları = 93
        Satış_Koşulları__Fiş_Satırları = 94
        Satış_Koşulları__Fiş_Geneli = 95
        Alış_Koşulları__Fiş_Satırları = 96
        Alış_Koşulları__Fiş_Geneli_ = 97
        Talep = 98
        İhracat_Kredisi__Döviz_Exim = 99
        Serbest_Bölge_Tanımı = 100
        Gümrük_Tanımı = 101
        İthalat_Operasyon_Fişi = 102
        İhracat_Operasyon_Fişi = 103
        İhracat_İhraç_Kayıtlı_Alım_Faturaları = 104
        İhracat_İhraç_Kayıtlı_Satış_Faturaları = 105
        İhracat_Dahilde_İşleme_İzin_Belgesi = 106
        İthalat_Malzeme_Dolaşım_Fişi = 107
        İthalat_Millileştirme_Fişleri = 108
        İthalat_Dağıtım_Fişleri = 109
        Marka_Tanımları = 110
        Tanımlı_Alanlar = 111
        Tanımlı_Alan_Tanımları = 112
        Zorunlu_Alanlar = 113
        Tanımlı_Alan_Kategori_Listeleri = 114
        İş_Akış_Yönetimi__AnaKayıtlar_İş_Akış_Rol_Tanımları = 115
        İş_Akış_Yönetimi__AnaKayıtlar_İş_Akış_Kartları = 116
        Planlanan_Gerçekleşen_Kaynak_Kullanımı_Girişi = 117
        Grup_Şirketi = 118
        Teminat_Bordroları = 119
        Satınalma_Teklif_Yönetimi_Emir = 120
        Satınalma_Teklif_Yönetimi_Teklif = 121
        Satınalma_Teklif_Yönetimi_Sözleşme = 122
        Hızlı_Üretim_Fişi = 123
        Müşteriler__Teklif_Yönetimi_Kategorileri = 124
        Satış_Kategorileri = 125
        İlgili_Kişiler__Teklif_Yönetimi_Kategorileri = 126
        Banka_Kredileri = 127
        Maliyet_Dağıtım_Fişi = 128
        Malzeme_Özellik_Seti = 129
        Malzeme_Variantları = 130
        Muhasebe_Bağlantı_Kodları = 131
        Mühendislik_değişiklikleri = 132
        Malzeme_Kartı_Kalite_Kontrol_Kriteri_atamaları = 133
        Zimmet_formu__Sabit_Kıymet_İşlemleri = 134
        Satış_Teklif_Formu = 135
        Satış_Sözleşmesi = 136
        Satış_Provizyon_Dağıtım_Fişleri = 137
        Durma_nedenleri = 138
        Satış_Fırsatları = 139
        Satış_Faaliyetleri = 140


    End Enum

    ''' <summary>
    ''' Chooses which header command SqlControl_Query_GetData sends. DatasetXml sends
    ''' SQLToGetDataSetXmlString and JSON sends SQLToGetJSONString.
    ''' </summary>
    Public Enum GetDataType
        DatasetXml = 0
        JSON = 1
    End Enum

    ''' <summary>
    ''' Sent as the first "&lt;#&gt;" field of the LogoObjectGetStockPrice payload. For example,
    ''' FIFO_Maliyet becomes "&lt;#&gt;3&lt;#&gt;...".
    ''' </summary>
    Public Enum Fiyattipi
        Girişlerin_Ortalaması = 0
        Eldekilerin_Ortalaması = 1
        Dönemsel_Ortalama = 2
        FIFO_Maliyet = 3
        LIFO_Maliyet = 4
        Fiziksel_Maliyet = 5
        Tarihsel_birim_fiyatlar = 6
        Tanımlı_Alış_Fiyatı = 7
        Tanımlı_Satış_Fiyatı = 8
        Ortalama_Fiyat = 9
        Son_Alış_Bu_Müşteriye = 10
        Son_Alış_Tüm_Müşterilere = 11
        Son_Satış_Bu_Müşteriye = 12
        Son_Satış_Tüm_Müşterilere = 13
        Son_Alış_Net_Bu_Müşteriye = 14
        Son_Alış_Net_Tüm_Müşterilere = 15
        Son_Satış_Net_Bu_Müşteriye = 16
        Son_Satış_Net_Tüm_Müşterilere = 17
    End Enum

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below attach to it. Connection assigns a new
    ''' instance on every call, and that reassignment moves the handlers from the old socket to the
    ''' new one.
    ''' </summary>
    Private WithEvents scClient As WebSocket

    Public Event ConnectionOpen()
    Public Event ConnectionClose()
    Public Event ConnectionError(ByVal ErrorStr As String)

    Private replymessage As String = ""
    ''' <summary>
    ''' Cleared at the start of every request. The Closed, Error and MessageReceived handlers fill
    ''' it in, and on an error reply DataReceived overwrites it with the server's text.
    ''' </summary>
    Public ErrorString As String = ""
    ''' <summary>
    ''' True while a call is waiting for the server. The request methods set it. Only the Opened,
    ''' Closed and Error handlers clear it, and DataReceived clears it once waitsleepStr holds a
    ''' status.
    ''' </summary>
    Private waitsleep As Boolean = False
    ''' <summary>
    ''' Holds the last status text, "ok" or "error". Requests read it after the wait ends, but none
    ''' of them resets it before sending, so it keeps its value from the previous reply until a new
    ''' status arrives.
    ''' </summary>
    Private waitsleepStr As String = ""
    ''' <summary>
    ''' Decompressed content of the most recent binary frame. Callers of LogoObjectGetStockPrice,
    ''' SqlControl_Query_GetData and the other boolean requests read their result from here.
    ''' </summary>
    Public ReceivedData As Byte()
    Private bekle As Boolean
    ''' <summary>
    ''' Set to True by the Opened handler and to False by Connection and the Closed handler.
    ''' Connection returns its value.
    ''' </summary>
    Public GetConnection As Boolean
    ''' <summary>
    ''' Each entry has the form "&lt;#&gt;query&lt;#&gt;tablename&lt;#&gt;", so splitting on
    ''' "&lt;#&gt;" puts the table name at index 2.
    ''' </summary>
    Private SqlControl_Query As New Generic.List(Of String)

    Public Function Connection(ByVal ip As String, ByVal Port As String) As Boolean
        WriteDebugLog("Connection Begin")
        Try
            ' Set before Open so that an early Opened or Error event cannot be lost. If it were
            ' set afterwards, the loop below could wait forever.
            waitsleep = True
            GetConnection = False
            scClient = New WebSocket("ws://" & ip & ":" & Port)
            scClient.Open()

            WriteDebugLog("Connection waitsleep Begin")
            While waitsleep
                System.Windows.Forms.Application.DoEvents()
            End While
            WriteDebugLog("Connection waitsleep End")
        Catch ex As Exception
            WriteDebugLog("Connection End False")
            Return False
        End Try
        WriteDebugLog("Connection End " & GetConnection)
        Return GetConnection
    End Function

    ''' <summary>
    ''' Any exception is swallowed, including the one raised when Connection has never created
    ''' scClient.
    ''' </summary>
    Public Sub Close()
        Try
            scClient.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' GetConnection is set before the event is raised so that listeners see True. waitsleep is
    ''' cleared last, so Connection cannot return before the ConnectionOpen handlers have finished.
    ''' </summary>
    Private Sub scClient_Opened(ByVal sender As Object, ByVal e As EventArgs) Handles scClient.Opened
        WriteDebugLog("scClient_Opened Begin")
        GetConnection = True
        RaiseEvent ConnectionOpen()

        waitsleep = False
        WriteDebugLog("scClient_Opened End")
    End Sub

    ''' <summary>
    ''' Marks the status as "error" and releases any waiting call. A request that is cut off by a
    ''' closed socket therefore returns failure rather than hanging.
    ''' </summary>
    Private Sub scClient_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles scClient.Closed
        WriteDebugLog("scClient_Closed Begin")
        ErrorString = "Client_Closed"
        GetConnection = False

        waitsleepStr = "error"
        waitsleep = False
        WriteDebugLog("scClient_Closed End")
        RaiseEvent ConnectionClose()
    End Sub

    ''' <summary>
    ''' Follows the same release path as Closed, but copies the socket's exception message into
    ''' ErrorString and passes it to ConnectionError.
    ''' </summary>
    Private Sub scClient_Error(ByVal sender As Object, ByVal e As SuperSocket.ClientEngine.ErrorEventArgs) Handles scClient.Error
        WriteDebugLog("scClient_Error Begin")
        WriteDebugLog("scClient_Error Exception: " & e.Exception.Message)
        ErrorString = e.Exception.Message

        waitsleepStr = "error"
        waitsleep = False
        WriteDebugLog("scClient_Error End")
        RaiseEvent ConnectionError(e.Exception.Message)
    End Sub

    ''' <summary>
    ''' Records only the status word that comes before the reply's binary frame. It never clears
    ''' waitsleep, so the wait ends in DataReceived when that frame arrives.
    ''' </summary>
    Private Sub scClient_MessageReceived(ByVal sender As Object, ByVal e As MessageReceivedEventArgs) Handles scClient.MessageReceived
        WriteDebugLog("scClient_MessageReceived Begin")
        ' Blank or whitespace-only messages are ignored and leave the previous status unchanged.
        ' Text other than "ok" or "error" also falls through without an effect.
        If Trim(e.Message.ToString) = "" Then
            WriteDebugLog("scClient_MessageReceived Trim(e.Message.ToString) = """"")
            WriteDebugLog("scClient_MessageReceived End")
            Exit Sub
        End If
        WriteDebugLog("scClient_MessageReceived Trim(e.Message.ToString) <> """"")
        WriteDebugLog("scClient_MessageReceived e.Message:" & e.Message)
        If e.Message = "ok" Then
            WriteDebugLog("scClient_MessageReceived e.Message = ""ok""")
            waitsleepStr = "ok"
        End If

        If e.Message = "error" Then
            WriteDebugLog("scClient_MessageReceived e.Message = ""error""")
            ErrorString = "MessageReceivedError"
            waitsleepStr = "error"
        End If
        WriteDebugLog("scClient_MessageReceived End")

    End Sub
    ''' <summary>
    ''' Every binary frame is decompressed into ReceivedData, whether or not a call is waiting.
    ''' </summary>
    Private Sub scClient_DataReceived(ByVal sender As Object, ByVal e As DataReceivedEventArgs) Handles scClient.DataReceived
        ReceivedData = DECompressByte(e.Data)

        ' The waiting loop is released only if a status word arrived first. If waitsleepStr is
        ' still the initial "", the frame is stored and the caller keeps spinning.
        If waitsleepStr = "ok" Then
            waitsleep = False
        End If

        ' On an error reply, the frame body is the server's message as UTF-8 text. It replaces
        ' "MessageReceivedError" in ErrorString.
        If waitsleepStr = "error" Then
            ErrorString = System.Text.Encoding.UTF8.GetString(DECompressByte(e.Data))
            WriteDebugLog("scClient_DataReceived ErrorString: " & ErrorString)
            waitsleep = False
        End If

    End Sub

    ''' <summary>
    ''' Sends "LogoObject|ControlType|DataType|", then the compressed Data, and waits for the reply.
    ''' It returns True on "ok" and False on "error". Of all the requests, only this one appends
    ''' "LogoObjectControlError" to ErrorString on failure.
    ''' </summary>
    Public Function LogoObjectControl(ByVal ControlType As LogoObjectControlType, ByVal DataType As ObjectDataObjectType, ByVal Data As Byte()) As Boolean
        WriteDebugLog("LogoObjectControl Begin")
        LogoObjectControl = False
        ErrorString = ""

        waitsleep = True
        ' Pumps pending window messages before sending, so that earlier socket events are handled
        ' before this request starts.
        Application.DoEvents()
        scClient.Send("LogoObject|" & ControlType & "|" & DataType & "|")
        Dim SendByte As Byte() = CompressByte(Data)
        scClient.Send(SendByte, 0, SendByte.Length)
        Application.DoEvents()

        WriteDebugLog("LogoObjectControl While waitsleep Begin")
        While waitsleep
            Application.DoEvents()
        End While

        WriteDebugLog("LogoObjectControl While waitsleep End")
        WriteDebugLog("LogoObjectControl waitsleep: " & waitsleepStr)

        If waitsleepStr = "ok" Then
            WriteDebugLog("LogoObjectControl waitsleepStr = ""ok""")
            WriteDebugLog("LogoObjectControl End True")
            Return True
        End If

        If waitsleepStr = "error" Then
            WriteDebugLog("LogoObjectControl waitsleepStr = ""error""")

            ErrorString &= vbNewLine & "LogoObjectControlError"
            WriteDebugLog("LogoObjectControl ErrorString:" & ErrorString)
            WriteDebugLog("LogoObjectControl End False")
            Return False
        End If
        WriteDebugLog("LogoObjectControl End True")
        Return True
    End Function

    ''' <summary>
    ''' Sends the GetStockPrice header with an empty DataType field ("LogoObject|11||"). The seven
    ''' values go in the compressed payload as a "&lt;#&gt;"-delimited string that also starts and
    ''' ends with "&lt;#&gt;". The boolean only reports the status; the returned price data is left
    ''' in ReceivedData.
    ''' </summary>
    Public Function LogoObjectGetStockPrice(ByVal fiyattipi1 As Fiyattipi, ByVal logomalzemeref As String, ByVal tarih As String, ByVal ambar As String, ByVal miktar As String, ByVal birimref As String, ByVal isyeri As String) As Boolean
        LogoObjectGetStockPrice = False
        ErrorString = ""
        waitsleep = True


        Dim SendDataString As String = "<#>" & fiyattipi1 & "<#>" & logomalzemeref & "<#>" & tarih & "<#>" & ambar & "<#>" & miktar & "<#>" & birimref & "<#>" & isyeri & "<#>"
        scClient.Send("LogoObject|" & LogoObjectControlType.LogoObject_GetStockPrice & "||")
        Dim SendByte As Byte() = CompressByte(System.Text.Encoding.UTF8.GetBytes(SendDataString))
        scClient.Send(SendByte, 0, SendByte.Length)

        While waitsleep
            Application.DoEvents()
        End While

        If waitsleepStr = "ok" Then
            Return True
        End If

        If waitsleepStr = "error" Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Call this between batches. SqlControl_Query_GetData sends the whole list and does not empty
    ''' it afterwards.
    ''' </summary>
    Public Sub SqlControl_Query_Clear()
        SqlControl_Query.Clear()
    End Sub

    ''' <summary>
    ''' Rejects a second entry with an existing table name and returns the Turkish error text. It
    ''' returns "" when the entry is added. The check reads index 2 of each stored entry, because
    ''' the leading "&lt;#&gt;" makes index 0 empty and index 1 the query.
    ''' </summary>
    Public Function SqlControl_Query_Add(ByVal query As String, ByVal tablename As String) As String
        SqlControl_Query_Add = ""
        For i = 0 To SqlControl_Query.Count - 1
            If tablename = Split(SqlControl_Query.Item(i), "<#>")(2) Then
                Return "Aynı Tablo İsminden Zaten Var."
            End If
        Next

        SqlControl_Query.Add("<#>" & query & "<#>" & tablename & "<#>")
        Return ""
    End Function

    ''' <summary>
    ''' The connection fields go in the header, wrapped in "&lt;#&gt;". The payload is all queued
    ''' entries joined by "&lt;-&gt;". For example, two entries give
    ''' "&lt;#&gt;q1&lt;#&gt;t1&lt;#&gt;&lt;-&gt;&lt;#&gt;q2&lt;#&gt;t2&lt;#&gt;". The result text
    ''' is left in ReceivedData.
    ''' </summary>
    Public Function SqlControl_Query_GetData(ByVal DataType As GetDataType, ByVal server As String, ByVal database As String, ByVal user As String, ByVal pasword As String) As Boolean
        Dim sendString As String = "<#>" & server & "<#>" & database & "<#>" & user & "<#>" & pasword & "<#>"
        ErrorString = ""
        waitsleep = True


        If DataType = GetDataType.DatasetXml Then
            scClient.Send("SQLToGetDataSetXmlString|" & sendString & "||")
        End If
        If DataType = GetDataType.JSON Then
            scClient.Send("SQLToGetJSONString|" & sendString & "||")
        End If

        ' An empty list joins to "", so an empty compressed payload is sent.
        Dim SendByte As Byte() = CompressModule.CompressByte(System.Text.Encoding.UTF8.GetBytes(String.Join("<->", SqlControl_Query)))
        scClient.Send(SendByte, 0, SendByte.Length)

        While waitsleep
            Application.DoEvents()
        End While

        If waitsleepStr = "ok" Then
            Return True
        End If

        If waitsleepStr = "error" Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Every argument travels in the text header. The binary frame is compressed empty content,
    ''' sent so that the request keeps the header-then-frame pattern.
    ''' </summary>
    Public Function DataFirmaDonemWrite(ByVal server As String, ByVal Sqldatabase As String, ByVal SolretorSqldatabase As String, ByVal SqlKullanıcı As String, ByVal SqlSifre As String, ByVal sorgufirmalı As String, ByVal sorgufirmalıdonemlı As String, ByVal sorgufirmalıdonemlıwiev As String, ByVal objcekCheckState As String, ByVal firma As String) As Boolean
        Dim sendString As String = "<#>" & server & "<#>" & Sqldatabase & "<#>" & SolretorSqldatabase & "<#>" & SqlKullanıcı & "<#>" & SqlSifre & "<#>" & sorgufirmalı & "<#>" & sorgufirmalıdonemlı & "<#>" & sorgufirmalıdonemlıwiev & "<#>" & objcekCheckState & "<#>" & firma & "<#>"
        ErrorString = ""
        waitsleep = True


        scClient.Send("DataFirmaDonemWrite|" & sendString & "||")
        Dim SendByte As Byte() = CompressModule.CompressByte(System.Text.Encoding.UTF8.GetBytes(""))
        scClient.Send(SendByte, 0, SendByte.Length)

        While waitsleep
            Application.DoEvents()
        End While

        If waitsleepStr = "ok" Then
            Return True
        End If

        If waitsleepStr = "error" Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Same pattern as DataFirmaDonemWrite: the company title is in the header and the payload is
    ''' empty.
    ''' </summary>
    Public Function FirmaBilgisiGonder(ByVal FirmaUnvan As String) As Boolean
        Dim sendString As String = "<#>" & FirmaUnvan & "<#>"
        ErrorString = ""
        waitsleep = True


        scClient.Send("FirmaBilgisi|" & sendString & "||")
        Dim SendByte As Byte() = CompressModule.CompressByte(System.Text.Encoding.UTF8.GetBytes(""))
        scClient.Send(SendByte, 0, SendByte.Length)

        While waitsleep
            Application.DoEvents()
        End While

        If waitsleepStr = "ok" Then
            Return True
        End If

        If waitsleepStr = "error" Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The header has no fields. The firm number travels as the compressed UTF-8 payload. True
    ''' means the server answered "ok".
    ''' </summary>
    Public Function FirmaKontrol(ByVal logoFirmaNo As String) As Boolean
        ErrorString = ""
        waitsleep = True


        scClient.Send("GetObjectFirmNo|||")
        Dim SendByte As Byte() = CompressModule.CompressByte(System.Text.Encoding.UTF8.GetBytes(logoFirmaNo))
        scClient.Send(SendByte, 0, SendByte.Length)

        While waitsleep
            Application.DoEvents()
        End While

        If waitsleepStr = "ok" Then
            Return True
        End If

        If waitsleepStr = "error" Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' The two template fields go in the payload, not the header. On "ok" the reply frame is
    ''' decoded as UTF-8 and returned. Because failure returns "", check ErrorString to tell an
    ''' error apart from an empty list.
    ''' </summary>
    Public Function SablonListesiAl(ByVal SABLONGRUP As String, ByVal SABLONTUR As String) As String
        Dim sendString As String = "<#>" & SABLONGRUP & "<#>" & SABLONTUR & "<#>"
        ErrorString = ""
        waitsleep = True

        scClient.Send("SablonListesiAl|||")
        Dim SendByte As Byte() = CompressModule.CompressByte(System.Text.Encoding.UTF8.GetBytes(sendString))
        scClient.Send(SendByte, 0, SendByte.Length)

        While waitsleep
            Application.DoEvents()
        End While

        If waitsleepStr = "ok" Then
            Return System.Text.Encoding.UTF8.GetString(ReceivedData)
        End If

        If waitsleepStr = "error" Then
            Return ""
        End If
        Return ""

    End Function
    ''' <summary>
    ''' Nine "&lt;#&gt;"-delimited fields are sent in the payload, with Counter written as decimal
    ''' text. For example, Counter 3 becomes "&lt;#&gt;3&lt;#&gt;". The reply frame is returned as
    ''' UTF-8 text on "ok", and "" on error.
    ''' </summary>
    Public Function SablonNoAl(ByVal SABLONGRUP As String, ByVal SABLONTUR As String, ByVal SablonNo As String, ByVal Counter As Integer, ByVal StoKodu As String, ByVal Birim As String, ByVal Miktar As String, ByVal FisNo As String, ByVal BelgeNo As String) As String

        Dim sendString As String = "<#>" & SABLONGRUP & "<#>" & SABLONTUR & "<#>" & SablonNo & "<#>" & Counter & "<#>" & StoKodu & "<#>" & Birim & "<#>" & Miktar & "<#>" & FisNo & "<#>" & BelgeNo & "<#>"
        ErrorString = ""
        waitsleep = True


        scClient.Send("SablonNoAl|||")
        Dim SendByte As Byte() = CompressModule.CompressByte(System.Text.Encoding.UTF8.GetBytes(sendString))
        scClient.Send(SendByte, 0, SendByte.Length)

        While waitsleep
            Application.DoEvents()
        End While

        If waitsleepStr = "ok" Then
            Return System.Text.Encoding.UTF8.GetString(ReceivedData)
        End If

        If waitsleepStr = "error" Then
            Return ""
        End If
        Return ""

    End Function
    ''' <summary>
    ''' The request carries no data: an empty header and an empty compressed payload. Only the
    ''' status decides the result.
    ''' </summary>
    Public Function SablonNoGuncelle() As Boolean
        ErrorString = ""
        waitsleep = True


        scClient.Send("SablonNoGuncelle|||")
        Dim SendByte As Byte() = CompressModule.CompressByte(System.Text.Encoding.UTF8.GetBytes(""))
        scClient.Send(SendByte, 0, SendByte.Length)

        While waitsleep
            Application.DoEvents()
        End While

        If waitsleepStr = "ok" Then
            Return True
        End If

        If waitsleepStr = "error" Then
            Return False
        End If
        Return True


    End Function
    ''' <summary>
    ''' Unlike the other requests, Data is sent as given, without CompressByte. If Data is Nothing,
    ''' Data.Length throws before the wait starts.
    ''' </summary>
    Public Function CSLibraryControl(ByVal argument As String, ByVal Data As Byte()) As Boolean
        ErrorString = ""
        waitsleep = True

        scClient.Send("CSLibrary|" & argument & "|" & "|")
        scClient.Send(Data, 0, Data.Length)

        While waitsleep
            Application.DoEvents()
        End While

        If waitsleepStr = "ok" Then
            Return True
        End If

        If waitsleepStr = "error" Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Shared, so one lock serialises log writes from every instance and thread in the process,
    ''' including the socket event handlers.
    ''' </summary>
    Private Shared LockObject As New Object
    ''' <summary>
    ''' The file name includes the local date in yyyy-MM-dd form, so each calendar day writes to a
    ''' new file.
    ''' </summary>
    Public Sub WriteDebugLog(ByVal content As String)
        WriteLog("DEBUG", content, "ZenvaVex-" & DateTime.Now.ToString("yyyy-MM-dd") & ".log")
    End Sub

    Public Sub WriteWarningLog(ByVal content As String)
        WriteLog("WARNING", content, "ZenvaVex-" & DateTime.Now.ToString("yyyy-MM-dd") & ".log")
    End Sub

    Public Sub WriteErrorLog(ByVal content As String)
        WriteLog("ERROR", content, "ZenvaVex-" & DateTime.Now.ToString("yyyy-MM-dd") & ".log")
    End Sub

    ''' <summary>
    ''' Writes lines of the form "[LEVEL] [yyyy-MM-dd HH:mm:ss] [threadId]content", with no space
    ''' before the content. Files go in a Logs folder under the application base directory. IO
    ''' exceptions are not caught, so they reach the caller, including the request methods and event
    ''' handlers.
    ''' </summary>
    Public Sub WriteLog(ByVal level As String, ByVal content As String, ByVal fileName As String)
        SyncLock LockObject
            content = "[" & level & "] [" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "] [" & Threading.Thread.CurrentThread.ManagedThreadId & "]" & content & Environment.NewLine

            fileName = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs", fileName)
            Dim dir As String = IO.Path.GetDirectoryName(fileName)
            ' Creates the Logs folder on first use, because AppendText cannot create missing
            ' directories.
            If Not IO.Directory.Exists(dir) Then
                IO.Directory.CreateDirectory(dir)
            End If
            ' Creates the file and closes it at once, so the append below always opens an existing
            ' file.
            If Not IO.File.Exists(fileName) Then
                Using f As IO.FileStream = IO.File.Create(fileName)
                End Using
            End If

            Using sw As IO.StreamWriter = IO.File.AppendText(fileName)
                sw.Write(content)
            End Using
        End SyncLock
    End Sub
End Class
