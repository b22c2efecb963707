''' <summary>
''' Holds the program's shared state and helpers. Main reads the app settings into the public param_
''' fields and always opens the local pda.sdf database. It opens the SQL Server connection only when
''' calismamodu is ONLINE, then runs Frm_Menum, so the other routines here assume Main has run. The
''' query helpers choose baglanti or baglantice by param_calismamodu, except evrakfiyatpc, which
''' always uses baglanti and so needs ONLINE mode.
''' </summary>
Public Module Cls_Mikro
    Public path As String = ""
    ''' <summary>
    ''' Stays Nothing unless Main ran in ONLINE mode; it is one connection shared by every caller
    ''' and is not closed in this module.
    ''' </summary>
    Public baglanti As SqlConnection
    ''' <summary>
    ''' Main opens this in every mode, before the mode is checked, so offline queries always have
    ''' it.
    ''' </summary>
    Public baglantice As SqlCeConnection
    Public mitatec_api_adres As String = ""
    ' Where the vendor server is when its address can't be fetched.
    Public param_mitatecapiadres As String = ""
    Public sifredosyaadi As String = ""
    Public subeyazici As String = ""

    ' The item being printed.
    Public girilenstokkodu As String = ""
    Public girilensatisfiyati As String = ""
    Public stokadi As String = ""
    Public kisaisim As String = ""
    Public guvenasacariisim As String = ""
    Public guvenasacariadres As String = ""
    Public guvenasacariilceil As String = ""

    Public param_calismamodu, param_sqlserver, param_myedb1, param_sqlkullanici, param_sqlkullanicisifre As String
    Public param_sirketadi, param_evrakyazici1, param_evrakyazici2, param_evrakciktisi, param_etiketyazici As String
    Public param_etikettipi, param_kisaisimgoster, param_aracplaka, param_cikisdepo, param_tckimlikno, param_cihazno As String
    Public param_etiketdefault, param_kagittipi, param_sabitfiyatgetir, param_standartmaliyetdegistir, param_otosipariskapat As String
    Public param_eksistokkontrolu, param_kdvdahil, param_depomiktarigoster, param_fiyatkodu, param_fiyatkodu2 As String
    Public param_fiyat2uygulama, param_plasiyerkodu, param_sifre, param_aramaaktif, param_stok, param_cari, param_barkod As String
    Public param_deposiparis, param_depodonus, param_carisiparis, param_profsiparis, param_alisirsaliyesi As String
    Public param_satisirsaliyesi, param_alisfaturasi, param_satisfaturasi, param_iadesatis, param_iadealis, param_tahsilat As String
    Public param_deposevk, param_depodegis, param_deposayim, param_etiket, param_rapor, param_liste, param_siparislekabul As String
    Public param_maliyetsekli, param_siparislesatis, param_stoksorumlusu, param_etiketbirimi, param_iskontoaktif As String
    Public param_kasakodu, param_bankakodu, param_cekkodu, param_rutgun, param_okcrapor, param_saticizorunlu As String
    Public param_maliyetgoster, param_miktarsiniri, param_manavdepo, param_merkezdepo, param_emanetdepo As String
    Public param_alisiadeirsaliyesi, param_satisiadeirsaliyesi, param_depofirefisiaktif, param_firefisimasrafkodu As String
    Public param_mensei, param_merkezdeposiparis, param_evrakserisi, param_partilotkontrol As String

    ''' <summary>
    ''' Order matters: the settings are read first because both connection strings are built from
    ''' them. A failing Open throws out of Main, so the menu form never appears.
    ''' </summary>
    Public Sub Main()
        path = Application.StartupPath
        sifredosyaadi = path & "\lisans.key"
        Dim ayar = ConfigurationManager.AppSettings
        ' A key missing from the config gives Nothing, and VB compares Nothing equal to an empty
        ' string, so a missing calismamodu means offline mode.
        param_calismamodu = ayar("calismamodu")
        param_sqlserver = ayar("sqlserver")
        param_myedb1 = ayar("myedb1")
        param_sqlkullanici = ayar("sqlkullanici")
        param_sqlkullanicisifre = ayar("sqlkullanicisifre")
        param_sirketadi = ayar("sirketadi")
        param_evrakyazici1 = ayar("evrakyazici1")
        param_evrakyazici2 = ayar("evrakyazici2")
        param_evrakciktisi = ayar("evrakciktisi")
        subeyazici = ayar("subeyazici")
        param_etiketyazici = ayar("etiketyazici")
        param_etikettipi = ayar("etikettipi")
        param_kisaisimgoster = ayar("kisaisimgoster")
        param_aracplaka = ayar("aracplaka")
        param_cikisdepo = ayar("cikisdepo")
        param_tckimlikno = ayar("tckimlikno")
        param_cihazno = ayar("cihazno")
        ' The config key is mitatec_api_adres, but the value goes into param_mitatecapiadres, not
        ' into the field of that name.
        param_mitatecapiadres = ayar("mitatec_api_adres")

        baglantice = New SqlCeConnection("Data Source=" & path & "\pda.sdf")
        baglantice.Open()
        If param_calismamodu = "ONLINE" Then
            ' MultipleActiveResultSets lets several commands keep readers open at once on this
            ' single shared connection.
            baglanti = New SqlConnection("Data Source=" & param_sqlserver & ";Initial Catalog=" & param_myedb1 & ";User ID=" & param_sqlkullanici & ";Password=" & param_sqlkullanicisifre & ";MultipleActiveResultSets=True")
            baglanti.Open()
        End If
        Application.Run(Frm_Menum)
    End Sub

    ''' <summary>
    ''' The three message helpers differ only in icon and buttons; mesajsoru returns Yes or No for
    ''' the caller to test.
    ''' </summary>
    Public Sub mesajhata(ByVal mesaj As String)
        MsgBox(mesaj, MsgBoxStyle.Critical, "MITATEC GRUP")
    End Sub

    Public Sub mesajbilgi(ByVal mesaj As String)
        MsgBox(mesaj, MsgBoxStyle.Information, "MITATEC GRUP")
    End Sub

    Public Function mesajsoru(ByVal mesaj As String) As MsgBoxResult
        Return MsgBox(mesaj, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "MITATEC GRUP")
    End Function

    ''' <summary>
    ''' The body of an HTTP GET; throws when the address can't be reached.
    ''' </summary>
    Public Function getSrc(ByVal url As String) As String
        Using istemci As New Net.WebClient()
            Return istemci.DownloadString(url)
        End Using
    End Function

    ''' <summary>
    ''' The hardware address of the first network interface that has one, in upper-case hex.
    ''' </summary>
    Public Function GetDeviceID() As String
        For Each kart In Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            Dim adres As String = kart.GetPhysicalAddress().ToString()
            ' Removing the zeros leaves nothing for an empty or all-zero address, so those
            ' interfaces are skipped; 00155D0A1B2C leaves 155D0A1B2C and is returned whole. The
            ' first match wins, in the order the system lists the interfaces.
            If Replace(adres, "0", "") <> "" Then Return adres
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The date of the stock's latest price change as dd.MM.yyyy, "" when there is none.
    ''' </summary>
    Public Function stokfiyatdegisikliktarihial(ByVal stokkodu As String) As String
        ' MAX returns exactly one row even when the stock has no price changes, with NULL in
        ' tarih, so both branches can rely on that row.
        Dim sql As String = "SELECT MAX(fid_tarih) AS tarih FROM STOK_FIYAT_DEGISIKLIKLERI WHERE fid_stok_kod=@kod"
        Dim tarih As Object
        If param_calismamodu = "ONLINE" Then
            Dim komut As New SqlCommand(sql, baglanti)
            komut.Parameters.AddWithValue("@kod", stokkodu)
            tarih = komut.ExecuteScalar()
        Else
            Dim komut As New SqlCeCommand(sql, baglantice)
            komut.Parameters.AddWithValue("@kod", stokkodu)
            ' Read is called once because the aggregate always yields one row.
            Dim okuyucu As SqlCeDataReader = komut.ExecuteReader()
            okuyucu.Read()
            tarih = okuyucu("tarih")
            okuyucu.Close()
        End If
        ' DBNull means no price change was recorded; the Nothing test covers a scalar query that
        ' returns no row.
        If IsDBNull(tarih) OrElse tarih Is Nothing Then Return ""
        Return Format(CDate(tarih), "dd.MM.yyyy")
    End Function

    ''' <summary>
    ''' The grand total, tax included, of the document in Frm_Menum's seri and sira boxes.
    ''' </summary>
    Public Function evrakfiyatpc() As Double
        ' Each matching line adds its amount plus its tax: lines of 100 + 18 and 50 + 9 give 177.
        Dim komut As New SqlCommand("SELECT SUM(sth_tutar + sth_vergi) FROM STOK_HAREKETLERI WHERE sth_evrakno_seri=@seri AND sth_evrakno_sira=@sira", baglanti)
        ' Seri and sira come straight from the menu form's text boxes, so those boxes must be
        ' filled before this is called.
        komut.Parameters.AddWithValue("@seri", Frm_Menum.TextBox1.Text)
        komut.Parameters.AddWithValue("@sira", Frm_Menum.TextBox2.Text)
        Dim toplam As Object = komut.ExecuteScalar()
        ' When no line matches, SUM returns NULL, and that is reported as 0.
        If IsDBNull(toplam) OrElse toplam Is Nothing Then Return 0
        Return CDbl(toplam)
    End Function
End Module
