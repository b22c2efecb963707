' Builds one price label for the current product and delivers it either to a label service or to a
' printer. etiketbas takes most of its data from values held outside the method rather than from
' its arguments: the entered stock code and sale price, the product and short names, the label
' type, the printer target, the company name and the base path. Those values must be set before
' the call. For printer types it loads a .prn template from path and fills its @...@ placeholders
' in the way that type expects. It then writes the result to etikt.txt under path and either
' copies that file to a network share or hands it to YaziciyaGonder.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.data.SqlServerCe
Imports System.IO
Imports System.IO.StreamReader
Imports System
Imports System.Text

Partial Public Class Cls_Evrak

#Region "ETİKET BAS"
    ''' <summary>
    ''' Fills a printer template with the product's name, price, barcode, date, origin and unit
    ''' price and sends it to the label printer; the PRITEVIK type posts JSON to the label service
    ''' instead.
    ''' </summary>
    Public Shared Sub etiketbas(ByVal etiket, ByVal etiketmiktari, ByVal etiketstokadi, ByVal mensei, ByVal birimfiyati)

        ' Holds the template text while each placeholder is replaced in turn.
        Dim dsyn As String
        dsyn = ""
        ' Only these two exact capitalised spellings match. For example, etiket "RAF" with mensei
        ' "TÜRKİYE" becomes "RAFTR", so the printer path reads RAFTR.prn instead of RAF.prn.
        If (mensei = "TURKIYE") Or (mensei = "TÜRKİYE") Then
            etiket = etiket & "TR"
        End If

        ' This path reads no template and writes no local file. It always sends stokadi as the
        ' name, ignoring the short-name setting and the letter mapping below.
        If param_etikettipi = "PRITEVIK" Then
            Dim jsonStr As String

            ' For Turkish origin etiket is already "RAFTR" here, so etiket_tip is 1. Quotes are
            ' written as \" so the object can sit as a string value inside strPost; a quote or
            ' backslash in the name or company is escaped for both levels. Price and unit price go
            ' in unquoted, as numbers.
            jsonStr = "{\""sto_kisa_ismi\"":\""" & Replace(Replace(stokadi, "\", "\\\\"), """", "\\\""") & "\"",\""bar_kodu\"":\""" & girilenstokkodu & "\"",\""mensei\"":\""" & mensei & "\"",\""fid_yenifiy_tutar\"":" & girilensatisfiyati & ",\""sto_birim_fiyat\"":" & birimfiyati & ",\""fid_tarih\"":\""" & stokfiyatdegisikliktarihial(girilenstokkodu) & "\"",\""firma_adi\"":\""" & Replace(Replace(param_sirketadi, "\", "\\\\"), """", "\\\""") & "\"",\""etiket_tip\"":" & IIf(etiket = "RAF", 0, 1) & "}"
            Dim strPost As String
            ' The inner object travels as one escaped string value under a single key, not as
            ' nested JSON.
            strPost = "{""MITATEC PDA"":""" & jsonStr & """}"
            Cls_Lisans.Etiket_Gonder(strPost)

        Else
            ' A missing template raises here, before anything is written. The same default
            ' encoding is used to read the template and to write etikt.txt.
            Dim Dosya As New FileStream(path & "\" & etiket & ".prn", FileMode.Open, FileAccess.Read)
            Dim DosyaYaz As FileStream
            Dim dosyaoku As New StreamReader(Dosya, System.Text.Encoding.Default)
            dsyn = dosyaoku.ReadToEnd
            dosyaoku.Close()
            ' The passed-in name is replaced by stokadi, or by kisaisim when param_kisaisimgoster
            ' is "E".
            etiketstokadi = stokadi
            If param_kisaisimgoster = "E" Then
                etiketstokadi = kisaisim
            End If
            ' Only the six Turkish capital letters are mapped to ASCII; lowercase Turkish letters
            ' pass through unchanged.
            etiketstokadi = Replace(etiketstokadi, "İ", "I")
            etiketstokadi = Replace(etiketstokadi, "Ğ", "G")
            etiketstokadi = Replace(etiketstokadi, "Ü", "U")
            etiketstokadi = Replace(etiketstokadi, "Ş", "S")
            etiketstokadi = Replace(etiketstokadi, "Ç", "C")
            etiketstokadi = Replace(etiketstokadi, "Ö", "O")

            Dim DosyaYazici As StreamWriter
            If param_etikettipi = "ZEBRA" Then
                ' An 8-character code takes a separate branch that changes "E30" to "E80" in the
                ' template and prints only the first 7 characters. For example, "86912345" prints
                ' as "8691234". Longer codes are cut to 12, so a 13-digit code loses its last
                ' digit.
                If Len(girilenstokkodu) = 8 Then
                    dsyn = Replace(dsyn, "E30", "E80")
                    ' A 45-character name splits into 30 and 15 characters, and anything past 60
                    ' is dropped. A name of 30 characters or fewer leaves @STOKADI2@ empty.
                    dsyn = Replace(dsyn, "@STOKADI1@", Mid(etiketstokadi, 1, 30))
                    dsyn = Replace(dsyn, "@STOKADI2@", Mid(etiketstokadi, 31, 30))
                    dsyn = Replace(dsyn, "@FIYAT@", girilensatisfiyati)
                    dsyn = Replace(dsyn, "@SIRKETADI@", param_sirketadi)
                    dsyn = Replace(dsyn, "@BARKOD@", Mid(girilenstokkodu, 1, 7))
                    ' The date lookup runs again for every branch that uses it, and only its first
                    ' 12 characters are printed.
                    dsyn = Replace(dsyn, "@TARIH@", Mid(stokfiyatdegisikliktarihial(girilenstokkodu), 1, 12))
                    dsyn = Replace(dsyn, "@MENSEI@", Mid(mensei, 1, 20))
                    ' "0.##" drops trailing zeros: 0.5 gives "0.5". YENI uses "0.00" instead.
                    dsyn = Replace(dsyn, "@BIRIMFIYAT@", Format(birimfiyati, "0.##"))
                Else
                    dsyn = Replace(dsyn, "@STOKADI1@", Mid(etiketstokadi, 1, 30))
                    dsyn = Replace(dsyn, "@STOKADI2@", Mid(etiketstokadi, 31, 30))
                    dsyn = Replace(dsyn, "@FIYAT@", girilensatisfiyati)
                    dsyn = Replace(dsyn, "@SIRKETADI@", param_sirketadi)
                    dsyn = Replace(dsyn, "@BARKOD@", Mid(girilenstokkodu, 1, 12))
                    dsyn = Replace(dsyn, "@TARIH@", Mid(stokfiyatdegisikliktarihial(girilenstokkodu), 1, 12))
                    dsyn = Replace(dsyn, "@MENSEI@", Mid(mensei, 1, 20))
                    dsyn = Replace(dsyn, "@BIRIMFIYAT@", Format(birimfiyati, "0.##"))
                End If
            ElseIf param_etikettipi = "6N" Then
                If Len(girilenstokkodu) = 8 Then
                    dsyn = Replace(Replace(Replace(Replace(Replace(Replace(Replace(dsyn, "E30", "E80"), "@STOKADI1@", Mid(etiketstokadi, 1, 30)), "@STOKADI2@", Mid(etiketstokadi, 31, 30)), "@FIYAT@", girilensatisfiyati), "@SIRKETADI@", param_sirketadi), "@BARKOD@", Mid(girilenstokkodu, 1, 7)), "@TARIH@", Mid(stokfiyatdegisikliktarihial(girilenstokkodu), 1, 12))
                Else
                    dsyn = Replace(Replace(Replace(Replace(Replace(Replace(dsyn, "@STOKADI1@", Mid(etiketstokadi, 1, 30)), "@STOKADI2@", Mid(etiketstokadi, 31, 30)), "@FIYAT@", girilensatisfiyati), "@SIRKETADI@", param_sirketadi), "@BARKOD@", Mid(girilenstokkodu, 1, 12)), "@TARIH@", Mid(stokfiyatdegisikliktarihial(girilenstokkodu), 1, 12))
                End If
            ElseIf param_etikettipi = "ARGOX" Then
                If Len(girilenstokkodu) = 8 Then
                    dsyn = Replace(Replace(Replace(Replace(Replace(dsyn, "@STOKADI1@", Mid(etiketstokadi, 1, 20)), "@STOKADI2@", Mid(etiketstokadi, 21, 20)), "@FIYAT@", girilensatisfiyati), "@SIRKETADI@", param_sirketadi), "@BARKOD@", girilenstokkodu)
                Else
                    dsyn = Replace(Replace(Replace(Replace(Replace(dsyn, "@STOKADI1@", Mid(etiketstokadi, 1, 20)), "@STOKADI2@", Mid(etiketstokadi, 21, 20)), "@FIYAT@", girilensatisfiyati), "@SIRKETADI@", param_sirketadi), "@BARKOD@", girilenstokkodu)
                End If
            ElseIf param_etikettipi = "LANRARA" Then
                If Len(girilenstokkodu) = 8 Then
                    dsyn = Replace(Replace(Replace(Replace(Replace(dsyn, "@STOKADI1@", Mid(etiketstokadi, 1, 25)), "@STOKADI2@", Mid(etiketstokadi, 26, 25)), "@FIYAT@", girilensatisfiyati), "@SIRKETADI@", param_sirketadi), "@BARKOD@", girilenstokkodu)
                Else
                    dsyn = Replace(Replace(Replace(Replace(Replace(dsyn, "@STOKADI1@", Mid(etiketstokadi, 1, 25)), "@STOKADI2@", Mid(etiketstokadi, 26, 25)), "@FIYAT@", girilensatisfiyati), "@SIRKETADI@", param_sirketadi), "@BARKOD@", girilenstokkodu)
                End If
            ElseIf param_etikettipi = "YENI" Then
                Dim yenifiyat As String = ""
                ' Here the outer girilensatisfiyati itself is changed, so any later use of it sees
                ' the comma.
                girilensatisfiyati = Replace(girilensatisfiyati, ".", ",")
                ' Prices are left-padded to six characters. For example, "9.50" becomes "  9,50"
                ' and "12.50" becomes " 12,50", while "125,50" is left as is.
                If Len(girilensatisfiyati) = 4 Then
                    yenifiyat = "  " & girilensatisfiyati
                ElseIf Len(girilensatisfiyati) = 5 Then
                    yenifiyat = " " & girilensatisfiyati
                Else
                    yenifiyat = girilensatisfiyati
                End If

                If Len(girilenstokkodu) = 8 Then
                    dsyn = Replace(dsyn, "E30", "E80")
                    dsyn = Replace(dsyn, "@STOKADI1@", Mid(etiketstokadi, 1, 30))
                    dsyn = Replace(dsyn, "@STOKADI2@", Mid(etiketstokadi, 31, 30))
                    dsyn = Replace(dsyn, "@FIYAT@", yenifiyat)
                    dsyn = Replace(dsyn, "@SIRKETADI@", param_sirketadi)
                    dsyn = Replace(dsyn, "@BARKOD@", Mid(girilenstokkodu, 1, 7))
                    dsyn = Replace(dsyn, "@TARIH@", Mid(stokfiyatdegisikliktarihial(girilenstokkodu), 1, 12))
                    dsyn = Replace(dsyn, "@MENSEI@", Mid(mensei, 1, 20))
                    dsyn = Replace(dsyn, "@BIRIMFIYAT@", Format(birimfiyati, "0.00"))
                Else
                    dsyn = Replace(dsyn, "@STOKADI1@", Mid(etiketstokadi, 1, 30))
                    dsyn = Replace(dsyn, "@STOKADI2@", Mid(etiketstokadi, 31, 30))
                    dsyn = Replace(dsyn, "@FIYAT@", yenifiyat)
                    dsyn = Replace(dsyn, "@SIRKETADI@", param_sirketadi)
                    dsyn = Replace(dsyn, "@BARKOD@", Mid(girilenstokkodu, 1, 12))
                    dsyn = Replace(dsyn, "@TARIH@", Mid(stokfiyatdegisikliktarihial(girilenstokkodu), 1, 12))
                    dsyn = Replace(dsyn, "@MENSEI@", Mid(mensei, 1, 20))
                    dsyn = Replace(dsyn, "@BIRIMFIYAT@", Format(birimfiyati, "0.00"))

                End If
            Else
                ' Nothing is written or sent for a type no branch knows.
                mesajhata(param_etikettipi & " Etiket Dizaynı Tanımlı Değil.")
                Exit Sub
            End If

            ' FileMode.Create overwrites the previous label file, and WriteLine adds a trailing
            ' line break.
            DosyaYaz = New FileStream(path & "\etikt.txt", FileMode.Create)
            DosyaYazici = New StreamWriter(DosyaYaz, System.Text.Encoding.Default)

            DosyaYazici.WriteLine(dsyn)
            DosyaYazici.Flush()
            DosyaYazici.Close()
            DosyaYaz.Close()

            ' A UNC share gets a file copy. If that fails, the system's cmd copy is tried; quotes
            ' are stripped so the paths cannot break the quoted arguments.
            If Mid(param_etiketyazici, 1, 2) = "\\" Then
                Try
                    ' The local file is deleted only when this copy succeeds, and an existing file
                    ' on the share is overwritten.
                    File.Copy(path & "\etikt.txt", param_etiketyazici & "\etikt.txt", True)
                    File.Delete(path & "\etikt.txt")
                Catch ex As Exception
                    Try
                        ' Shell starts the copy without waiting for it, so the local etikt.txt is
                        ' left in place and any copy error is not caught here.
                        Shell(Environ("ComSpec") & " /c copy """ & Replace(path, """", "") & "\etikt.txt"" """ & Replace(param_etiketyazici, """", "") & "\etikt.txt""")
                    Catch ex1 As Exception
                        ' The message shows the printer target, the shell error and
                        ' Err.Description.
                        mesajhata(param_etiketyazici & vbCr & ex1.Message & vbCr & Err.Description)
                    End Try
                End Try
            Else
                ' Any target that does not start with "\\" is passed with the local file path to
                ' YaziciyaGonder.
                YaziciyaGonder(param_etiketyazici, path & "\etikt.txt")
            End If

            ' Drops the reader and writer references and forces a collection once the label has
            ' been handed off.
            dosyaoku = Nothing
            DosyaYazici = Nothing
            GC.Collect()
        End If

    End Sub
#End Region

End Class
