' Builds a fixed-width text document for one customer and sends it to a printer. faturabaspc reads
' the customer's header fields and the document's item lines over the shared connection
' Cls_Mikro.baglanti. It lays them out in fatura.txt under Cls_Mikro.path, then passes that file
' to YaziciyaGonder with the printer in Cls_Mikro.param_evrakyazici1. Item lines feed running
' totals for the subtotal, each tax rate and the grand total, which print below the items, and
' blank lines pad the item area so the footer lands in a fixed place. Any runtime error jumps to
' the handler at the end, which reports it through Cls_Mikro.mesajhata and closes whatever was
' opened.
Imports System.Data.SqlClient
Partial Public Class Cls_Evrak

    ''' <summary>
    ''' carikod picks the customer header, and seri and sira pick the item lines. All three are
    ''' untyped, so they arrive as Object and are converted or passed as they are when bound as
    ''' parameters.
    ''' </summary>
    Shared Sub faturabaspc(ByVal carikod, ByVal seri, ByVal sira)

        ' Any failure below, such as a failed query or file write, jumps to hata and skips the
        ' printing step.
        On Error GoTo hata

        Dim yazilacakdosya As String
        Dim dosya As System.IO.StreamWriter
        Dim _faturaGT, _FaturaAT, _faturakdv10, _faturakdv0, _faturakdv20, _faturakdv1 As Double
        Dim satirsayisi, faturakdv As Integer
        Dim SQLstring1 As String
        Dim sqlstring2 As String
        Dim x As Object
        ' The RIGHT OUTER JOIN keeps movement lines whose stock code has no STOKLAR row, and their
        ' name and unit come back null. fiyat is the unit price: tutar 25.00 over miktar 2 gives
        ' 12.50, and 0 for a line with no quantity. sira is the 1-based line number.
        SQLstring1 = "SELECT STOK_HAREKETLERI.sth_satirno + 1 AS sira, " + _
                      "STOKLAR.sto_birim1_ad as birim,STOKLAR.sto_isim AS isim, " + _
                      "STOK_HAREKETLERI.sth_miktar AS miktar, " + _
                    "COALESCE(STOK_HAREKETLERI.sth_tutar / NULLIF(STOK_HAREKETLERI.sth_miktar, 0), 0) AS fiyat, " + _
                    "STOK_HAREKETLERI.sth_tutar AS tutar,STOK_HAREKETLERI.sth_vergi_pntr AS vergipntr, " + _
                    "STOK_HAREKETLERI.sth_vergi AS vergi " + _
                    "FROM STOKLAR RIGHT OUTER JOIN STOK_HAREKETLERI ON " + _
                    "STOKLAR.sto_kod = STOK_HAREKETLERI.sth_stok_kod " + _
"GROUP BY STOKLAR.sto_isim, STOK_HAREKETLERI.sth_evrakno_sira, " + _
 "STOK_HAREKETLERI.sth_evrakno_seri, STOK_HAREKETLERI.sth_stok_kod, " + _
"STOK_HAREKETLERI.sth_tutar, STOK_HAREKETLERI.sth_miktar, " + _
 "STOK_HAREKETLERI.sth_satirno,STOK_HAREKETLERI.sth_vergi_pntr, " + _
 "STOK_HAREKETLERI.sth_vergi, STOK_HAREKETLERI.sth_satirno + 1, " + _
 "STOK_HAREKETLERI.sth_tutar / NULLIF(STOK_HAREKETLERI.sth_miktar, 0),STOKLAR.sto_birim1_ad " + _
"HAVING      ( STOK_HAREKETLERI.sth_evrakno_seri = @seri) AND " + _
  "( STOK_HAREKETLERI.sth_evrakno_sira = @sira) ORDER BY sira"
        ' Reads the header fields for the one account code given, bound as a string parameter.
        sqlstring2 = "SELECT cari_kod, cari_unvan1, cari_unvan2, " + _
        "cari_EMail, cari_vdaire_adi, cari_vdaire_no FROM CARI_HESAPLAR where cari_kod=@carikod"
        Dim SQLkomut As New SqlCommand(SQLstring1, Cls_Mikro.baglanti)
        SQLkomut.Parameters.AddWithValue("@seri", System.Convert.ToString(seri))
        ' A Nothing sira is bound as DBNull, and an equality test against NULL is never true in
        ' SQL, so no item lines come back.
        SQLkomut.Parameters.AddWithValue("@sira", If(sira, CObj(DBNull.Value)))
        Dim okuyucu As SqlDataReader = SQLkomut.ExecuteReader

        Dim SQLkomut1 As New SqlCommand(sqlstring2, Cls_Mikro.baglanti)
        SQLkomut1.Parameters.AddWithValue("@carikod", System.Convert.ToString(carikod))
        Dim okuyucu1 As SqlDataReader = SQLkomut1.ExecuteReader
        yazilacakdosya = Cls_Mikro.path & "\fatura.txt"
        satirsayisi = 0

        _FaturaAT = 0
        _faturakdv0 = 0
        _faturakdv1 = 0
        _faturakdv10 = 0
        _faturakdv20 = 0
        _faturaGT = 0
        ' The StreamWriter(path) constructor overwrites an existing fatura.txt, so each call
        ' replaces the previous print file.
        dosya = New System.IO.StreamWriter(yazilacakdosya)
        If okuyucu1.RecordsAffected = 0 Then GoTo cariyok
        ' One header block is written for each returned customer row.
        Do While okuyucu1.Read
            dosya.WriteLine("                                                " & _
            (Format(Date.Now, ("dd-MM-yyyy"))))
            dosya.WriteLine("                                                " & _
            (Format(Date.Now, ("dd-MM-yyyy"))))
            dosya.WriteLine("")
            dosya.WriteLine("")
            dosya.WriteLine("")
            dosya.WriteLine((okuyucu1("cari_kod")))

            ' Both title lines are cut to 30 characters. Len is measured on the raw field, and the
            ' cut is applied to the turkcekarakterecevir result.
            If (Len(okuyucu1("cari_unvan1"))) > 30 Then
                dosya.WriteLine((turkcekarakterecevir(okuyucu1("cari_unvan1")).Substring(0, 30)))
            Else
                dosya.WriteLine((turkcekarakterecevir(okuyucu1("cari_unvan1"))))
            End If
            If (Len(okuyucu1("cari_unvan2"))) > 30 Then
                dosya.WriteLine((turkcekarakterecevir(okuyucu1("cari_unvan2")).Substring(0, 30)))
            Else
                dosya.WriteLine((turkcekarakterecevir(okuyucu1("cari_unvan2"))))
            End If


            ' The e-mail always takes two lines of up to 30 characters. A 45-character address
            ' prints as 30 then 15, a 70-character one as 30 then 30 with the last 10 dropped, and
            ' one of 30 or fewer is followed by a filler line.
            If (Len(okuyucu1("cari_EMail"))) > 60 Then
                dosya.WriteLine((turkcekarakterecevir(okuyucu1("cari_EMail")).Substring(0, 30)))
                dosya.WriteLine((turkcekarakterecevir(okuyucu1("cari_EMail")).Substring(30, 30)))
            Else
                If (Len(okuyucu1("cari_EMail"))) > 30 Then
                    dosya.WriteLine((turkcekarakterecevir(okuyucu1("cari_EMail")).Substring(0, 30)))
                    dosya.WriteLine((turkcekarakterecevir(okuyucu1("cari_EMail")).Substring(30, Len(okuyucu1("cari_EMail")) - 30)))

                Else
                    dosya.WriteLine((turkcekarakterecevir(okuyucu1("cari_EMail"))))
                    dosya.WriteLine("    ")
                End If

            End If

            dosya.WriteLine("      ")
            dosya.WriteLine("      ")
            dosya.WriteLine("      ")

            dosya.WriteLine("      ")

            ' Joins the tax office name and number with a hyphen on one indented line.
            dosya.WriteLine("          " + turkcekarakterecevir(okuyucu1("cari_vdaire_adi")) + "-" & okuyucu1("cari_vdaire_no"))
            dosya.WriteLine("")
            dosya.WriteLine("")

        Loop
cariyok:
        okuyucu1.Close()

        If okuyucu.RecordsAffected = 0 Then GoTo yazi

        Do While okuyucu.Read


            Dim j, m, n, kdv, kdv1 As Integer

            ' Each empty For loop exists only for its final counter, which becomes a Space count.
            ' The counter ends one past its limit, so j = 31 - name length: a 20-character name
            ' gives 11 spaces and fills 31 columns. If the text already exceeds the limit, the
            ' loop never runs and the counter stays 0.
            For j = 0 To 30 - Len(turkcekarakterecevir(Mid(okuyucu("isim") & "", 1, 40)))

            Next

            ' The same scheme pads the quantity to 6 columns, the unit to 5 and the unit price to
            ' 6.
            For m = 0 To 5 - Len(Format(okuyucu("miktar"), ("0")))

            Next

            For n = 0 To 4 - Len(okuyucu("birim") & "")

            Next
            For kdv1 = 0 To 5 - Len(Format(okuyucu("fiyat"), ("0.00")))

            Next
            ' kdv counts the digits of the tax amount, and its spaces follow the printed rate.
            For kdv = 0 To 5 - Len(Format(okuyucu("vergi"), ("0")))

            Next


            ' satirsayisi counts item lines for the page-fill step after the totals.
            satirsayisi = satirsayisi + 1
            ' The subtotal sums line amounts only; each line's tax goes into the rate total chosen
            ' below.
            _FaturaAT = _FaturaAT + okuyucu("tutar")

            ' Pointers 0 and 1 both add to _faturakdv0 and print rate 0. Pointer 2 prints 1, 3
            ' prints 10 and 4 prints 20. Any other pointer adds its tax to no total and keeps the
            ' rate printed on the previous line.
            If okuyucu("vergipntr") = 0 Then

                _faturakdv0 = _faturakdv0 + okuyucu("vergi")
                faturakdv = 0

            ElseIf okuyucu("vergipntr") = 1 Then

                _faturakdv0 = _faturakdv0 + okuyucu("vergi")
                faturakdv = 0

            ElseIf okuyucu("vergipntr") = 2 Then

                _faturakdv1 = _faturakdv1 + okuyucu("vergi")
                faturakdv = 1
            ElseIf okuyucu("vergipntr") = 3 Then

                _faturakdv10 = _faturakdv10 + okuyucu("vergi")
                faturakdv = 10

            ElseIf okuyucu("vergipntr") = 4 Then

                _faturakdv20 = _faturakdv20 + okuyucu("vergi")
                faturakdv = 20

            End If

            ' Appending "" turns a null name or unit from the outer join into an empty string
            ' before Mid cuts the name to 40 and the unit to 4 characters. Mid(faturakdv, 1, 2)
            ' prints the rate as 0, 1, 10 or 20.
            dosya.WriteLine("" + turkcekarakterecevir(Mid(okuyucu("isim") & "", 1, 40)) + Space((j)) + Format(okuyucu("miktar"), ("0")) + Space(m) _
              + turkcekarakterecevir(Mid(okuyucu("birim") & "", 1, 4)) + Space(n) + Format(okuyucu("fiyat"), ("0.00")) + Space(kdv1) _
              + Mid(faturakdv, 1, 2) + Space(kdv) + Format(okuyucu("tutar"), ("0.00")))


        Loop

        ' A subtotal of 100.00 with 10.00 and 20.00 VAT gives 130.00. The _faturakdv0 total is
        ' included here although no line prints it.
        _faturaGT = _FaturaAT + _faturakdv0 + _faturakdv1 + _faturakdv10 + _faturakdv20
        dosya.WriteLine("")
        dosya.WriteLine("")
        dosya.WriteLine("                                      ARA TOPLAM    :" + Format(_FaturaAT, ("0.00")))
        dosya.WriteLine("                                      KDV  %1       :" + Format(_faturakdv1, ("0.00")))
        dosya.WriteLine("                                      KDV  %10      :" + Format(_faturakdv10, ("0.00")))
        dosya.WriteLine("                                      KDV  %20      :" + Format(_faturakdv20, ("0.00")))
        dosya.WriteLine("                                      GENEL TOPLAM  :" + Format(_faturaGT, ("0.00")))
        dosya.WriteLine("")
        dosya.WriteLine("")
        ' The grand total is passed to yaziyacevir as text here and again in the footer at yazi,
        ' where it skips turkcekarakterecevir.
        dosya.WriteLine("            " + turkcekarakterecevir(yaziyacevir(System.Convert.ToString(_faturaGT))))
        okuyucu.Close()
        dosya.WriteLine("")

        ' A page holds 36 item lines. A full page gets four blank lines and then the footer.
        ' Otherwise blank lines are written for satirsayisi to 36 inclusive (10 lines give 27
        ' blanks), so the footer stays in place.
        If satirsayisi = 36 Then
            dosya.WriteLine("")
            dosya.WriteLine("")
            dosya.WriteLine("")
            dosya.WriteLine("")
            satirsayisi = 0
            GoTo yazi

        Else
            For x = satirsayisi To 36
                dosya.WriteLine("")
            Next
        End If
' yazi is also reached from the item check and from a full page, so the footer is written on every
' path that does not fail.
yazi:
        dosya.WriteLine("")
        dosya.WriteLine(" " & yaziyacevir(System.Convert.ToString(_faturaGT)))
        dosya.WriteLine("")
        dosya.WriteLine("")
        dosya.WriteLine("")
        dosya.WriteLine("")

        ' Control characters for the printer end the file's content.
        dosya.WriteLine("" & ChrW(18) & ChrW(27) & "P")

        ' Closing before YaziciyaGonder flushes the writer, so the printer gets the complete file.
        dosya.Close()

        YaziciyaGonder(Cls_Mikro.param_evrakyazici1, yazilacakdosya)

        Cls_Mikro.mesajbilgi("Evrak Basım İşlemi Tamamlandı.")
        GC.Collect()
        Exit Sub
' The message is shown first. Then the writer and both readers are closed if they were created,
' and any still Nothing is skipped.
hata:
        Cls_Mikro.mesajhata(Err.Description)
        If dosya IsNot Nothing Then dosya.Close()
        If okuyucu1 IsNot Nothing Then okuyucu1.Close()
        If okuyucu IsNot Nothing Then okuyucu.Close()
        GC.Collect()

    End Sub

End Class
