' Builds a depot transfer slip for one stock document, prints it, and turns money amounts into
' uppercase Turkish words without Turkish letters. sevk reads the document's series and sequence
' from Frm_Menum, writes the slip to sevk.txt, and copies it to sevk.prn with six uppercase
' Turkish letters mapped to ASCII. It then sends the .prn copy to one of two printers named in
' Cls_Mikro. yaziyacevir splits an amount into lira and kuruş and passes each part to tlcevir,
' which calls itself for millions. raportoplami totals account movements of one type, reading the
' server or the local CE database according to Cls_Mikro.param_calismamodu.
Option Explicit On
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.IO
Partial Public Class Cls_Evrak

    ''' <summary>
    ''' Each run overwrites both sevk.txt and sevk.prn under Cls_Mikro.path, so only the latest slip
    ''' stays on disk.
    ''' </summary>
    Public Shared Sub sevk(ByVal sube As Object)

        Dim ekle As System.IO.FileStream
        Dim Dosyaoku As SqlDataReader

        ' The LEFT OUTER JOIN keeps movement lines even when their stock code has no STOKLAR row;
        ' such a line prints with no name or code. Lines are numbered from 1 and sorted by that
        ' number.
        Dim sqlString1 As String = "SELECT STOKLAR.sto_kod AS kod, STOKLAR.sto_isim AS isim, STOK_HAREKETLERI.sth_miktar AS miktar, STOKLAR.sto_birim1_ad AS birim, " _
                                    + " STOK_HAREKETLERI.sth_satirno+1 as sira, STOK_HAREKETLERI.sth_evrakno_sira, STOK_HAREKETLERI.sth_evrakno_seri,  " _
                                    + " STOK_HAREKETLERI.sth_tutar FROM STOK_HAREKETLERI LEFT OUTER JOIN " _
                                    + " STOKLAR ON STOK_HAREKETLERI.sth_stok_kod = STOKLAR.sto_kod " _
                                    + " where (STOK_HAREKETLERI.sth_evrakno_seri = @seri) AND (STOK_HAREKETLERI.sth_evrakno_sira = @sira)" _
                                    + " ORDER BY sira"

        ' The document is chosen by the series in TextBox1 and the sequence in TextBox2, which are
        ' passed as text parameters.
        Dim SqlCm As New SqlCommand(sqlString1, Cls_Mikro.baglanti)
        SqlCm.Parameters.AddWithValue("@seri", Frm_Menum.TextBox1.Text)
        SqlCm.Parameters.AddWithValue("@sira", Frm_Menum.TextBox2.Text)
        Dosyaoku = SqlCm.ExecuteReader()
        Dim yaz As New StreamWriter(Cls_Mikro.path + "\sevk.txt")
        Dim i, k As Integer
        yaz.WriteLine("------------------------------------------------")
        yaz.WriteLine("------------------------------------------------")
        yaz.WriteLine("               DEPO SEVK FİŞİ")
        yaz.WriteLine("------------------------------------------------")
        yaz.WriteLine("------------------------------------------------")
        ' The date printed is today's date, not a date read from the document; the source depot
        ' comes from settings and the target depot from ComboBox1.
        yaz.WriteLine("EVRAK TARIHI....:" & Now.Date)
        yaz.WriteLine("KAYNAK DEPO.....:" & Cls_Mikro.param_cikisdepo)
        yaz.WriteLine("HEDEF DEPO......:" & Frm_Menum.ComboBox1.Text)
        yaz.WriteLine("BARKOD/URUN ADI...........................MIKTAR")

        ' For a SELECT, RecordsAffected is -1, which VB reads as True, so the read loop runs
        ' whenever the reader opens.
        If Dosyaoku.RecordsAffected Then
            Do While Dosyaoku.Read

                ' The empty loop leaves i at k+1, so the name gets 41 minus its length in spaces.
                ' A 10-character name gives k=30 and i=31, putting the quantity at column 42. A
                ' name longer than 40 characters leaves i at 0, so the quantity follows it
                ' directly.
                k = 40 - Len(Dosyaoku.Item("isim") & "")
                For i = 0 To k

                Next i

                yaz.WriteLine(Dosyaoku.Item("isim") & Space(i) & Dosyaoku.Item("miktar").ToString)
                ' The code is cut to its first 35 characters and printed on its own line under the
                ' name.
                yaz.WriteLine(Mid(Dosyaoku.Item("kod") & "", 1, 35))
                yaz.WriteLine("------------------------------------------------")

            Loop
        End If
        Dosyaoku.Close()
        yaz.WriteLine("")
        yaz.WriteLine("------------------------------------------------")
        yaz.WriteLine("------------------------------------------------")
        yaz.WriteLine("  TESLIM EDEN                      TESLIM ALAN")
        yaz.WriteLine("------------------------------------------------")
        yaz.WriteLine("")
        yaz.WriteLine("")
        yaz.WriteLine("")
        yaz.WriteLine("")
        yaz.WriteLine("")
        yaz.WriteLine("")
        yaz.WriteLine("")
        yaz.WriteLine("")
        yaz.WriteLine("")
        yaz.WriteLine("")
        yaz.WriteLine("")
        yaz.WriteLine("")
        yaz.WriteLine("")
        yaz.WriteLine("")

        ' The writer must be closed before the same file is reopened, or its buffered lines would
        ' be missing from the copy.
        yaz.Close()
        GC.Collect()
        Dim File As New FileStream(Cls_Mikro.path + "\sevk.txt", FileMode.Open)
        Dim Read As New StreamReader(File)
        Dim yaz_ As String = Read.ReadToEnd

        ' Only these six uppercase letters are mapped, so the header's "FİŞİ" prints as "FISI",
        ' while lowercase Turkish letters pass through unchanged.
        yaz_ = Replace(yaz_, "İ", "I")
        yaz_ = Replace(yaz_, "Ğ", "G")
        yaz_ = Replace(yaz_, "Ü", "U")
        yaz_ = Replace(yaz_, "Ş", "S")
        yaz_ = Replace(yaz_, "Ç", "C")
        yaz_ = Replace(yaz_, "Ö", "O")

        ekle = New FileStream(Cls_Mikro.path + "\sevk.prn", FileMode.Create)
        Dim yaz1 As StreamWriter

        yaz1 = New StreamWriter(ekle)
        yaz1.Write(yaz_)
        yaz1.Flush()
        yaz1.Close()
        Read.Close()

        ' The match is exact after trimming. Any other setting still writes sevk.prn but prints
        ' nothing.
        If Trim(Cls_Mikro.param_evrakciktisi) = "HEDEF" Then
            YaziciyaGonder(Cls_Mikro.subeyazici, Cls_Mikro.path + "\sevk.prn")
        ElseIf Trim(Cls_Mikro.param_evrakciktisi) = "KAYNAK" Then
            YaziciyaGonder(Cls_Mikro.param_evrakyazici1, Cls_Mikro.path + "\sevk.prn")
        End If
        Read = Nothing
        yaz1 = Nothing
        GC.Collect()
    End Sub


    ''' <summary>
    ''' The result is the sum as text, or "0" when no row matches. SUM then returns NULL, which the
    ''' online branch skips. In the CE branch, assigning NULL to the String throws and the Catch
    ''' sets 0.
    ''' </summary>
    Public Shared Function raportoplami(ByVal tip As Object)
        Dim tutar_ As String = "0"
        If Cls_Mikro.param_calismamodu = "ONLINE" Then
            Dim SqlComm As New SqlCommand("SELECT SUM(cha_meblag) as tutar" _
                                          + " FROM CARI_HESAP_HAREKETLERI where cha_tip=@tip and cha_CheckSum=0", Cls_Mikro.baglanti)
            SqlComm.Parameters.AddWithValue("@tip", tip)
            Dim Reader As SqlDataReader = SqlComm.ExecuteReader()

            If Reader.RecordsAffected Then

                Do While Reader.Read
                    If Not IsDBNull(Reader.Item("tutar")) Then
                        tutar_ = Reader.Item("tutar")
                    End If


                Loop
            End If
            Reader.Close()
        Else


            Dim SqlComm As New SqlCeCommand("SELECT SUM(cha_meblag) as tutar " _
                                            + " FROM CARI_HESAP_HAREKETLERI where cha_tip=@tip and cha_CheckSum=0", Cls_Mikro.baglantice)
            SqlComm.Parameters.AddWithValue("@tip", tip)
            Dim Reader As SqlCeDataReader = SqlComm.ExecuteReader()

            If Reader.RecordsAffected Then
                Do While Reader.Read
                    Try
                        tutar_ = Reader.Item("tutar")
                    Catch ex As Exception
                        tutar_ = 0
                    End Try

                Loop
            End If
            Reader.Close()
        End If
        Return (tutar_)
    End Function

    ''' <summary>
    ''' Applies the same six-letter mapping that sevk uses for the slip.
    ''' </summary>
    Public Shared Function turkcekarakterecevir(ByVal kod) As String
        Dim ver_ As String

        ver_ = kod
        ver_ = Replace(ver_, "İ", "I")
        ver_ = Replace(ver_, "Ğ", "G")
        ver_ = Replace(ver_, "Ü", "U")
        ver_ = Replace(ver_, "Ş", "S")
        ver_ = Replace(ver_, "Ç", "C")
        ver_ = Replace(ver_, "Ö", "O")
        Return (ver_)

    End Function
    ''' <summary>
    ''' Expects at most one decimal separator, either dot or comma. An empty value is read as zero.
    ''' </summary>
    Public Shared Function yaziyacevir(ByVal gelen)
        If gelen = "" Then
            gelen = "0,00"
        End If
        gelen = Replace(gelen, ".", ",")
        Dim a_, b_, c_ As String
        a_ = ""
        b_ = ""
        c_ = ""

        Dim i As Integer = 0
        i = InStr(gelen, ",")
        If i <> 0 Then
            c_ = Left(gelen, i - 1)
        Else
            c_ = gelen


        End If

        If i Then
            ' Only two decimals are kept, so "3,456" gives kuruş "45".
            b_ = Mid(gelen, i + 1, 2)
        Else
            b_ = 0
        End If
        ' A single decimal is read as tenths: "12,5" gives "50". With no separator, b_ becomes "0"
        ' and then "00".
        If Len(b_) < 2 Then
            b_ = b_ + "0"
        End If


        ' "12.5" gives "YALNIZ  ON IKI TL, ELLI  KURUSTUR.", with extra spaces where the removed
        ' zeros stood.
        a_ = "YALNIZ " & tlcevir(c_) & " TL," & tlcevir(b_) & " KURUSTUR."

        Return (a_)
    End Function
    ''' <summary>
    ''' Reads a string of decimal digits as Turkish number words, each word led by a space. Zero
    ''' gives a single space, and any non-digit makes a CType call throw.
    ''' </summary>
    Public Shared Function tlcevir(ByVal tl)

        Dim basamakbir(10), basamakon(13), basamak(13) As String

        Dim sf As String = " # SIFIR TL, "
        Dim j As Integer
        basamakbir(0) = " SIFIR"
        basamakbir(1) = " BIR"
        basamakbir(2) = " IKI"
        basamakbir(3) = " UC"
        basamakbir(4) = " DORT"
        basamakbir(5) = " BES"
        basamakbir(6) = " ALTI"
        basamakbir(7) = " YEDI"
        basamakbir(8) = " SEKIZ"
        basamakbir(9) = " DOKUZ"
        basamakon(1) = " ON"
        basamakon(2) = " YIRMI"
        basamakon(3) = " OTUZ"
        basamakon(4) = " KIRK"
        basamakon(5) = " ELLI"
        basamakon(6) = " ALTMIS"
        basamakon(7) = " YETMIS"
        basamakon(8) = " SEKSEN"
        basamakon(9) = " DOKSAN"

        ' basamak(j) holds the j-th digit from the left. Its upper bound is 13, so input of more
        ' than 13 digits overflows it.
        For j = Len(tl) To 1 Step -1
            basamak(j) = Mid(tl, j, 1)
        Next

        If Len(tl) > 1 Then
            If Len(tl) > 2 Then
                If Len(tl) > 3 Then

                    If Len(tl) > 4 Then
                        If Len(tl) > 5 Then
                            ' CLng drops the leading zeros of the last six digits: "1000005" gives
                            ' " BIR MILYON BES".
                            If Len(tl) > 6 Then
                                ' The millions, then the last six digits read on their own.
                                sf = tlcevir(Left(tl, Len(tl) - 6)) & " MILYON" & tlcevir(CStr(CLng(Right(tl, 6))))


                            Else

                                sf = basamakbir(CType(basamak(Len(tl) - 5), Integer)) + " YUZ" + basamakon(CType(basamak(Len(tl) - 4), Integer)) + _
                                 basamakbir(CType(basamak(Len(tl) - 3), Integer)) + " BIN" + _
                                 basamakbir(CType(basamak(Len(tl) - 2), Integer)) + " YUZ" + _
                                 basamakon(CType(basamak(5), Integer)) + _
                                 basamakbir(CType(basamak(6), Integer))
                                ' Keeping " BIN" here stops the final "SIFIR BIN" removal from
                                ' dropping it. For 120000 the result is " YUZ YIRMI  BIN  ", not "
                                ' YUZ YIRMI  ".
                                sf = Replace(sf, "SIFIR BIN", " BIN")

                            End If
                        Else

                            sf = basamakon(CType(basamak(Len(tl) - 4), Integer)) + _
                             basamakbir(CType(basamak(Len(tl) - 3), Integer)) + " BIN" + _
                             basamakbir(CType(basamak(Len(tl) - 2), Integer)) + " YUZ" + _
                             basamakon(CType(basamak(4), Integer)) + _
                             basamakbir(CType(basamak(5), Integer))
                            sf = Replace(sf, "SIFIR BIN", " BIN")
                        End If
                    Else

                        sf = basamakbir(CType(basamak(Len(tl) - 3), Integer)) + " BIN" + _
                         basamakbir(CType(basamak(Len(tl) - 2), Integer)) + " YUZ" + _
                         basamakon(CType(basamak(3), Integer)) + _
                         basamakbir(CType(basamak(4), Integer))
                        ' A thousands digit of 1 is read as "BIN", so 1234 gives " BIN IKI YUZ ...".
                        sf = Replace(sf, "BIR BIN", "BIN")

                    End If


                Else

                    sf = basamakbir(CType(basamak(Len(tl) - 2), Integer)) + " YUZ" + _
                     basamakon(CType(basamak(2), Integer)) + _
                     basamakbir(CType(basamak(3), Integer))

                End If
            Else

                ' basamakon(0) is never set, so a zero tens digit adds Nothing, which string
                ' concatenation treats as empty.
                sf = basamakon(CType(basamak(1), Integer)) + _
                 basamakbir(CType(basamak(2), Integer))

            End If
        Else

            sf = basamakbir(CType(basamak(1), Integer))
        End If


        ' These are cleanups shared by every length. For "105", " BIR YUZ BES" becomes " YUZ BES";
        ' a remaining " SIFIR" becomes a space, so zero is never spoken.
        sf = Replace(sf, "SIFIR BIN", "")
        sf = Replace(sf, "SIFIR YUZ", "")
        sf = Replace(sf, "BIR YUZ", "YUZ")
        sf = Replace(sf, " SIFIR", " ")

        GC.Collect()
        Return (sf)

    End Function


End Class
