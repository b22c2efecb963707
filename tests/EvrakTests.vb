' The offline jobs: local database, templates and labels.
Public Class EvrakTests

    ''' <summary>
    ''' Seeds three items, one customer and two documents: A/5 has three lines, one of them for S9,
    ''' which has no STOKLAR row, and B/6 has KIRAZ alone, so the jobs for A/5 must leave B/6 out.
    ''' </summary>
    Private Sub OrnekEvrak(ByVal dosya As String)
        Calistir(dosya, "INSERT INTO STOKLAR VALUES ('S1','ELMA','KG'),('S2','ARMUT','AD'),('S3','KIRAZ','KG');" &
            "INSERT INTO CARI_HESAPLAR VALUES ('C1','ŞAHİN TİCARET','LTD','satis.muhasebe@sahinticaret.com.tr','KADIKÖY','123');" &
            "INSERT INTO STOK_HAREKETLERI (sth_evrakno_seri,sth_evrakno_sira,sth_satirno,sth_stok_kod,sth_cari_kodu,sth_tip,sth_miktar,sth_tutar,sth_vergi_pntr,sth_vergi,sth_cikis_depo_no,sth_checksum) VALUES " &
            "('A',5,0,'S1','C1',0,2,25,3,2,1,0),('A',5,1,'S2','C1',1,1,100,4,18,1,0),('A',5,2,'S9','C1',0,0,5,2,0.05,1,0),('B',6,0,'S3','C1',0,9,9,1,0,1,0);")
    End Sub

    <Fact>
    Public Sub FaturabasceYazarVeYaziciyaGonderir()
        Dim klasor = Kur()
        OrnekEvrak(klasor & "/pda.sdf")
        Cls_Mikro.param_evrakyazici1 = "127.0.0.1"
        Dim yazici = Yardimci.Yazici(klasor & "/yazici.bin")
        Using c As New Cevaplayici()
            Cls_Evrak.faturabasce("C1", "A", 5)
            Assert.Equal({"Evrak Basım İşlemi Tamamlandı."}, c.Mesajlar)
        End Using
        Dim satirlar = DosyaSatirlari(klasor & "/fatura.txt")
        Assert.Equal("C1", satirlar(5))
        ' The customer's Turkish letters are folded to plain ASCII, so ŞAHİN TİCARET is expected
        ' as SAHIN TICARET.
        Assert.Equal("SAHIN TICARET", satirlar(6))
        ' An e-mail over 30 characters goes on on the next line.
        Assert.Equal({"satis.muhasebe@sahinticaret.co", "m.tr"}, {satirlar(8), satirlar(9)})
        ' Unit price is amount over quantity: ELMA gives 25 / 2 = 12.50 and ARMUT gives 100 / 1 =
        ' 100.00, whose six characters leave no space before its rate; sth_vergi_pntr 3 is
        ' expected as rate 10 and 4 as 20.
        Assert.Contains("ELMA" & Space(27) & "2" & Space(5) & "KG" & Space(3) & "12.50" & Space(1) & "10" & Space(5) & "25.00", satirlar)
        Assert.Contains("ARMUT" & Space(26) & "1" & Space(5) & "AD" & Space(3) & "100.00" & "20" & Space(4) & "100.00", satirlar)
        ' A line with no stock record and no quantity: no name, unit or price.
        Assert.Contains(Space(31) & "0" & Space(10) & "0.00" & Space(2) & "1" & Space(5) & "5.00", satirlar)
        Assert.Contains(Space(38) & "KDV  %1       :0.05", satirlar)
        ' The line amounts give 130 (25 + 100 + 5) and the VAT gives 20.05 (2 + 18 + 0.05), which
        ' makes 150.05; B/6's line of 9 is not in it.
        Assert.Contains(Space(38) & "GENEL TOPLAM  :150.05", satirlar)
        ' The bytes that reached the printer at param_evrakyazici1 must equal fatura.txt exactly.
        Assert.Equal(File.ReadAllBytes(klasor & "/fatura.txt"), Teslim(yazici, klasor & "/yazici.bin"))
    End Sub

    <Fact>
    Public Sub DepodurumguvenDagitimVeDonus()
        Dim klasor = Kur()
        OrnekEvrak(klasor & "/pda.sdf")
        ' S2 leaves depot 2 (param_cikisdepo): a type 2 movement counts against it.
        Calistir(klasor & "/pda.sdf", "INSERT INTO STOK_HAREKETLERI (sth_stok_kod,sth_tip,sth_miktar,sth_cikis_depo_no,sth_checksum) VALUES ('S2',2,4,2,0),('S3',0,5,1,1)")
        ' The printer setting is a UNC form of the test folder, so /a/b becomes \\a\b, and
        ' cikis.txt is then read from that folder.
        Cls_Mikro.param_evrakyazici2 = "\\" & klasor.TrimStart("/"c).Replace("/", "\")
        Using c As New Cevaplayici()
            Cls_Evrak.depodurumguven(1)
        End Using
        Dim satirlar = DosyaSatirlari(klasor & "/cikis.txt")
        Assert.Contains("  MUHTELIF MUSTERILERE DAGITILMAK UZERE", satirlar)
        Assert.Contains("  34 ABC 123", satirlar)
        Assert.Contains("S1" & Space(7) & "ELMA" & Space(29) & "2" & Space(5) & "KG", satirlar)
        ' The -5 is ARMUT's type 1 line of 1 from A/5 plus the type 2 line of 4 from depot 2, both
        ' taken off.
        Assert.Contains("S2" & Space(7) & "ARMUT" & Space(28) & "-5" & Space(4) & "AD", satirlar)
        ' KIRAZ stays at B/6's 9, because the extra 5 carries sth_checksum 1 and is left out.
        Assert.Contains("S3" & Space(7) & "KIRAZ" & Space(28) & "9" & Space(5) & "KG", satirlar)
        ' Argument 2 writes the return form into the same cikis.txt, marked by its DEPO DONUS
        ' heading.
        Using c As New Cevaplayici()
            Cls_Evrak.depodurumguven(2)
        End Using
        Assert.Contains("  DEPO DONUS", DosyaSatirlari(klasor & "/cikis.txt"))
        ' 36 items fill the page, and the list is still printed.
        klasor = Kur()
        Cls_Mikro.param_evrakyazici2 = "\\" & klasor.TrimStart("/"c).Replace("/", "\")
        ' Range(10, 36) gives codes K10 to K45, each with one movement of 1 AD.
        Calistir(klasor & "/pda.sdf", String.Concat(Enumerable.Range(10, 36).Select(Function(n) "INSERT INTO STOKLAR VALUES ('K" & n & "','URUN" & n & "','AD'); INSERT INTO STOK_HAREKETLERI (sth_stok_kod,sth_tip,sth_miktar,sth_checksum) VALUES ('K" & n & "',0,1,0);")))
        Using c As New Cevaplayici()
            Cls_Evrak.depodurumguven(1)
            Assert.Equal({"Evrak Basım İşlemi Tamamlandı."}, c.Mesajlar)
        End Using
        ' Each of the 36 items must reach etikt.PRN as a line ending in its unit.
        Assert.Equal(36, DosyaSatirlari(klasor & "/etikt.PRN").Count(Function(s) s.EndsWith(" AD")))
    End Sub

    <Fact>
    Public Sub RaportoplamiYerelVeritabanindan()
        Dim klasor = Kur()
        Calistir(klasor & "/pda.sdf", "INSERT INTO CARI_HESAP_HAREKETLERI VALUES (1,100,0),(1,50.5,0),(1,7,1),(2,9,0)")
        ' The total is 100 + 50.5 for account 1; the 7 whose third value is 1 and account 2's 9 do
        ' not count.
        Assert.Equal("150.5", Cls_Evrak.raportoplami(1))
        ' No matching row: SUM gives NULL, which the job turns into 0.
        Assert.Equal("0", Cls_Evrak.raportoplami(3).ToString())
    End Sub

    <Fact>
    Public Sub YaziyacevirVeTlcevir()
        ' 145.5 is written as 145 lira and 50 kuruş, with the .5 read as 50 kuruş, not 5.
        Assert.Equal("YALNIZ  YUZ KIRK BES TL, ELLI  KURUSTUR.", Cls_Evrak.yaziyacevir("145.5"))
        Assert.Equal(" YEDI", Cls_Evrak.tlcevir("7"))
        Assert.Equal(" KIRK BES", Cls_Evrak.tlcevir("45"))
        ' Unlike 7 and 45, 250 is expected with a trailing space after ELLI.
        Assert.Equal(" IKI YUZ ELLI ", Cls_Evrak.tlcevir("250"))
        Assert.Equal(" BIN IKI YUZ OTUZ DORT", Cls_Evrak.tlcevir("1234"))
        Assert.Equal(" ON IKI BIN UC YUZ KIRK BES", Cls_Evrak.tlcevir("12345"))
        Assert.Equal(" DOKUZ YUZ DOKSAN DOKUZ BIN DOKUZ YUZ DOKSAN DOKUZ", Cls_Evrak.tlcevir("999999"))
        Assert.Equal(" BIR MILYON IKI YUZ OTUZ DORT BIN BES YUZ ALTMIS YEDI", Cls_Evrak.tlcevir("1234567"))
        ' A whole amount leaves the kuruş words empty, which gives ",  KURUSTUR.".
        Assert.Equal("YALNIZ  ON IKI MILYON  TL,  KURUSTUR.", Cls_Evrak.yaziyacevir("12000000"))
    End Sub

    ' URUN asks the label count and is made once; RAF is made once; both stay when present.
    Private Sub SablonYazar(ByVal yazici As Action(Of Object), ByVal urunSatiri As String, ByVal rafSatiri As String)
        Dim klasor = Kur()
        Cls_Mikro.girilenstokkodu = "86912345"
        ' No count given: no template, and the next call asks again.
        Using c As New Cevaplayici("")
            yazici("URUN")
        End Using
        Assert.False(File.Exists(klasor & "/urun.prn"))
        Using c As New Cevaplayici("2")
            yazici("URUN")
            ' Exactly one prompt is expected for the count.
            Assert.Equal(1, c.Sorular)
        End Using
        Dim urun = DosyaSatirlari(klasor & "/urun.prn")
        ' With a count of 2 the URUN line appears twice; when urunSatiri is Nothing, that check is
        ' skipped.
        If urunSatiri IsNot Nothing Then Assert.Equal(2, urun.Count(Function(s) s = urunSatiri))
        yazici("RAF")
        Assert.Contains(rafSatiri, DosyaSatirlari(klasor & "/raf.prn"))
        File.WriteAllText(klasor & "/urun.prn", "ELLE")
        File.WriteAllText(klasor & "/raf.prn", "ELLE")
        Using c As New Cevaplayici("2")
            yazici("URUN")
            yazici("RAF")
            Assert.Equal(0, c.Sorular)
        End Using
        Assert.Equal("ELLE", File.ReadAllText(klasor & "/urun.prn"))
        Assert.Equal("ELLE", File.ReadAllText(klasor & "/raf.prn"))
    End Sub

    <Fact>
    Public Sub EtiketdosyazebraSablonlari()
        SablonYazar(AddressOf Cls_Evrak.etiketdosyazebra, "B110,15,1,E80,2,5,70,B,""@BARKOD@""", "B700,170,2,E80,2,2,90,B,""@BARKOD@""")
    End Sub

    <Fact>
    Public Sub EtiketdosyagardevoSablonlari()
        SablonYazar(AddressOf Cls_Evrak.etiketdosyagardevo, "P1", "A710,30,1,1,2,2,N,""6N MARKET""")
    End Sub

    <Fact>
    Public Sub EtiketdosyaargoxSablonlari()
        ' The expected RAF line is the STX control character, Chr(2), then KI70.
        SablonYazar(AddressOf Cls_Evrak.etiketdosyaargox, Nothing, Chr(2) & "KI70")
    End Sub

    <Fact>
    Public Sub EtiketdosyaargoxmertasSablonlari()
        SablonYazar(AddressOf Cls_Evrak.etiketdosyaargoxmertas, Nothing, "161200000100040""@FIYAT@ TL.""")
    End Sub

    <Fact>
    Public Sub EtiketdosyaguvenasaAliciyiYazar()
        Dim klasor = Kur()
        Cls_Mikro.guvenasacariisim = "ÖZGÜR ÇİFTÇİ"
        Cls_Mikro.guvenasacariadres = "ATATÜRK CADDESİ NO 12 DAİRE 3 ŞİŞLİ MERKEZ"
        Cls_Mikro.guvenasacariilceil = "ŞİŞLİ İSTANBUL"
        Cls_Evrak.etiketdosyaguvenasa()
        Dim satirlar = DosyaSatirlari(klasor & "/LANDEVIK.PRN")
        Assert.Contains("A800,200,2,2,2,2,N,""OZGUR CIFTCI""", satirlar)
        ' The address is cut at 30 characters, ATATURK CADDESI NO 12 DAIRE 3 with its trailing
        ' space, and the rest, SISLI MERKEZ, goes on the next line, 50 lower on y.
        Assert.Contains("A800,150,2,2,2,2,N,""ATATURK CADDESI NO 12 DAIRE 3 """, satirlar)
        Assert.Contains("A800,100,2,2,2,2,N,""SISLI MERKEZ""", satirlar)
        Assert.Contains("A800,50,2,2,2,2,N,""SISLI ISTANBUL""", satirlar)
    End Sub

    ' A label: template in the program folder, item fields set, printer a share folder.
    Private Function Etiket(ByVal tip As String, ByVal sablonAdi As String, ByVal stokkodu As String, ByVal fiyat As String, Optional ByVal mensei As String = "ALMANYA", Optional ByVal mesajlar As List(Of String) = Nothing) As String
        Dim klasor = Kur()
        File.WriteAllText(klasor & "/" & sablonAdi & ".prn", "@STOKADI1@|@STOKADI2@|@FIYAT@|@SIRKETADI@|@BARKOD@|E30|@TARIH@|@MENSEI@|@BIRIMFIYAT@")
        ' The item gets two price changes, and the label is expected to carry the later of the two
        ' dates.
        Calistir(klasor & "/pda.sdf", "INSERT INTO STOK_FIYAT_DEGISIKLIKLERI VALUES ('" & stokkodu & "','2026-11-30'),('" & stokkodu & "','2026-12-01')")
        Cls_Mikro.param_etikettipi = tip
        Cls_Mikro.param_etiketyazici = "\\" & klasor.TrimStart("/"c).Replace("/", "\") & "\paylasim"
        Directory.CreateDirectory(klasor & "/paylasim")
        Cls_Mikro.girilenstokkodu = stokkodu
        Cls_Mikro.girilensatisfiyati = fiyat
        Cls_Mikro.stokadi = "ÇİKOLATALI GOFRET SÜTLÜ FINDIKLI BÜYÜK BOY PAKET"
        Using c As New Cevaplayici()
            Cls_Evrak.etiketbas("RAF", 1, "", mensei, 0.5)
            If mesajlar IsNot Nothing Then mesajlar.AddRange(c.Mesajlar)
        End Using
        ' The label must not stay as etikt.txt in the program folder; only the copy on the share
        ' is read.
        Assert.False(File.Exists(klasor & "/etikt.txt"))
        ' Nothing comes back when no label reached the share.
        If Not File.Exists(klasor & "/paylasim/etikt.txt") Then Return Nothing
        Return File.ReadAllText(klasor & "/paylasim/etikt.txt").TrimEnd()
    End Function

    <Fact>
    Public Sub EtiketbasZebraPaylasimaGider()
        ' The name, folded to ASCII, is cut at 30 characters into CIKOLATALI GOFRET SUTLU FINDIK
        ' and LI BUYUK BOY PAKET; the 13-digit code is printed as its first 12 digits, and unit
        ' price 0.5 as 0.5.
        Assert.Equal("CIKOLATALI GOFRET SUTLU FINDIK|LI BUYUK BOY PAKET|12.50|MITATEC GRUP|869123456789|E30|01.12.2026|ALMANYA|0.5",
                     Etiket("ZEBRA", "RAF", "8691234567890", "12.50"))
    End Sub

    <Fact>
    Public Sub EtiketbasKurallari()
        ' An 8-character code: 7 characters of barcode, and E30 becomes E80.
        Assert.Contains("|8691234|E80|", Etiket("ZEBRA", "RAF", "86912345", "12.50"))
        ' YENI: comma price padded to 6 characters, unit price with two decimals.
        Assert.Contains("|  9,99|", Etiket("YENI", "RAF", "8691234567890", "9.99"))
        Assert.Contains("| 12,50|", Etiket("YENI", "RAF", "8691234567890", "12.50"))
        ' Unlike the type ZEBRA, YENI prints the 0.5 unit price as 0.50.
        Assert.EndsWith("|0.50", Etiket("YENI", "RAF", "8691234567890", "12.50"))
        ' A Turkish origin loads the TR template.
        Assert.Contains("|TÜRKİYE|", Etiket("ZEBRA", "RAFTR", "8691234567890", "12.50", "TÜRKİYE"))
        ' An unknown type is reported, and nothing goes out.
        Dim mesajlar As New List(Of String)
        Assert.Null(Etiket("XYZ", "RAF", "8691234567890", "12.50", mesajlar:=mesajlar))
        Assert.Equal({"XYZ Etiket Dizaynı Tanımlı Değil."}, mesajlar)
    End Sub
End Class
