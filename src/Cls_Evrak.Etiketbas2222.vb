' Fills a printer label template for the current stock item and sends the result to the configured
' label printer. The item's name, price, barcode and company name come from shared Cls_Mikro
' fields, which must be set before the call, and the template comes from a .prn file under
' Cls_Mikro.path. The label type parameter picks which placeholders are filled and how long the
' name lines are. The filled text is always written to etikt.prn in the same folder, and a second
' parameter decides where that file goes. An unknown label type shows an error and stops before
' anything is written.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Text



Partial Public Class Cls_Evrak
    ''' <summary>
    ''' All parameters are untyped, so they arrive as Object; etiket is the template file name
    ''' without its extension.
    ''' </summary>
    Public Shared Sub etiketbas2222(ByVal etiket, ByVal etiketmiktari, ByVal etiketstokadi, ByVal mensei, ByVal birimfiyati)

        Dim satir As String = ""
        ' Exact match only, so a value such as "Turkiye" keeps the plain template; a match loads,
        ' for example, "RAF" + "TR" = RAFTR.prn.
        If mensei = "TURKIYE" Or mensei = "TÜRKİYE" Then
            etiket = etiket & "TR"
        End If

        ' FileMode.Open throws if the template is missing, and that exception leaves the method
        ' before etikt.prn is touched.
        Dim fs As New System.IO.FileStream(Cls_Mikro.path & "\" & etiket & ".prn", System.IO.FileMode.Open, System.IO.FileAccess.Read)
        Dim r As New System.IO.StreamReader(fs, System.Text.Encoding.Default)
        satir = r.ReadToEnd()
        r.Close()
        ' The name printed always comes from Cls_Mikro, never from the caller's etiketstokadi; the
        ' short name replaces it when the parameter is "E".
        etiketstokadi = Cls_Mikro.stokadi
        If Cls_Mikro.param_kisaisimgoster = "E" Then etiketstokadi = Cls_Mikro.kisaisim
        ' Only these six uppercase letters are mapped to ASCII; lowercase Turkish letters such as
        ' "ş" or "ı" pass through unchanged.
        etiketstokadi = Replace(etiketstokadi, "İ", "I")
        etiketstokadi = Replace(etiketstokadi, "Ğ", "G")
        etiketstokadi = Replace(etiketstokadi, "Ü", "U")
        etiketstokadi = Replace(etiketstokadi, "Ş", "S")
        etiketstokadi = Replace(etiketstokadi, "Ç", "C")
        etiketstokadi = Replace(etiketstokadi, "Ö", "O")


        If Cls_Mikro.param_etikettipi = "ZEBRA" Then
            If Len(Cls_Mikro.girilenstokkodu) = 8 Then
                satir = Replace(satir, "E30", "E80")
                ' The name is split over two 30-character lines, so a 45-character name gives
                ' characters 1–30 and 31–45, a name of 30 or fewer leaves @STOKADI2@ empty, and
                ' anything past 60 is cut off.
                satir = Replace(satir, "@STOKADI1@", Mid(etiketstokadi, 1, 30))
                satir = Replace(satir, "@STOKADI2@", Mid(etiketstokadi, 31, 30))
                satir = Replace(satir, "@FIYAT@", Cls_Mikro.girilensatisfiyati)
                satir = Replace(satir, "@SIRKETADI@", Cls_Mikro.param_sirketadi)
                ' For an 8-character stock code only the first 7 characters go into the barcode;
                ' longer codes are cut to 12.
                satir = Replace(satir, "@BARKOD@", Mid(Cls_Mikro.girilenstokkodu, 1, 7))
                ' The text from stokfiyatdegisikliktarihial is cut to its first 12 characters.
                satir = Replace(satir, "@TARIH@", Mid(Cls_Mikro.stokfiyatdegisikliktarihial(Cls_Mikro.girilenstokkodu), 1, 12))
                satir = Replace(satir, "@MENSEI@", Mid(mensei, 1, 20))
                ' "0.##" drops trailing zeros, so 5.5 prints as "5.5" here but as "5.50" under
                ' YENI.
                satir = Replace(satir, "@BIRIMFIYAT@", Format(birimfiyati, "0.##"))
            Else
                satir = Replace(satir, "@STOKADI1@", Mid(etiketstokadi, 1, 30))
                satir = Replace(satir, "@STOKADI2@", Mid(etiketstokadi, 31, 30))
                satir = Replace(satir, "@FIYAT@", Cls_Mikro.girilensatisfiyati)
                satir = Replace(satir, "@SIRKETADI@", Cls_Mikro.param_sirketadi)
                satir = Replace(satir, "@BARKOD@", Mid(Cls_Mikro.girilenstokkodu, 1, 12))
                satir = Replace(satir, "@TARIH@", Mid(Cls_Mikro.stokfiyatdegisikliktarihial(Cls_Mikro.girilenstokkodu), 1, 12))
                satir = Replace(satir, "@MENSEI@", Mid(mensei, 1, 20))
                satir = Replace(satir, "@BIRIMFIYAT@", Format(birimfiyati, "0.##"))
            End If

        ElseIf Cls_Mikro.param_etikettipi = "6N" Then
            If Len(Cls_Mikro.girilenstokkodu) = 8 Then
                ' Same substitutions as ZEBRA, but without @MENSEI@ or @BIRIMFIYAT@, so those
                ' placeholders stay in the output if the template has them.
                satir = Replace(Replace(Replace(Replace(Replace(Replace(Replace(satir, "E30", "E80"), "@STOKADI1@", Mid(etiketstokadi, 1, 30)), "@STOKADI2@", Mid(etiketstokadi, 31, 30)), "@FIYAT@", Cls_Mikro.girilensatisfiyati), "@SIRKETADI@", Cls_Mikro.param_sirketadi), "@BARKOD@", Mid(Cls_Mikro.girilenstokkodu, 1, 7)), "@TARIH@", Mid(Cls_Mikro.stokfiyatdegisikliktarihial(Cls_Mikro.girilenstokkodu), 1, 12))
            Else
                satir = Replace(Replace(Replace(Replace(Replace(Replace(satir, "@STOKADI1@", Mid(etiketstokadi, 1, 30)), "@STOKADI2@", Mid(etiketstokadi, 31, 30)), "@FIYAT@", Cls_Mikro.girilensatisfiyati), "@SIRKETADI@", Cls_Mikro.param_sirketadi), "@BARKOD@", Mid(Cls_Mikro.girilenstokkodu, 1, 12)), "@TARIH@", Mid(Cls_Mikro.stokfiyatdegisikliktarihial(Cls_Mikro.girilenstokkodu), 1, 12))
            End If
        ElseIf Cls_Mikro.param_etikettipi = "ARGOX" Then
            If Len(Cls_Mikro.girilenstokkodu) = 8 Then
                ' ARGOX splits the name into two 20-character lines and puts the whole stock code
                ' into the barcode, whatever its length.
                satir = Replace(Replace(Replace(Replace(Replace(satir, "@STOKADI1@", Mid(etiketstokadi, 1, 20)), "@STOKADI2@", Mid(etiketstokadi, 21, 20)), "@FIYAT@", Cls_Mikro.girilensatisfiyati), "@SIRKETADI@", Cls_Mikro.param_sirketadi), "@BARKOD@", Cls_Mikro.girilenstokkodu)
            Else
                satir = Replace(Replace(Replace(Replace(Replace(satir, "@STOKADI1@", Mid(etiketstokadi, 1, 20)), "@STOKADI2@", Mid(etiketstokadi, 21, 20)), "@FIYAT@", Cls_Mikro.girilensatisfiyati), "@SIRKETADI@", Cls_Mikro.param_sirketadi), "@BARKOD@", Cls_Mikro.girilenstokkodu)
            End If
        ElseIf Cls_Mikro.param_etikettipi = "MERTAS" Then
            If Len(Cls_Mikro.girilenstokkodu) = 8 Then
                ' MERTAS uses two 25-character name lines, with the barcode taken as the whole
                ' stock code.
                satir = Replace(Replace(Replace(Replace(Replace(satir, "@STOKADI1@", Mid(etiketstokadi, 1, 25)), "@STOKADI2@", Mid(etiketstokadi, 26, 25)), "@FIYAT@", Cls_Mikro.girilensatisfiyati), "@SIRKETADI@", Cls_Mikro.param_sirketadi), "@BARKOD@", Cls_Mikro.girilenstokkodu)
            Else
                satir = Replace(Replace(Replace(Replace(Replace(satir, "@STOKADI1@", Mid(etiketstokadi, 1, 25)), "@STOKADI2@", Mid(etiketstokadi, 26, 25)), "@FIYAT@", Cls_Mikro.girilensatisfiyati), "@SIRKETADI@", Cls_Mikro.param_sirketadi), "@BARKOD@", Cls_Mikro.girilenstokkodu)
            End If
        ElseIf Cls_Mikro.param_etikettipi = "YENI" Then
            Dim etiketfiyatisonuc As String = ""

            ' This writes back to the shared field, so the price keeps its comma after this call
            ' for any later code that reads it.
            Cls_Mikro.girilensatisfiyati = Replace(Cls_Mikro.girilensatisfiyati, ".", ",")



            ' Right-aligns the price to six characters: "9,50" becomes "  9,50" and "12,50"
            ' becomes " 12,50"; prices of other lengths are used as they are.
            If Len(Cls_Mikro.girilensatisfiyati) = 4 Then
                etiketfiyatisonuc = "  " & Cls_Mikro.girilensatisfiyati
            ElseIf Len(Cls_Mikro.girilensatisfiyati) = 5 Then
                etiketfiyatisonuc = " " & Cls_Mikro.girilensatisfiyati
            Else
                etiketfiyatisonuc = Cls_Mikro.girilensatisfiyati
            End If
            If Len(Cls_Mikro.girilenstokkodu) = 8 Then
                ' This runs before the name, price, company and barcode are inserted, so only the
                ' template's "E30" becomes "E80".
                satir = Replace(satir, "E30", "E80")
                satir = Replace(satir, "@STOKADI1@", Mid(etiketstokadi, 1, 30))
                satir = Replace(satir, "@STOKADI2@", Mid(etiketstokadi, 31, 30))
                satir = Replace(satir, "@FIYAT@", etiketfiyatisonuc)
                satir = Replace(satir, "@SIRKETADI@", Cls_Mikro.param_sirketadi)
                satir = Replace(satir, "@BARKOD@", Mid(Cls_Mikro.girilenstokkodu, 1, 7))
                satir = Replace(satir, "@TARIH@", Mid(Cls_Mikro.stokfiyatdegisikliktarihial(Cls_Mikro.girilenstokkodu), 1, 12))
                satir = Replace(satir, "@MENSEI@", Mid(mensei, 1, 20))
                satir = Replace(satir, "@BIRIMFIYAT@", Format(birimfiyati, "0.00"))
            Else
                satir = Replace(satir, "@STOKADI1@", Mid(etiketstokadi, 1, 30))
                satir = Replace(satir, "@STOKADI2@", Mid(etiketstokadi, 31, 30))
                satir = Replace(satir, "@FIYAT@", etiketfiyatisonuc)
                satir = Replace(satir, "@SIRKETADI@", Cls_Mikro.param_sirketadi)
                satir = Replace(satir, "@BARKOD@", Mid(Cls_Mikro.girilenstokkodu, 1, 12))
                satir = Replace(satir, "@TARIH@", Mid(Cls_Mikro.stokfiyatdegisikliktarihial(Cls_Mikro.girilenstokkodu), 1, 12))
                satir = Replace(satir, "@MENSEI@", Mid(mensei, 1, 20))
                satir = Replace(satir, "@BIRIMFIYAT@", Format(birimfiyati, "0.00"))
            End If
        Else
            ' Nothing is written or sent for a type no branch knows.
            Cls_Mikro.mesajhata(Cls_Mikro.param_etikettipi + " Etiket Dizaynı Tanımlı Değil.")
            Exit Sub
        End If

        ' FileMode.Create empties any earlier etikt.prn, so each call leaves only the latest label
        ' in the file.
        Dim fs1 As New System.IO.FileStream(Cls_Mikro.path & "\etikt.prn", System.IO.FileMode.Create)


        Dim w As New System.IO.StreamWriter(fs1, System.Text.Encoding.Default)
        ' WriteLine adds a line break after the template text.
        w.WriteLine(satir)


        w.Flush()
        w.Close()



        ' A path starting with "\\" is copied as a file to the share, falling back to the system's
        ' cmd copy if that throws, and to \windows\cmd.exe if that cannot start. A path starting
        ' with "com", "Com" or "COM" sends nothing. Any other value gets etikt.prn through
        ' YaziciyaGonder.
        If Mid(Cls_Mikro.param_etiketyazici, 1, 2) = "\\" Then
            Try
                File.Copy(Cls_Mikro.path + "\etikt.prn", Cls_Mikro.param_etiketyazici & "\etikt.PRN", True)

            Catch ex As Exception
                Try
                    ' Shell returns without waiting, so the copy may still be running when the
                    ' method ends; quotes keep paths with spaces as single arguments.
                    Shell(Environ("ComSpec") & " /c copy """ & Cls_Mikro.path & "\etikt.prn"" """ & Cls_Mikro.param_etiketyazici & "\etikt.PRN""", AppWinStyle.MinimizedFocus)
                Catch ex2 As Exception
                    Shell("\windows\cmd.exe /c copy """ & Cls_Mikro.path & "\etikt.prn"" """ & Cls_Mikro.param_etiketyazici & "\etikt.PRN""", AppWinStyle.MinimizedFocus)
                End Try
            End Try
        ElseIf Mid(Cls_Mikro.param_etiketyazici, 1, 3) = "com" Or Mid(Cls_Mikro.param_etiketyazici, 1, 3) = "Com" Or Mid(Cls_Mikro.param_etiketyazici, 1, 3) = "COM" Then
        Else
            ' A printer name or other non-share value is handed to YaziciyaGonder along with the
            ' full path of etikt.prn.
            YaziciyaGonder(Cls_Mikro.param_etiketyazici, Cls_Mikro.path & "\etikt.prn")
        End If


        ' Both the reader and the writer were closed above; these lines only drop the references
        ' before a forced collection.
        r = Nothing
        w = Nothing
        GC.Collect()

    End Sub


End Class
