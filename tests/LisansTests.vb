' The vendor server and the label service, through their stand-in.
Public Class LisansTests

    ''' <summary>
    ''' Waits 300 ms so that requests still on their way are recorded, then, while holding
    ''' Istekler's lock, copies every request after the first once.
    ''' </summary>
    Private Function YeniIstekler(ByVal once As Integer) As String()
        Threading.Thread.Sleep(300)
        SyncLock Istekler
            Return Istekler.Skip(once).ToArray()
        End SyncLock
    End Function

    <Fact>
    Public Sub BaslangicLisansRetteBiter()
        Online()
        Cls_Mikro.param_tckimlikno = "12345678901"
        Cls_Mikro.param_cihazno = "1"
        Cls_Mikro.sifredosyaadi = Cls_Mikro.path & "\lisans.key"
        ' Counting first lets the test compare only the requests it made itself.
        Dim once As Integer = YeniIstekler(0).Length
        Using c As New Cevaplayici()
            Application.Run(Menum())
            Assert.Equal({"Lisans Bulunamadı!!!"}, c.Mesajlar)
        End Using
        ' Exactly one license check is sent, and the refused license leaves no key file behind.
        Assert.Equal({"POST /LisansKontrol"}, YeniIstekler(once))
        ' Replace turns the Windows-style path into one this platform can find.
        Assert.False(File.Exists(Cls_Mikro.sifredosyaadi.Replace("\", "/")))
    End Sub

    <Fact>
    Public Sub SunucuAdresiAyardanGelir()
        Cls_Mikro.param_mitatecapiadres = "http://127.0.0.1:11761/"
        Cls_Mikro.mitatec_api_adres = ""
        Cls_Lisans.Api_Lisans_IP_Kontrol()
        Assert.Equal("http://127.0.0.1:11761/", Cls_Mikro.mitatec_api_adres)
    End Sub

    <Fact>
    Public Sub VersiyonKontroluVeGuncelleme()
        Dim klasor = Online()
        Cls_Mikro.param_cihazno = "7"
        File.WriteAllLines(IO.Path.Combine(SunucuKlasoru, "surum.txt"), {"1.0.0.0", "Yok", "0"})
        Using c As New Cevaplayici()
            Cls_Lisans.Api_Versiyon_Kontrolu()
            Assert.Empty(c.Mesajlar)
        End Using
        File.WriteAllLines(IO.Path.Combine(SunucuKlasoru, "surum.txt"), {"9.0.0.0", "Yeni rapor", "0"})
        Using c As New Cevaplayici(hayir:=True)
            Cls_Lisans.Api_Versiyon_Kontrolu()
            Assert.Equal({"Güncel Versiyon Bulundu. İndirilsin mi?" & vbCr & "Yenilikler : " & vbCr & "Yeni rapor"}, c.Mesajlar)
        End Using
        Assert.False(File.Exists(klasor & "/update.exe"))
        ' Yes: the whole update is written beside pda, however large (Mono then won't start it).
        Dim guncelleme(10000000 + 5000) As Byte
        File.WriteAllBytes(IO.Path.Combine(SunucuKlasoru, "update.exe"), guncelleme)
        Using c As New Cevaplayici()
            Try
                Cls_Lisans.Api_Versiyon_Kontrolu()
            Catch ex As ComponentModel.Win32Exception
            End Try
        End Using
        Assert.Equal(guncelleme.Length, New FileInfo(klasor & "/update.exe").Length)
        ' The last line of surumler.txt must end in the code passed and 1.0.0.0.
        Assert.Equal("1", Cls_Lisans.Api_Versiyon_Guncelle("AB12"))
        Assert.EndsWith("AB12 1.0.0.0", File.ReadAllLines(IO.Path.Combine(SunucuKlasoru, "surumler.txt")).Last())
    End Sub

    <Fact>
    Public Sub AyarYazVeGetir()
        Online()
        Cls_Mikro.param_tckimlikno = "22345678901"
        Cls_Mikro.param_cihazno = "3"
        Cls_Mikro.param_sirketadi = "DENEME MARKET"
        Cls_Mikro.param_kdvdahil = "True"
        Cls_Mikro.param_partilotkontrol = "H"
        Cls_Lisans.Api_Ayar_Yaz()
        ' The stored settings come back as one string split on ~~; field 0 joins param_tckimlikno
        ' and param_cihazno as 22345678901-3, and param_kdvdahil True comes back as E.
        Dim alanlar As String() = Cls_Lisans.Api_Ayar_Getir().ToString().Split(New String() {"~~"}, StringSplitOptions.None)
        Assert.Equal("22345678901-3", alanlar(0))
        Assert.Equal("DENEME MARKET", alanlar(6))
        Assert.Equal("E", alanlar(17))
        Assert.Equal("H", alanlar.Last())
        Cls_Mikro.param_cihazno = "4"
        ' Another device number gets an empty string, because settings are kept per device.
        Assert.Equal("", Cls_Lisans.Api_Ayar_Getir())
    End Sub

    <Fact>
    Public Sub EtiketbasPritevikJsonGonderir()
        Online()
        Calistir(SunucuDb, "INSERT INTO STOK_FIYAT_DEGISIKLIKLERI VALUES ('8691234567890','2026-12-01')")
        Cls_Mikro.param_etikettipi = "PRITEVIK"
        Cls_Mikro.param_etiketyazici = "http://127.0.0.1:11761/etiket"
        Cls_Mikro.girilenstokkodu = "8691234567890"
        Cls_Mikro.girilensatisfiyati = "12.5"
        Cls_Mikro.stokadi = "ELMA"
        Dim dosya As String = IO.Path.Combine(SunucuKlasoru, "etiketler.txt")
        File.Delete(dosya)
        Cls_Evrak.etiketbas("RAF", 1, "", "TÜRKİYE", 3.25)
        ' The body holds one property whose value is itself JSON, so its quotes are escaped; price
        ' and unit price go as numbers, and the date is that of the price change.
        Assert.Equal("{""MITATEC PDA"":""{\""sto_kisa_ismi\"":\""ELMA\"",\""bar_kodu\"":\""8691234567890\"",\""mensei\"":\""TÜRKİYE\"",\""fid_yenifiy_tutar\"":12.5,\""sto_birim_fiyat\"":3.25,\""fid_tarih\"":\""01.12.2026\"",\""firma_adi\"":\""MITATEC GRUP\"",\""etiket_tip\"":1}""}",
                     File.ReadAllText(dosya).TrimEnd())
    End Sub
End Class
