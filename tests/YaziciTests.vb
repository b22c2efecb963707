' Printing: the network printer (socat) and a share folder.
Public Class YaziciTests

    Private Function Paylasim(ByVal klasor As String) As String
        Directory.CreateDirectory(klasor & "/paylasim")
        ' Turns the folder into a share-style path, e.g. /tmp/pdatest/x becomes
        ' \\tmp\pdatest\x\paylasim.
        Return "\\" & klasor.TrimStart("/"c).Replace("/", "\") & "\paylasim"
    End Function

    <Fact>
    Public Sub YaziciyaGonderAgYazicisinaTurkceHarfleriCevirir()
        Dim klasor = Kur()
        ' Uppercase Turkish letters followed by a lowercase ş.
        File.WriteAllText(klasor & "/belge.txt", "ŞİŞLİ ÇÖĞÜ şu" & vbCrLf, Text.Encoding.Default)
        Dim yazici = Yardimci.Yazici(klasor & "/yazici.bin")
        Cls_Evrak.YaziciyaGonder("127.0.0.1", klasor & "\belge.txt")
        ' The capitals become plain letters (ŞİŞLİ to SISLI), while the lowercase ş is sent
        ' unchanged.
        Assert.Equal(Text.Encoding.Default.GetBytes("SISLI COGU şu" & vbCrLf), Teslim(yazici, klasor & "/yazici.bin"))
    End Sub

    <Fact>
    Public Sub BilgifisiPaylasimaGider()
        Dim klasor = Online()
        Calistir(SunucuDb, "INSERT INTO STOKLAR VALUES ('S1','ELMA','KG'); INSERT INTO CARI_HESAPLAR VALUES ('C1','ALICI','B','','',''); INSERT INTO STOK_HAREKETLERI (sth_evrakno_seri,sth_evrakno_sira,sth_stok_kod,sth_cari_kodu,sth_miktar,sth_tutar,sth_vergi) VALUES ('P',1,'S1','C1',1,10,1)")
        Menum().TextBox1.Text = "P"
        Menum().TextBox2.Text = "1"
        Cls_Mikro.param_evrakyazici1 = Paylasim(klasor)
        Cls_Evrak.bilgifisiyaz("P", 1)
        ' On a share printer, fis.prn is copied there as etikt.PRN byte for byte.
        Assert.Equal(File.ReadAllBytes(klasor & "/fis.prn"), File.ReadAllBytes(klasor & "/paylasim/etikt.PRN"))
        ' Amount 10 plus tax 1 gives 11.00.
        Assert.Contains("GENEL TOPLAM :" & Space(26) & "11.00", File.ReadAllText(klasor & "/paylasim/etikt.PRN"))
        ' The next slip replaces it there.
        Calistir(SunucuDb, "UPDATE STOK_HAREKETLERI SET sth_tutar = 20")
        Cls_Evrak.bilgifisiyaz("P", 1)
        ' After the update, 20 + 1 gives 21.00, so the old file was overwritten.
        Assert.Contains("GENEL TOPLAM :" & Space(26) & "21.00", File.ReadAllText(klasor & "/paylasim/etikt.PRN"))
    End Sub

    Private Function Etiket2222(ByVal klasor As String) As String
        ' A template with three placeholders, filled from the fields set below.
        File.WriteAllText(klasor & "/RAF.prn", "@STOKADI1@|@FIYAT@|@BARKOD@")
        Cls_Mikro.param_etikettipi = "ZEBRA"
        Cls_Mikro.girilenstokkodu = "8691234567890"
        Cls_Mikro.girilensatisfiyati = "4.75"
        Cls_Mikro.stokadi = "ÜZÜM"
        Cls_Evrak.etiketbas2222("RAF", 1, "", "ALMANYA", 1)
        ' ÜZÜM becomes UZUM, the price stays 4.75, and the 13-digit barcode keeps its first 12
        ' digits, followed by a line break.
        Return "UZUM|4.75|869123456789" & Environment.NewLine
    End Function

    <Fact>
    Public Sub Etiketbas2222AgYazicisinaVePaylasima()
        Dim klasor = Kur()
        Cls_Mikro.param_etiketyazici = "127.0.0.1"
        Dim yazici = Yardimci.Yazici(klasor & "/yazici.bin")
        Dim beklenen = Etiket2222(klasor)
        Assert.Equal(beklenen, Text.Encoding.Default.GetString(Teslim(yazici, klasor & "/yazici.bin")))
        ' The same label, sent this time to a share folder instead of the network printer.
        Cls_Mikro.param_etiketyazici = Paylasim(klasor)
        Etiket2222(klasor)
        Assert.Equal(beklenen, File.ReadAllText(klasor & "/paylasim/etikt.PRN"))
    End Sub
End Class
