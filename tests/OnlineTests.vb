' The online jobs, on the SQL Server stand-in's database.
Public Class OnlineTests

    ''' <summary>
    ''' Seeds document A/5 on the server database with four lines. Stock code S9 has no STOKLAR row
    ''' and customer C2 has a NULL field and empty texts. The series and number also go into
    ''' TextBox1 and TextBox2 of the main window, which the jobs read.
    ''' </summary>
    Private Sub OrnekEvrak()
        Calistir(SunucuDb, "INSERT INTO STOKLAR VALUES ('S1','ELMA','KG'),('S2','ARMUT','AD'),('S3','KİRAZ','KG');" &
            "INSERT INTO CARI_HESAPLAR VALUES ('C1','ŞAHİN TİCARET','LTD','sahin@ornek.com','KADIKÖY','123'),('C2','ADSIZ',NULL,'','','');" &
            "INSERT INTO STOK_HAREKETLERI (sth_evrakno_seri,sth_evrakno_sira,sth_satirno,sth_stok_kod,sth_cari_kodu,sth_miktar,sth_tutar,sth_vergi_pntr,sth_vergi) VALUES " &
            "('A',5,0,'S1','C1',2,25,3,2),('A',5,1,'S2','C1',1,100,4,18),('A',5,2,'S3','C2',3,30,1,0),('A',5,3,'S9','C1',0,5,2,0.05);")
        Menum().TextBox1.Text = "A"
        Menum().TextBox2.Text = "5"
    End Sub

    <Fact>
    Public Sub FaturabaspcYazarVeYaziciyaGonderir()
        Dim klasor = Online()
        OrnekEvrak()
        ' Sends the job to the network printer. The socat listener starts before the job, so the
        ' port is already open when the document is sent.
        Cls_Mikro.param_evrakyazici1 = "127.0.0.1"
        Dim yazici = Yardimci.Yazici(klasor & "/yazici.bin")
        Using c As New Cevaplayici()
            ' The Cevaplayici answers the completion message box, which would otherwise block this
            ' thread. It also records the box's text for the assertion.
            Cls_Evrak.faturabaspc("C1", "A", 5)
            Assert.Equal({"Evrak Basım İşlemi Tamamlandı."}, c.Mesajlar)
        End Using
        Dim satirlar = DosyaSatirlari(klasor & "/fatura.txt")
        ' Turkish capitals come out as plain letters in the text file: ŞAHİN TİCARET becomes SAHIN
        ' TICARET.
        Assert.Equal("SAHIN TICARET", satirlar(6))
        ' The unit price is the amount divided by the quantity, so 25 / 2 = 12.50. The 10 is the
        ' rate shown for tax pointer 3.
        Assert.Contains("ELMA" & Space(27) & "2" & Space(5) & "KG" & Space(3) & "12.50" & Space(1) & "10" & Space(5) & "25.00", satirlar)
        ' A line with no stock record and no quantity: no name, unit or price.
        Assert.Contains(Space(31) & "0" & Space(10) & "0.00" & Space(2) & "1" & Space(5) & "5.00", satirlar)
        ' Pointer 2 carries the label %1. The S9 line's tax of 0.05 is its only amount here.
        Assert.Contains(Space(38) & "KDV  %1       :0.05", satirlar)
        ' Amounts 25+100+30+5 = 160, plus taxes 2+18+0+0.05 = 20.05, give 180.05.
        Assert.Contains(Space(38) & "GENEL TOPLAM  :180.05", satirlar)
        ' The printer receives exactly the bytes of fatura.txt.
        Assert.Equal(File.ReadAllBytes(klasor & "/fatura.txt"), Teslim(yazici, klasor & "/yazici.bin"))
    End Sub

    <Fact>
    Public Sub FaturabaspcVergiToplamlariVeSayfaDolgusu()
        Dim klasor = Online()
        ' Six lines of 10 each, with tax pointers 0 to 5 and taxes 1, 2, 4, 8, 16 and 32. Each
        ' pointer's total can therefore be picked out of the sums.
        Calistir(SunucuDb, "INSERT INTO CARI_HESAPLAR VALUES ('C1','ALICI','B','','V','1');" &
            "INSERT INTO STOKLAR VALUES ('X0','URUN0','AD'),('X1','URUN1','AD'),('X2','URUN2','AD'),('X3','URUN3','AD'),('X4','URUN4','AD'),('X5','URUN5','AD');" &
            "INSERT INTO STOK_HAREKETLERI (sth_evrakno_seri,sth_evrakno_sira,sth_satirno,sth_stok_kod,sth_miktar,sth_tutar,sth_vergi_pntr,sth_vergi) VALUES " &
            "('V',1,0,'X0',1,10,0,1),('V',1,1,'X1',1,10,1,2),('V',1,2,'X2',1,10,2,4),('V',1,3,'X3',1,10,3,8),('V',1,4,'X4',1,10,4,16),('V',1,5,'X5',1,10,5,32)")
        ' A share-style path built from the test folder, so the invoice is written there instead
        ' of to the network printer.
        Cls_Mikro.param_evrakyazici1 = "\\" & klasor.TrimStart("/"c).Replace("/", "\")
        Using c As New Cevaplayici()
            Cls_Evrak.faturabaspc("C1", "V", 1)
        End Using
        Dim satirlar = DosyaSatirlari(klasor & "/fatura.txt")
        ' Pointer 5 counts in no total; 0 and 1 count in the grand total without a line.
        Assert.Contains(Space(38) & "ARA TOPLAM    :60.00", satirlar)
        Assert.Contains(Space(38) & "KDV  %1       :4.00", satirlar)
        Assert.Contains(Space(38) & "KDV  %10      :8.00", satirlar)
        Assert.Contains(Space(38) & "KDV  %20      :16.00", satirlar)
        ' 60 plus the taxes 1+2+4+8+16 = 91. The 32 on pointer 5 is left out.
        Assert.Contains(Space(38) & "GENEL TOPLAM  :91.00", satirlar)
        ' Pointer 5 keeps the rate of the line before it.
        Assert.EndsWith("20" & Space(4) & "10.00", satirlar.Single(Function(s) s.StartsWith("URUN5")))
        ' 6 lines: 31 blanks, for line 6 to 36, keep the footer in place.
        Dim ilk = Array.FindIndex(satirlar, Function(s) s.StartsWith("            YALNIZ"))
        Dim son = Array.FindIndex(satirlar, Function(s) s.StartsWith(" YALNIZ"))
        Assert.Equal(1 + 31 + 1 + 1, son - ilk)
        ' 36 lines fill the page, and the invoice is still printed.
        Calistir(SunucuDb, "INSERT INTO STOK_HAREKETLERI (sth_evrakno_seri,sth_evrakno_sira,sth_satirno,sth_stok_kod,sth_miktar,sth_tutar,sth_vergi_pntr,sth_vergi) VALUES " &
            String.Join(",", Enumerable.Range(0, 36).Select(Function(n) "('W',1," & n & ",'X0',1,1,0,0)")))
        Using c As New Cevaplayici()
            Cls_Evrak.faturabaspc("C1", "W", 1)
            Assert.Equal({"Evrak Basım İşlemi Tamamlandı."}, c.Mesajlar)
        End Using
        ' Every one of the 36 lines is printed, none dropped at the page end.
        Assert.Equal(36, DosyaSatirlari(klasor & "/fatura.txt").Count(Function(s) s.StartsWith("URUN0")))
    End Sub

    <Fact>
    Public Sub BilgifisiyazCarisizSatiriAtlar()
        Dim klasor = Online()
        OrnekEvrak()
        Cls_Mikro.param_evrakyazici1 = "127.0.0.1"
        Dim yazici = Yardimci.Yazici(klasor & "/yazici.bin")
        Cls_Evrak.bilgifisiyaz("A", 5)
        Dim satirlar = DosyaSatirlari(klasor & "/fis.txt")
        Assert.Equal("*************** FİYAT TEKLİFİDİR **************", satirlar(1))
        Assert.Equal("Fis No: 5", satirlar(4))
        ' Slip amounts include tax: 5+0.05, 100+18, 25+2. The KİRAZ line of customer C2 is
        ' missing, and in this data the lines run from the highest line number down.
        Assert.Equal(Space(32) & "0" & Space(7) & "5.05", satirlar(6))
        Assert.Equal("ARMUT" & Space(27) & "1" & Space(5) & "118.00", satirlar(7))
        Assert.Equal("ELMA" & Space(28) & "2" & Space(6) & "27.00", satirlar(8))
        Assert.Equal("------------------------------------------------", satirlar(9))
        ' The total is still 180.05, so the skipped line's 30 counts in it.
        Assert.Equal("GENEL TOPLAM :" & Space(26) & "180.05", satirlar(10))
        Assert.Equal("CARİ İSİM : ŞAHİN TİCARET LTD", satirlar(11))
        Dim prn = File.ReadAllText(klasor & "/fis.prn")
        ' The .prn copy holds the plain-letter form of the customer text.
        Assert.Contains("CARI ISIM : SAHIN TICARET LTD", prn)
        ' The printer receives fis.prn encoded with Encoding.Default.
        Assert.Equal(Text.Encoding.Default.GetBytes(prn), Teslim(yazici, klasor & "/yazici.bin"))
    End Sub

    <Fact>
    Public Sub FisyazSatisFisi()
        Dim klasor = Online()
        OrnekEvrak()
        Cls_Mikro.param_evrakyazici1 = "127.0.0.1"
        Dim yazici = Yardimci.Yazici(klasor & "/yazici.bin")
        ' fisyaz is an instance method, so it is called on a new Cls_Evrak.
        Call New Cls_Evrak().fisyaz("A", 5)
        Dim satirlar = DosyaSatirlari(klasor & "/fis.txt")
        ' Len of a float quantity is 8, so the price always stands 8 columns after it.
        Assert.Equal(Space(34) & "0" & Space(8) & "5.00", satirlar(10))
        Assert.Equal("KİRAZ" & Space(29) & "3" & Space(8) & "30.00", satirlar(11))
        Assert.Equal("ARMUT" & Space(29) & "1" & Space(8) & "100.00", satirlar(12))
        ' Same total as the other slips: 160 of amounts plus 20.05 of tax.
        Assert.Equal("GENEL TOPLAM :" & Space(29) & "180.05", satirlar(15))
        ' Only the printer copy has KİRAZ in plain letters.
        Assert.Contains("KIRAZ" & Space(29) & "3", Text.Encoding.Default.GetString(Teslim(yazici, klasor & "/yazici.bin")))
    End Sub

    <Fact>
    Public Sub SevkMenudenHedefVeKaynak()
        Dim klasor = Online()
        OrnekEvrak()
        Dim menu = Menum()
        ' ComboBox1 gives the target depot, and param_cikisdepo gives the source depot shown on
        ' the slip.
        menu.ComboBox1.Text = "MERKEZ"
        Cls_Mikro.param_cikisdepo = "2"
        ' With HEDEF, the slip's label copy goes to the subeyazici share folder.
        Cls_Mikro.param_evrakciktisi = "HEDEF"
        Cls_Mikro.subeyazici = "\\" & klasor.TrimStart("/"c).Replace("/", "\")
        ' Button.OnClick is protected, so it is called through reflection to raise Click on a
        ' button whose form is never shown.
        Dim tikla = GetType(Button).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        tikla.Invoke(menu.Button1, {EventArgs.Empty})
        Dim satirlar = DosyaSatirlari(klasor & "/sevk.txt")
        Assert.Equal("KAYNAK DEPO.....:2", satirlar(6))
        Assert.Equal("HEDEF DEPO......:MERKEZ", satirlar(7))
        Assert.Equal("KİRAZ" & Space(36) & "3", satirlar(15))
        Assert.Equal("S3", satirlar(16))
        ' A line with quantity 0 and no stock row prints as a lone 0 followed by an empty code
        ' line.
        Assert.Equal({Space(41) & "0", ""}, {satirlar(18), satirlar(19)})
        Assert.Contains("KIRAZ" & Space(36) & "3", File.ReadAllText(klasor & "/etikt.PRN"))
        ' With KAYNAK, the second click sends sevk.prn to the network printer instead.
        Cls_Mikro.param_evrakciktisi = "KAYNAK"
        Cls_Mikro.param_evrakyazici1 = "127.0.0.1"
        Dim yazici = Yardimci.Yazici(klasor & "/yazici.bin")
        tikla.Invoke(menu.Button1, {EventArgs.Empty})
        Assert.Equal(File.ReadAllBytes(klasor & "/sevk.prn"), Teslim(yazici, klasor & "/yazici.bin"))
    End Sub

    <Fact>
    Public Sub RaportoplamiSunucudan()
        Online()
        ' Rows are (customer, amount, flag). Customer 1 has 100 and 50.5 with flag 0, plus 7 with
        ' flag 1.
        Calistir(SunucuDb, "INSERT INTO CARI_HESAP_HAREKETLERI VALUES (1,100,0),(1,50.5,0),(1,7,1),(2,9,0)")
        ' 100 + 50.5 = 150.5. The flagged 7 and customer 2's row stay out of the sum.
        Assert.Equal("150.5", Cls_Evrak.raportoplami(1))
        ' A customer with no rows gives "0".
        Assert.Equal("0", Cls_Evrak.raportoplami(3))
    End Sub

    <Fact>
    Public Sub HataliKomutIsinHataMesajinaUlasir()
        Dim klasor = Online()
        ' Renaming the column makes the job's query fail on the server. The error text must still
        ' reach a message box.
        Calistir(SunucuDb, "ALTER TABLE CARI_HESAPLAR RENAME COLUMN cari_EMail TO cari_eposta")
        Try
            Using c As New Cevaplayici()
                Cls_Evrak.faturabaspc("C1", "A", 5)
                Assert.Contains("no such column: cari_EMail", c.Mesajlar.Single())
            End Using
        Finally
            ' The server database is shared by all tests and Online only deletes rows, so the
            ' column name must be restored.
            Calistir(SunucuDb, "ALTER TABLE CARI_HESAPLAR RENAME COLUMN cari_eposta TO cari_EMail")
        End Try
        ' An error once fatura.txt is open (a customer with no e-mail) leaves it free for the next invoice.
        OrnekEvrak()
        ' C3's NULL e-mail raises the error after fatura.txt is open. The C1 invoice that follows
        ' must then still complete.
        Calistir(SunucuDb, "INSERT INTO CARI_HESAPLAR VALUES ('C3','ADSIZ','B',NULL,'V','1')")
        Cls_Mikro.param_evrakyazici1 = "\\" & klasor.TrimStart("/"c).Replace("/", "\")
        Using c As New Cevaplayici()
            Cls_Evrak.faturabaspc("C3", "A", 5)
            Cls_Evrak.faturabaspc("C1", "A", 5)
            Assert.Equal("Evrak Basım İşlemi Tamamlandı.", c.Mesajlar.Last())
        End Using
    End Sub
End Class
