' Builds plain-text receipts and a stock balance list from database queries, writes each to a file
' under path, and passes that file to YaziciyaGonder for printing. bilgifisiyaz and fisyaz read
' one document's stock movement lines by series and sequence through baglanti. They write fis.txt,
' then copy it to fis.prn with Turkish capital letters replaced by ASCII ones, and print it on
' param_evrakyazici1. depodurumguven instead sums movements per stock through baglantice, writes
' cikis.txt padded to a page, and prints it on param_evrakyazici2. Columns are aligned with Space
' counts taken from empty For loops, whose counter ends one past the limit.
Imports pda.Cls_Mikro
Imports System
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.IO
Imports System.IO.Ports

Partial Public Class Cls_Evrak


    ''' <summary>
    ''' Prints a quote receipt with the customer name. The GROUP BY over every selected and filtered
    ''' column merges identical movement rows, and HAVING keeps only the requested series and
    ''' sequence. Rows whose customer second title is NULL are dropped, including movements with no
    ''' matching customer. Lines come out with the highest line number first, and Fiyat includes tax
    ''' (sth_tutar + sth_vergi).
    ''' </summary>
    Public Shared Sub bilgifisiyaz(ByVal seri, ByVal sira)
        Dim cari_isim As String = ""
        Dim ssql As String = "SELECT  STOKLAR.sto_isim AS isim,  STOK_HAREKETLERI.sth_miktar AS Miktar " & _
                            ",STOK_HAREKETLERI.sth_tutar+STOK_HAREKETLERI.sth_vergi as Fiyat, dbo.CARI_HESAPLAR.cari_unvan1 AS unvan1, dbo.CARI_HESAPLAR.cari_unvan2 as unvan2 " & _
                            "FROM dbo.CARI_HESAPLAR RIGHT OUTER JOIN dbo.STOK_HAREKETLERI ON dbo.CARI_HESAPLAR.cari_kod = dbo.STOK_HAREKETLERI.sth_cari_kodu" & _
                            " LEFT OUTER JOIN dbo.STOKLAR ON dbo.STOK_HAREKETLERI.sth_stok_kod = dbo.STOKLAR.sto_kod GROUP BY STOK_HAREKETLERI.sth_vergi,STOK_HAREKETLERI.sth_tutar,STOK_HAREKETLERI.sth_tarih, STOK_HAREKETLERI.sth_tip, " & _
                            "STOK_HAREKETLERI.sth_cins, STOK_HAREKETLERI.sth_normal_iade, STOK_HAREKETLERI.sth_evraktip, STOK_HAREKETLERI.sth_evrakno_sira," & _
                            " STOK_HAREKETLERI.sth_evrakno_seri, STOK_HAREKETLERI.sth_stok_kod, STOK_HAREKETLERI.sth_miktar," & _
                            " STOK_HAREKETLERI.sth_giris_depo_no, STOK_HAREKETLERI.sth_cikis_depo_no,STOK_HAREKETLERI.sth_satirno,STOKLAR.sto_isim,dbo.CARI_HESAPLAR.cari_unvan1, dbo.CARI_HESAPLAR.cari_unvan2" & _
                            " HAVING ( STOK_HAREKETLERI.sth_evrakno_seri = @seri) AND ( STOK_HAREKETLERI.sth_evrakno_sira = @sira)" & _
                            " and NOT (dbo.CARI_HESAPLAR.cari_unvan2 IS NULL) ORDER BY STOK_HAREKETLERI.sth_satirno DESC"

        Dim cmd As New Data.SqlClient.SqlCommand(ssql, baglanti)
        ' Concatenating with "" sends a Nothing series as an empty string instead of a null
        ' parameter.
        cmd.Parameters.Add(New SqlParameter("@seri", seri & ""))
        cmd.Parameters.Add(New SqlParameter("@sira", sira))
        Dim dr As SqlDataReader
        dr = cmd.ExecuteReader()
        ' fisyaz uses the same fis.txt and fis.prn, and each call overwrites them.
        Dim filename As String = path & "\fis.txt"
        Dim sw As StreamWriter = New StreamWriter(filename)
        sw.WriteLine("************** MALİ DEĞERİ YOKTUR *************")
        sw.WriteLine("*************** FİYAT TEKLİFİDİR **************")
        sw.WriteLine("Tarih : " + Format(Date.Now.Day, "00") + "-" + Format(Date.Now.Month, "00") + "-" & Date.Now.Year)
        sw.WriteLine("Saat  : " + Format(Date.Now.Hour, "00") + ":" + Format(Date.Now.Minute, "00") + ":" + Format(Date.Now.Second, "00"))
        sw.WriteLine("Fis No: " & sira)
        sw.WriteLine("BARKOD/URUN ADI................MİKTAR.....TUTAR")
        Dim isimm_bosluk As Integer
        ' When the reader reports zero rows, only the header and the trailing blank lines are
        ' written, with no total or customer line.
        If dr.RecordsAffected = 0 Then
        Else
            Do While dr.Read

                ' The name is overwritten on every row, so the last row read supplies the name
                ' printed at the bottom.
                cari_isim = Trim(dr("unvan1")) & " " & Trim(dr("unvan2"))
                ' The empty loop leaves isimm_bosluk at 40 minus the cut name length minus Len of
                ' the quantity. When that limit is negative it stays at 0, so name, padding and
                ' quantity aim at 40 columns.
                For isimm_bosluk = 0 To 39 - Len(Mid(dr("isim") & "", 1, 30)) - Len(dr("Miktar"))
                Next



                Dim sayac6 As Integer = 0

                ' sayac6 ends at 11 minus the formatted price length, so "12.50" (5 chars) gets 6
                ' spaces and the price is right-aligned in an 11-column field.
                For sayac6 = 0 To 10 - Len(Format((dr("Fiyat")), "0.00"))
                Next

                sw.WriteLine(Mid(dr("isim") & "", 1, 30) & Space(isimm_bosluk) & dr("Miktar").ToString & Space(sayac6) & Format((dr("Fiyat")), "0.00"))

            Loop
            dr.Close()
            sw.WriteLine("------------------------------------------------")
            ' The grand total comes from evrakfiyatpc, not from adding up the printed lines.
            sw.WriteLine("GENEL TOPLAM :                          " & Format(evrakfiyatpc(), "0.00"))
            ' A 45-character name prints as 30 characters after the label and 15 on the next line.
            ' Characters past position 60 are not printed.
            If Len(cari_isim) > 30 Then  'cari satırı sığmı sığmaı kontrolü yapılıyor
                sw.WriteLine("CARİ İSİM : " & Mid(cari_isim, 1, 30))
                sw.WriteLine(Mid(cari_isim, 31, 30))
            Else
                sw.WriteLine("CARİ İSİM : " & cari_isim)
            End If
        End If

        sw.WriteLine("")
        sw.WriteLine("")
        sw.WriteLine("")
        sw.WriteLine("")
        sw.WriteLine("")
        sw.WriteLine("")
        ' Closing here flushes the buffer and releases fis.txt before it is reopened for reading
        ' below.
        sw.Close()
        GC.Collect()

        Try 'bilgifisini yazıcıya gönder yazıyor
            Dim aStreamReader As StreamReader, aStreamwriter As StreamWriter
            Dim yazi As String
            Dim filestream As FileStream = New FileStream(path & "\fis.txt", FileMode.Open)
            aStreamReader = New StreamReader(filestream)
            yazi = aStreamReader.ReadToEnd
            ' The loop runs once per colon-separated piece, but each pass rebuilds the whole
            ' fis.prn from yazi. After the first pass the replacements change nothing, so the file
            ' ends with the same content. The reader is already closed in the first pass.
            Dim bol() As String = yazi.Split(":")
            For i As Integer = 0 To bol.Length - 1
                ' Only these six capital letters are mapped, and lowercase Turkish letters pass
                ' through unchanged.
                yazi = Replace(yazi, "İ", "I")  'Türkçe Karakter Düzeltme İŞLEMİ
                yazi = Replace(yazi, "Ğ", "G")
                yazi = Replace(yazi, "Ü", "U")
                yazi = Replace(yazi, "Ş", "S")
                yazi = Replace(yazi, "Ç", "C")
                yazi = Replace(yazi, "Ö", "O")
                ' FileMode.Create truncates any earlier fis.prn, so no tail of a longer previous
                ' receipt remains.
                Dim fileStream1 As New FileStream(path & "\fis.prn", FileMode.Create)
                aStreamwriter = New StreamWriter(fileStream1)
                aStreamwriter.WriteLine(yazi)

                aStreamwriter.Flush()
                aStreamwriter.Close()
                aStreamwriter.Dispose()
                aStreamReader.Close()
            Next
            aStreamReader.Dispose()

            ' Any failure while reading, converting or sending is reported through mesajhata, and
            ' the method then returns normally.
            YaziciyaGonder(param_evrakyazici1, path & "\fis.prn")

        Catch ex As Exception
            mesajhata("Evrak Yazıcıya Gönderilemedi." & vbCr & ex.Message & vbCr & Err.Description)
        End Try

        GC.Collect()
    End Sub


    ''' <summary>
    ''' Instance variant of the receipt without the customer join. Fiyat is sth_tutar alone, no line
    ''' is dropped for a missing customer, and the banner is printed at both top and bottom.
    ''' </summary>
    Public Sub fisyaz(ByVal seri, ByVal sira)

        Dim ssql As String = "SELECT  STOKLAR.sto_isim AS isim,  STOK_HAREKETLERI.sth_miktar AS Miktar " & _
                         ",STOK_HAREKETLERI.sth_tutar as Fiyat FROM dbo.STOK_HAREKETLERI LEFT OUTER JOIN dbo.STOKLAR ON dbo.STOK_HAREKETLERI.sth_stok_kod = dbo.STOKLAR.sto_kod GROUP BY STOK_HAREKETLERI.sth_vergi,STOK_HAREKETLERI.sth_tutar,STOK_HAREKETLERI.sth_tarih, STOK_HAREKETLERI.sth_tip, " & _
                         "STOK_HAREKETLERI.sth_cins, STOK_HAREKETLERI.sth_normal_iade, STOK_HAREKETLERI.sth_evraktip, STOK_HAREKETLERI.sth_evrakno_sira," & _
                         " STOK_HAREKETLERI.sth_evrakno_seri, STOK_HAREKETLERI.sth_stok_kod, STOK_HAREKETLERI.sth_miktar," & _
                         " STOK_HAREKETLERI.sth_giris_depo_no, STOK_HAREKETLERI.sth_cikis_depo_no,STOK_HAREKETLERI.sth_satirno,STOKLAR.sto_isim" & _
                         "  HAVING ( STOK_HAREKETLERI.sth_evrakno_seri = @seri) AND ( STOK_HAREKETLERI.sth_evrakno_sira = @sira) ORDER BY STOK_HAREKETLERI.sth_satirno DESC"

        Dim cmd As New Data.SqlClient.SqlCommand(ssql, baglanti)
        cmd.Parameters.Add(New SqlParameter("@seri", seri & ""))
        cmd.Parameters.Add(New SqlParameter("@sira", sira))
        Dim dr As SqlDataReader
        dr = cmd.ExecuteReader()
        Dim filename As String = path & "\fis.txt"
        Dim sw As StreamWriter = New StreamWriter(filename)
        sw.WriteLine("************** MALİ DEĞERİ YOKTUR *************")
        sw.WriteLine("")
        sw.WriteLine("")
        sw.WriteLine("")
        sw.WriteLine("Tarih : " + Format(Date.Now.Day, "00") + "-" + Format(Date.Now.Month, "00") + "-" & Date.Now.Year)
        sw.WriteLine("Saat  : " + Format(Date.Now.Hour, "00") + ":" + Format(Date.Now.Minute, "00") + ":" + Format(Date.Now.Second, "00"))
        sw.WriteLine("Fis No: " & sira)
        sw.WriteLine("")
        sw.WriteLine("")
        sw.WriteLine("BARKOD/URUN ADI................MİKTAR.....TUTAR")
        Dim isimm_bosluk As Integer
        If dr.RecordsAffected = 0 Then
        Else
            Do While dr.Read

                ' isimm_bosluk ends at 34 minus the cut name length, so a 20-character name gets
                ' 14 spaces and the quantity starts at column 35.
                For isimm_bosluk = 0 To 33 - Len(Mid(dr("isim") & "", 1, 30))
                Next



                Dim sayac6 As Integer = 0

                ' sayac6 ends at 16 minus Len of the quantity, or 0 when that limit is negative.
                ' The price after it is not padded.
                For sayac6 = 0 To 15 - Len(dr("Miktar"))
                Next

                sw.WriteLine(Mid(dr("isim") & "", 1, 30) & Space(isimm_bosluk) & dr("Miktar").ToString & Space(sayac6) & Format((dr("Fiyat")), "0.00"))

            Loop
            dr.Close()
            sw.WriteLine("------------------------------------------------")
            ' The total again comes from evrakfiyatpc, and this receipt has no customer line.
            sw.WriteLine("GENEL TOPLAM :                             " & Format(evrakfiyatpc(), "0.00"))
            sw.WriteLine("")
        End If



        sw.WriteLine("")
        sw.WriteLine("************** MALİ DEĞERİ YOKTUR **************")

        sw.WriteLine("")

        sw.WriteLine("")
        sw.WriteLine("")
        sw.WriteLine("")
        sw.WriteLine("")
        sw.WriteLine("")
        sw.WriteLine("")
        sw.WriteLine("")
        sw.Close()
        GC.Collect()

        Try 'bilgifisini yazıcıya gönder yazıyor
            Dim aStreamReader As StreamReader, aStreamwriter As StreamWriter
            Dim yazi As String
            ' Same conversion as in bilgifisiyaz: fis.txt becomes fis.prn with the six capital
            ' letters mapped, then goes to param_evrakyazici1.
            Dim filestream As FileStream = New FileStream(path & "\fis.txt", FileMode.Open)
            aStreamReader = New StreamReader(filestream)
            yazi = aStreamReader.ReadToEnd
            Dim bol() As String = yazi.Split(":")
            For i As Integer = 0 To bol.Length - 1
                yazi = Replace(yazi, "İ", "I")  'Türkçe Karakter Düzeltme İŞLEMİ
                yazi = Replace(yazi, "Ğ", "G")
                yazi = Replace(yazi, "Ü", "U")
                yazi = Replace(yazi, "Ş", "S")
                yazi = Replace(yazi, "Ç", "C")
                yazi = Replace(yazi, "Ö", "O")
                Dim fileStream1 As New FileStream(path & "\fis.prn", FileMode.Create)
                aStreamwriter = New StreamWriter(fileStream1)
                aStreamwriter.WriteLine(yazi)

                aStreamwriter.Flush()
                aStreamwriter.Close()
                aStreamwriter.Dispose()
                aStreamReader.Close()
            Next
            aStreamReader.Dispose()

            YaziciyaGonder(param_evrakyazici1, path & "\fis.prn")

        Catch ex As Exception
            mesajhata("Evrak Yazıcıya Gönderilemedi." & vbCr & ex.Message & vbCr & Err.Description)
        End Try

        GC.Collect()
    End Sub

    ''' <summary>
    ''' Prints every stock with a nonzero balance from baglantice. tip 1 selects the first heading
    ''' and any other value selects the depot-return heading.
    ''' </summary>
    Public Shared Sub depodurumguven(ByVal tip)
        ' Any runtime error jumps to hata, which shows the message and skips printing.
        On Error GoTo hata
        Dim yol As String
        Dim birim As String
        Dim kod As String
        Dim sto_sayac As Integer
        Dim isimm As String
        Dim miktar As String
        Dim ssql As String
        ' Per stock, tip 0 adds, tip 1 subtracts, and tip 2 adds when leaving depot 1 or subtracts
        ' when leaving param_cikisdepo. Rows with sth_checksum 1, and all other tips, count 0. For
        ' example, 10 in, 3 out and a 2-unit transfer from depot 1 give 9. Stocks with no
        ' movements sum to 0 and are dropped by HAVING. If param_cikisdepo is 1 the first branch
        ' wins and those transfers add. param_cikisdepo is pasted into the text, so it must form
        ' valid SQL.
        ssql = "SELECT STOKLAR.sto_isim as İsim,STOKLAR.sto_birim1_ad as Birim,STOKLAR.sto_kod as Kod," & _
                    " SUM(CASE WHEN sth_tip = 0 AND sth_checksum <> 1 THEN sth_miktar WHEN sth_tip = 1 AND sth_checksum <> 1 THEN (- 1) * sth_miktar WHEN sth_tip = 2 AND sth_checksum <> 1" & _
                    " THEN (CASE WHEN sth_cikis_depo_no = 1 AND sth_checksum <> 1 THEN sth_miktar WHEN sth_cikis_depo_no = " & param_cikisdepo & " AND sth_checksum <> 1 THEN sth_miktar*(-1) ELSE 0 END) ELSE 0 END) AS Miktar" & _
                    " FROM STOKLAR LEFT OUTER JOIN STOK_HAREKETLERI ON STOKLAR.sto_kod = STOK_HAREKETLERI.sth_stok_kod GROUP BY STOKLAR.sto_kod,STOKLAR.sto_birim1_ad,STOKLAR.sto_isim" & _
                    " having SUM(CASE WHEN sth_tip = 0 AND sth_checksum <> 1 THEN sth_miktar WHEN sth_tip = 1 AND sth_checksum <> 1 THEN (- 1) * sth_miktar WHEN sth_tip = 2 AND sth_checksum <> 1" & _
                    " THEN (CASE WHEN sth_cikis_depo_no = 1 AND sth_checksum <> 1 THEN sth_miktar WHEN sth_cikis_depo_no = " & param_cikisdepo & " AND sth_checksum <> 1 THEN sth_miktar*(-1) ELSE 0 END) ELSE 0 END)<>0"

        Dim cmd As New SqlCeCommand(ssql, baglantice)
        Dim dr As SqlCeDataReader
        dr = cmd.ExecuteReader()
        sto_sayac = 0
        yol = path & "\cikis.txt"
        Dim aStreamWriter1 As StreamWriter
        aStreamWriter1 = New StreamWriter(yol)

        ' The first line carries ESC-prefixed printer control characters, and the date is written
        ' twice starting at column 49.
        aStreamWriter1.WriteLine(ChrW(27) + "@" + ChrW(27) + "p0" + ChrW(18) + ChrW(27))
        aStreamWriter1.WriteLine("")
        aStreamWriter1.WriteLine("")
        aStreamWriter1.WriteLine("                                                " & Format((Date.Now), "dd-MM-yyyy"))
        aStreamWriter1.WriteLine("                                                " & Format((Date.Now), "dd-MM-yyyy"))
        aStreamWriter1.WriteLine("")
        If tip = 1 Then
            aStreamWriter1.WriteLine("  MUHTELIF MUSTERILERE DAGITILMAK UZERE")
        Else
            aStreamWriter1.WriteLine("  DEPO DONUS")
        End If

        ' The plate text is converted by turkcekarakterecevir before printing.
        aStreamWriter1.WriteLine("  " & turkcekarakterecevir(param_aracplaka))
        aStreamWriter1.WriteLine("")
        aStreamWriter1.WriteLine("")
        aStreamWriter1.WriteLine("KODU    URUN ADI                       MIKTAR BIRIM")
        ' On zero reported rows, the list and page padding are skipped and only the closing
        ' control line is written.
        If dr.RecordsAffected = 0 Then
            GoTo sonstok
        End If

        While dr.Read
            ' Code is cut to 6 characters and name to 30. Padding is measured on the name before
            ' turkcekarakterecevir converts it.
            kod = Mid(dr("Kod"), 1, 6)
            isimm = Mid(dr("İsim"), 1, 30)
            miktar = dr("Miktar").ToString
            birim = dr("Birim").ToString

            Dim sayac3 As Integer
            Dim sayac As Integer
            Dim sayac4 As Integer
            ' The counters end at 33 minus name length, 6 minus quantity length and 9 minus code
            ' length, or 0 when negative. For example, code "AB12" gets 5 spaces, a 30-character
            ' name 3 and quantity "12" 4, giving columns of 9, 33 and 6 before the unit.
            For sayac3 = 0 To 32 - Len(isimm)
            Next
            For sayac = 0 To 5 - Len(miktar)
            Next
            For sayac4 = 0 To 8 - Len(kod)
            Next
            aStreamWriter1.WriteLine(kod & Space(sayac4) & turkcekarakterecevir(isimm) & Space(sayac3) & miktar & Space(sayac) & turkcekarakterecevir(birim))
            ' sto_sayac counts printed rows for the page padding below.
            sto_sayac = sto_sayac + 1

        End While

        aStreamWriter1.WriteLine("")
        aStreamWriter1.WriteLine("")
        aStreamWriter1.WriteLine("")
        aStreamWriter1.WriteLine("")
        aStreamWriter1.WriteLine("")
        aStreamWriter1.WriteLine("")
        dr.Close()

        aStreamWriter1.WriteLine("")
        ' This runs only after all rows are read. Exactly 36 rows fill the page, which is closed
        ' before the end of the list.
        If sto_sayac = 36 Then
            aStreamWriter1.WriteLine("")
            aStreamWriter1.WriteLine("")
            aStreamWriter1.WriteLine("")
            aStreamWriter1.WriteLine("")
            aStreamWriter1.WriteLine("")
            aStreamWriter1.WriteLine("")
            aStreamWriter1.WriteLine("")
            ' With exactly 36 rows the control line is written here and, after the jump, once more
            ' at sonstok.
            aStreamWriter1.WriteLine(ChrW(18) + ChrW(27) + "P")
            sto_sayac = 0
            GoTo sonstok
        End If

        ' Otherwise the page is filled with 37 minus the row count blank lines, so 30 rows give 7,
        ' and more than 36 rows add none.
        For sto_sayac = sto_sayac To 36
            aStreamWriter1.WriteLine("")
        Next
' Every path except an error ends here, and the file must be closed before YaziciyaGonder reads
' it.
sonstok:
        aStreamWriter1.WriteLine("")
        aStreamWriter1.WriteLine(ChrW(18) + ChrW(27) + "P")
        aStreamWriter1.Close()

        ' The list goes to the second printer setting, unlike the receipts above.
        YaziciyaGonder(param_evrakyazici2, yol)
        mesajbilgi("Evrak Basım İşlemi Tamamlandı.")

        GC.Collect()
        Exit Sub
hata:
        mesajhata(Err.Description)
        ' Both are checked because the error can happen before the writer or the reader exists.
        If aStreamWriter1 IsNot Nothing Then aStreamWriter1.Close()
        If dr IsNot Nothing Then dr.Close()
        GC.Collect()
    End Sub



End Class
