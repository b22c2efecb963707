Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Windows.Forms

Partial Public Class Cls_Evrak
    ''' <summary>
    ''' For "URUN" and "RAF", an existing template file is only read. Its first line goes into
    ''' satir, and nothing else uses it. A missing template is created in the application folder.
    ''' Any other etiket value does nothing.
    ''' </summary>
    Public Shared Sub etiketdosyaargoxmertas(ByVal etiket)
        Dim satir As String
        If etiket = "URUN" Then
            If File.Exists(Cls_Mikro.path + "\urun.prn") Then
                Dim sr As New StreamReader(Cls_Mikro.path + "\urun.prn")
                satir = sr.ReadLine()
                sr.Close()
            Else
                Dim donguadet As Integer

                donguadet = 1
                ' Val of the input text sets the count. Cancel, an empty entry or non-numeric text
                ' gives 0, which the next line treats as a reason to stop before any file is
                ' created.
                donguadet = Val(InputBox("Basılacak Etiket Sayısı", "MITATEC GRUP", 1, 200, 200))
                If donguadet < 1 Then Exit Sub
                ' Creating the writer makes or truncates urun.prn, so the file exists after this
                ' branch even though nothing is written to it.
                Dim sw As New StreamWriter(Cls_Mikro.path + "\urun.prn")
                Dim pf As Integer
                For pf = 1 To donguadet
                Next
                sw.Close()
                sw = Nothing

            End If
        ElseIf etiket = "RAF" Then
            If File.Exists(Cls_Mikro.path + "\raf.prn") Then
                Dim sr As New StreamReader(Cls_Mikro.path + "\raf.prn")
                satir = sr.ReadLine()
                sr.Close()

            Else
                ' The RAF template carries the placeholders @STOKADI1@, @BARKOD@, @FIYAT@ and
                ' @SIRKETADI@, which etiketbas2222 replaces by name when it loads a .prn template.
                ' Each line is written exactly as given.
                Dim sw As New StreamWriter(Cls_Mikro.path + "\raf.prn")
                sw.WriteLine(Chr(2) & "KI70")
                sw.WriteLine(Chr(2) & "L")
                sw.WriteLine("D11")
                sw.WriteLine("H13")
                sw.WriteLine("151100000800010" & ControlChars.Quote & "@STOKADI1@" & ControlChars.Quote)
                sw.WriteLine("1F6204000200035" & ControlChars.Quote & "@BARKOD@" & ControlChars.Quote)

                sw.WriteLine("161200000100040" & ControlChars.Quote & "@FIYAT@ TL." & ControlChars.Quote)
                sw.WriteLine("111200000000200" & ControlChars.Quote & "K.D.V. DAHILDIR." & ControlChars.Quote)
                sw.WriteLine("111200000000015" & ControlChars.Quote & "@SIRKETADI@" & ControlChars.Quote)
                sw.WriteLine("E")
                sw.Close()
                sw = Nothing
            End If
        End If
        GC.Collect()
    End Sub
    ''' <summary>
    ''' Builds fatura.txt from the customer row for carikod and the movement lines for seri/sira,
    ''' read over the local SqlCe connection baglantice, then sends the file to param_evrakyazici1.
    ''' Any runtime error jumps to hata.
    ''' </summary>
    Public Shared Sub faturabasce(ByVal carikod, ByVal seri, ByVal sira)

        On Error GoTo hata
        Dim yazilacakdosya As String
        Dim topla, toplamkdv, toplamkdv1, toplamkdv10, toplamkdv20, genel As Double
        Dim kodsira As Integer
        Dim kodsirasu As Object

        Dim vergipntr As Integer
        ' fiyat is the unit price: tutar 25.00 over miktar 2 gives 12.50, and a zero quantity
        ' gives 0 instead of a division error. sira turns the 0-based sth_satirno into a 1-based
        ' line number.
        Dim evraksql As String = "SELECT STOK_HAREKETLERI.sth_satirno + 1 AS sira, STOKLAR.sto_birim1_ad as birim,STOKLAR.sto_isim AS isim, STOK_HAREKETLERI.sth_miktar AS miktar, COALESCE(STOK_HAREKETLERI.sth_tutar / NULLIF(STOK_HAREKETLERI.sth_miktar, 0), 0) AS fiyat, STOK_HAREKETLERI.sth_tutar AS tutar," & _
        "STOK_HAREKETLERI.sth_vergi_pntr AS vergipntr, STOK_HAREKETLERI.sth_vergi AS vergi FROM STOKLAR RIGHT OUTER JOIN STOK_HAREKETLERI ON STOKLAR.sto_kod = STOK_HAREKETLERI.sth_stok_kod GROUP BY STOKLAR.sto_isim, STOK_HAREKETLERI.sth_evrakno_sira, STOK_HAREKETLERI.sth_evrakno_seri, " & _
        "STOK_HAREKETLERI.sth_stok_kod, STOK_HAREKETLERI.sth_tutar, STOK_HAREKETLERI.sth_miktar, STOK_HAREKETLERI.sth_satirno,STOK_HAREKETLERI.sth_vergi_pntr, STOK_HAREKETLERI.sth_vergi, STOK_HAREKETLERI.sth_satirno + 1, STOK_HAREKETLERI.sth_tutar / NULLIF(STOK_HAREKETLERI.sth_miktar, 0),STOKLAR.sto_birim1_ad HAVING      " & _
        "( STOK_HAREKETLERI.sth_evrakno_seri = @seri) AND ( STOK_HAREKETLERI.sth_evrakno_sira = @sira) ORDER BY sira"


        Dim carisql As String = "SELECT cari_kod, cari_unvan1, cari_unvan2, cari_EMail, cari_vdaire_adi, cari_vdaire_no FROM CARI_HESAPLAR where cari_kod=@carikod"
        Dim cmdevrak As New SqlCeCommand(evraksql, Cls_Mikro.baglantice)
        cmdevrak.Parameters.AddWithValue("@seri", Convert.ToString(seri))
        ' CInt throws for text that is not a number, and that error lands in hata before any file
        ' is written.
        cmdevrak.Parameters.AddWithValue("@sira", CInt(sira))
        Dim evrak As SqlCeDataReader = cmdevrak.ExecuteReader

        Dim cmdcari As New SqlCeCommand(carisql, Cls_Mikro.baglantice)
        cmdcari.Parameters.AddWithValue("@carikod", Convert.ToString(carikod))
        Dim cari As SqlCeDataReader = cmdcari.ExecuteReader
        yazilacakdosya = Cls_Mikro.path & "\fatura.txt"
        kodsira = 0 : topla = 0 : toplamkdv = 0 : toplamkdv1 = 0 : toplamkdv10 = 0 : toplamkdv20 = 0
        genel = 0
        Dim sw As New StreamWriter(yazilacakdosya)
        ' For a SELECT, RecordsAffected is -1, which If treats as True. The loop is therefore
        ' reached even when no customer matches, and the header is then simply not written.
        If cari.RecordsAffected Then
            While cari.Read
                sw.WriteLine(Space(48) & Format(DateTime.Now, "dd-MM-yyyy"))
                sw.WriteLine(Space(48) & Format(DateTime.Now, "dd-MM-yyyy"))
                sw.WriteLine("")
                sw.WriteLine("")
                sw.WriteLine("")
                sw.WriteLine(cari("cari_kod"))
                ' Names longer than 30 characters are cut to 30 so they fit the preprinted field.
                If Len(cari("cari_unvan1")) > 30 Then
                    sw.WriteLine(turkcekarakterecevir(cari("cari_unvan1")).Substring(0, 30))
                Else
                    sw.WriteLine(turkcekarakterecevir(cari("cari_unvan1")))
                End If

                If Len(cari("cari_unvan2")) > 30 Then
                    sw.WriteLine(turkcekarakterecevir(cari("cari_unvan2")).Substring(0, 30))
                Else
                    sw.WriteLine(turkcekarakterecevir(cari("cari_unvan2")))
                End If

                ' The e-mail spans two 30-character lines, and anything past 60 characters is
                ' dropped. A short address gets a filler second line so the block stays two lines
                ' tall.
                If Len(cari("cari_EMail")) > 60 Then
                    sw.WriteLine(turkcekarakterecevir(cari("cari_EMail")).Substring(0, 30))
                    sw.WriteLine(turkcekarakterecevir(cari("cari_EMail")).Substring(30, 30))
                Else
                    If Len(cari("cari_EMail")) > 30 Then
                        sw.WriteLine(turkcekarakterecevir(cari("cari_EMail")).Substring(0, 30))
                        sw.WriteLine(turkcekarakterecevir(cari("cari_EMail")).Substring(30, Len(cari("cari_EMail")) - 30))
                    Else
                        sw.WriteLine(turkcekarakterecevir(cari("cari_EMail")))
                        sw.WriteLine("    ")
                    End If
                End If
                sw.WriteLine("      ")
                sw.WriteLine("      ")
                sw.WriteLine("      ")
                sw.WriteLine("      ")
                sw.WriteLine(Space(10) & turkcekarakterecevir(cari("cari_vdaire_adi")) & "-" & cari("cari_vdaire_no"))

                sw.WriteLine("")
                sw.WriteLine("")

            End While
        End If
        cari.Close()

        If evrak.RecordsAffected Then
            While evrak.Read
                Dim pf1, pf2, pf3, pf4, pf5 As Integer
                ' Each empty loop is used only for its exit value. The counter ends at the width
                ' minus the text length plus one, or at 0 when the text is wider than the field. A
                ' 10-character name gives pf1 = 21 spaces of padding.
                For pf1 = 0 To 30 - Len(turkcekarakterecevir(Mid(evrak("isim") & "", 1, 40)))
                Next
                For pf2 = 0 To 5 - Len(Format(evrak("miktar"), "0"))
                Next
                For pf3 = 0 To 4 - Len(evrak("birim") & "")
                Next
                For pf4 = 0 To 5 - Len(Format(evrak("fiyat"), "0.00"))
                Next
                For pf5 = 0 To 5 - Len(Format(evrak("vergi"), "0"))
                Next

                kodsira = kodsira + 1
                topla = topla + evrak("tutar")
                ' Pointers 0 and 1 add to toplamkdv and print rate 0. Pointer 2 prints 1, 3 prints
                ' 10 and 4 prints 20. Any other pointer adds to no total and repeats the rate from
                ' the previous line.
                If evrak("vergipntr") = 0 Then
                    toplamkdv = toplamkdv + evrak("vergi")
                    vergipntr = 0
                Else
                    If evrak("vergipntr") = 1 Then
                        toplamkdv = toplamkdv + evrak("vergi")
                        vergipntr = 0
                    Else
                        If evrak("vergipntr") = 2 Then
                            toplamkdv1 = toplamkdv1 + evrak("vergi")
                            vergipntr = 1
                        Else
                            If evrak("vergipntr") = 3 Then
                                toplamkdv10 = toplamkdv10 + evrak("vergi")
                                vergipntr = 10
                            Else
                                If evrak("vergipntr") = 4 Then
                                    toplamkdv20 = toplamkdv20 + evrak("vergi")
                                    vergipntr = 20
                                End If
                            End If
                        End If
                    End If
                End If

                ' Mid keeps at most two characters of the printed rate, so 20 prints as "20".
                sw.WriteLine("" & turkcekarakterecevir(Mid(evrak("isim") & "", 1, 40)) & Space(pf1) & Format(evrak("miktar"), "0") & Space(pf2) & _
                turkcekarakterecevir(Mid(evrak("birim") & "", 1, 4)) & Space(pf3) & Format(evrak("fiyat"), "0.00") & Space(pf4) & _
                Mid(vergipntr, 1, 2) & Space(pf5) & Format(evrak("tutar"), "0.00"))
            End While

            ' toplamkdv is included in the grand total but has no printed line of its own. A
            ' subtotal of 100.00 with 10.00 at 10% and 20.00 at 20% gives 130.00.
            genel = topla + toplamkdv + toplamkdv1 + toplamkdv10 + toplamkdv20

            sw.WriteLine("")
            sw.WriteLine("")
            sw.WriteLine("                                      ARA TOPLAM    :" & Format(topla, "0.00"))
            sw.WriteLine("                                      KDV  %1       :" & Format(toplamkdv1, "0.00"))
            sw.WriteLine("                                      KDV  %10      :" & Format(toplamkdv10, "0.00"))
            sw.WriteLine("                                      KDV  %20      :" & Format(toplamkdv20, "0.00"))
            sw.WriteLine("                                      GENEL TOPLAM  :" & Format(genel, "0.00"))
            sw.WriteLine("")
            sw.WriteLine("")
            sw.WriteLine("            " & turkcekarakterecevir(yaziyacevir(Convert.ToString(genel))))

            evrak.Close()
            sw.WriteLine("")
            ' A page holds 36 item lines. A full page gets four blank lines and resets the
            ' counter.
            If kodsira = 36 Then
                sw.WriteLine("")
                sw.WriteLine("")
                sw.WriteLine("")
                sw.WriteLine("")
                kodsira = 0
            Else
                ' Shorter pages are filled from kodsira to 36 inclusive, so 10 lines add 27 blanks
                ' and the footer keeps its position.
                For kodsirasu = kodsira To 36
                    sw.WriteLine("")
                Next
            End If

        End If

        ' The amount in words is printed again in this footer, without the Turkish character
        ' conversion used in the body.
        sw.WriteLine("")
        sw.WriteLine(" " & yaziyacevir(Convert.ToString(genel)))
        sw.WriteLine("")
        sw.WriteLine("")
        sw.WriteLine("")
        sw.WriteLine("")
        sw.WriteLine(Chr(18) + Chr(27) + Chr(80))
        ' Closing flushes fatura.txt, so the printer receives the complete file.
        sw.Close()
        YaziciyaGonder(Cls_Mikro.param_evrakyazici1, yazilacakdosya)
        Cls_Mikro.mesajbilgi("Evrak Basım İşlemi Tamamlandı.")

        GC.Collect()
        Exit Sub
' The error path closes whichever of the writer and readers were already created. A failure before
' the writer exists leaves sw as Nothing, and the IsNot checks skip it.
hata:
        Cls_Mikro.mesajhata(Err.Description)
        If sw IsNot Nothing Then sw.Close()
        If cari IsNot Nothing Then cari.Close()
        If evrak IsNot Nothing Then evrak.Close()
        GC.Collect()
    End Sub

End Class
