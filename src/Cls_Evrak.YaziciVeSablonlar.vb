' Delivers a print file to a printer and builds label template files for several layouts.
' YaziciyaGonder picks the transport from the printer name: a file copy to a share, a line-by-line
' write through a serial port object, or a raw TCP send on port 9100. Exceptions raised there are
' shown through Cls_Mikro.mesajhata instead of being thrown. The etiketdosya methods write printer
' command text into files under Cls_Mikro.path. etiketdosyazebra and etiketdosyagardevo choose the
' barcode command from the length of Cls_Mikro.girilenstokkodu at the moment a file is first
' written. An existing urun.prn or raf.prn is kept as it is, so that value and whichever method
' runs first decide the template for later runs.
Imports System.IO
Imports System.Data.SqlClient
Partial Public Class Cls_Evrak

    ''' <summary>
    ''' Send a print job to the printer named by yazici. A name starting with "\\" is a share, a
    ''' name starting with COM, LPT or BSP is a local port, and anything else is a network host.
    ''' whatToSend is the path of the file to print.
    ''' </summary>
    Public Shared Sub YaziciyaGonder(ByVal yazici As String, ByVal whatToSend As String)
        whatToSend = turkcekarakterecevir(whatToSend)
        If Left(yazici, 2) = "\\" Then
            ' The share branch copies the file to the share as etikt.PRN, replacing the one there.
            ' If File.Copy throws, the system's cmd copy is tried, and its failure is reported.
            Try
                ' The third argument True overwrites any etikt.PRN already on the share, so each
                ' job replaces the previous one instead of failing because the name exists.
                File.Copy(whatToSend, yazici & "\etikt.PRN", True)
            Catch ex As Exception
                Try
                    ' Shell starts cmd and returns without waiting, so this Catch sees only a
                    ' failure to start the process and not an error inside the copy itself. The
                    ' quotes around both paths keep names with spaces as single arguments.
                    Shell(Environ("ComSpec") & " /c copy """ & whatToSend & """ """ & yazici & "\etikt.PRN""", AppWinStyle.MinimizedFocus)
                Catch ex1 As Exception
                    Cls_Mikro.mesajhata(yazici & vbCr & ex1.Message & vbCr & Err.Description)
                End Try
            End Try

        ElseIf Left(yazici, 3) = "COM" Or Left(yazici, 3) = "LPT" Or Left(yazici, 3) = "BSP" Then
            ' SerialPort takes the plain port name, e.g. "COM1".
            Dim templine As String = ""
            Dim myPort As System.IO.Ports.SerialPort
            Try
                myPort = New System.IO.Ports.SerialPort(yazici)
                ' Both timeouts are 500 ms. A WriteLine that cannot finish in that time throws a
                ' TimeoutException, the inner Catch reports it, and the Finally still closes the
                ' port.
                myPort.WriteTimeout = 500
                myPort.ReadTimeout = 500
                Dim sr As StreamReader
                Try
                    myPort.Open()
                    sr = New StreamReader(whatToSend)
                    ' ReadLine drops each line's ending and WriteLine appends the port's NewLine,
                    ' which is a line feed by default. A file line "N" followed by CR LF therefore
                    ' goes out as "N" plus LF only. An empty file still opens the port but sends
                    ' nothing.
                    Do While Not sr.EndOfStream
                        templine = sr.ReadLine
                        myPort.WriteLine(templine)
                    Loop
                    sr.Close()
                Catch ex As Exception
                    Cls_Mikro.mesajhata(yazici & vbCr & ex.Message & vbCr & Err.Description)
                Finally
                    ' This runs on success and on failure. A reader that the loop already closed
                    ' is closed again, which StreamReader allows. The port is closed only if Open
                    ' succeeded, and it is then disposed.
                    If sr IsNot Nothing Then sr.Close()
                    sr = Nothing
                    If myPort.IsOpen = True Then
                        myPort.Close()
                    End If
                    myPort.Dispose()
                    myPort = Nothing

                End Try
            Catch ex As Exception
                ' The outer Catch handles failures outside the inner block, such as the SerialPort
                ' constructor rejecting the name, and errors raised inside the Finally.
                Cls_Mikro.mesajhata(yazici & vbCr & ex.Message & vbCr & Err.Description)
            End Try
            myPort = Nothing
            GC.Collect()
        Else
            Try
                Dim SR As StreamReader
                ' The whole file is read before any connection is made, so a missing file fails
                ' here and no socket is opened. Closing SR also closes fs. The same
                ' Encoding.Default turns the text back into bytes below.
                Dim fs As New FileStream(whatToSend, FileMode.Open, FileAccess.Read)
                SR = New StreamReader(fs, System.Text.Encoding.Default)
                Dim senddata As String
                senddata = SR.ReadToEnd()
                SR.Close()
                Dim Client As New Net.Sockets.TcpClient()
                Dim NetS As Net.Sockets.NetworkStream
                ' The whole file goes out as one write, and no reply is read. Connect blocks until
                ' it is connected or throws. If it throws, the Catch reports the error and nothing
                ' is sent.
                Client.Connect(yazici, 9100)
                ' Only the upper-case Turkish letters are mapped to plain ASCII, and lower-case
                ' ones such as "ş" or "ı" stay as they are. For example, "ŞİŞE ÇAY" becomes "SISE
                ' CAY".
                senddata = Replace(senddata, "İ", "I")
                senddata = Replace(senddata, "Ğ", "G")
                senddata = Replace(senddata, "Ü", "U")
                senddata = Replace(senddata, "Ş", "S")
                senddata = Replace(senddata, "Ç", "C")
                senddata = Replace(senddata, "Ö", "O")
                NetS = Client.GetStream
                Dim x As Byte() = System.Text.Encoding.Default.GetBytes(senddata)
                NetS.Write(x, 0, x.Length)
                NetS.Flush()
                NetS.Close()
                Client.Close()
            Catch ex As Exception
                Cls_Mikro.mesajhata(yazici & vbCr & ex.Message & vbCr & Err.Description)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Creates urun.prn or raf.prn under Cls_Mikro.path when etiket is "URUN" or "RAF", and any
    ''' other value writes nothing. If the file already exists, only its first line is read into
    ''' etkturu and the file is left unchanged. The template is therefore built once and reused by
    ''' later calls.
    ''' </summary>
    Public Shared Sub etiketdosyazebra(ByVal etiket)

        Dim etkturu As String
        If etiket = "URUN" Then
            If File.Exists(Cls_Mikro.path & "\urun.prn") Then
                Dim SR As StreamReader
                SR = New StreamReader(Cls_Mikro.path & "\urun.prn")
                etkturu = SR.ReadLine()
                SR.Close()
            Else
                Dim SW As StreamWriter
                Dim i As Integer
                Dim c As Integer
                c = 1
                ' Cancel, non-numeric input, 0 or a negative number give no count: no template is
                ' made, and the next call asks again.
                c = Val(InputBox("Basılacak Etiket Sayısı", "MITATEC GRUP", 1, 200, 200))
                ' c is an Integer, so the Double from Val is rounded on assignment. "2.7" gives 3
                ' copies, "0.4" gives 0 and exits here before any file is created, and "3abc"
                ' gives 3 because Val stops at the first non-numeric character.
                If c < 1 Then Exit Sub
                SW = New StreamWriter(Cls_Mikro.path & "\urun.prn")
                ' Each pass writes one complete job ending in P1, so c = 3 puts three identical
                ' jobs in one file. Each job repeats its text and barcode group at four positions.
                For i = 1 To c
                    SW.WriteLine("N")
                    SW.WriteLine("Q300,01+0")
                    SW.WriteLine("q1000")
                    SW.WriteLine("S2")
                    SW.WriteLine("D8")
                    SW.WriteLine("ZT,")
                    SW.WriteLine("TTh:m:s:,+")
                    SW.WriteLine("TDy2.mn.dd")
                    SW.WriteLine("A160,15,1,2,1,1,N,""@STOKADI1@""")
                    SW.WriteLine("A140,15,1,2,1,1,N,""@STOKADI2@""")
                    ' The barcode command depends on the stock code length: 8 characters give the
                    ' E80 form and 13 give the E30 form. Any other length, including an empty
                    ' code, writes no barcode line for that group but keeps its two text lines.
                    If Len(Cls_Mikro.girilenstokkodu) = 8 Then
                        SW.WriteLine("B110,15,1,E80,2,5,70,B,""@BARKOD@""")
                    ElseIf Len(Cls_Mikro.girilenstokkodu) = 13 Then
                        SW.WriteLine("B110,15,1,E30,2,5,70,B,""@BARKOD@""")
                    End If
                    SW.WriteLine("A310,15,1,2,1,1,N,""@STOKADI1@""")
                    SW.WriteLine("A290,15,1,2,1,1,N,""@STOKADI2@""")
                    If Len(Cls_Mikro.girilenstokkodu) = 8 Then
                        SW.WriteLine("B265,15,1,E80,2,5,70,B,""@BARKOD@""")
                    ElseIf Len(Cls_Mikro.girilenstokkodu) = 13 Then
                        SW.WriteLine("B265,15,1,E30,2,5,70,B,""@BARKOD@""")
                    End If
                    SW.WriteLine("A470,15,1,2,1,1,N,""@STOKADI1@""")
                    SW.WriteLine("A450,15,1,2,1,1,N,""@STOKADI2@""")
                    If Len(Cls_Mikro.girilenstokkodu) = 8 Then
                        SW.WriteLine("B425,15,1,E80,2,5,70,B,""@BARKOD@""")
                    ElseIf Len(Cls_Mikro.girilenstokkodu) = 13 Then
                        SW.WriteLine("B425,15,1,E30,2,5,70,B,""@BARKOD@""")
                    End If
                    SW.WriteLine("A630,15,1,2,1,1,N,""@STOKADI1@""")
                    SW.WriteLine("A610,15,1,2,1,1,N,""@STOKADI2@""")
                    If Len(Cls_Mikro.girilenstokkodu) = 8 Then
                        SW.WriteLine("B585,15,1,E80,2,5,70,B,""@BARKOD@""")
                    ElseIf Len(Cls_Mikro.girilenstokkodu) = 13 Then
                        SW.WriteLine("B585,15,1,E30,2,5,70,B,""@BARKOD@""")
                    End If
                    SW.WriteLine("P1")
                Next i
                SW.Close()
                SW = Nothing
            End If
        ElseIf etiket = "RAF" Then
            ' raf.prn follows the same keep-or-create rule as urun.prn. The RAF layout is a single
            ' job, with no count prompt.
            If File.Exists(Cls_Mikro.path & "\raf.prn") Then
                Dim SR As StreamReader
                SR = New StreamReader(Cls_Mikro.path & "\raf.prn")
                etkturu = SR.ReadLine()
                SR.Close()
            Else
                Dim SW As StreamWriter
                SW = New StreamWriter(Cls_Mikro.path & "\raf.prn")
                SW.WriteLine("N")
                SW.WriteLine("Q300,01+0")
                SW.WriteLine("q1000")
                SW.WriteLine("S2")
                SW.WriteLine("D8")
                SW.WriteLine("ZT,")
                SW.WriteLine("TTh:m:s:,+")
                SW.WriteLine("TDy2.mn.dd")
                SW.WriteLine("A720,250,2,2,2,2,N,""@STOKADI1@""")
                SW.WriteLine("A720,210,2,2,2,2,N,""@STOKADI2@""")
                If Len(Cls_Mikro.girilenstokkodu) = 8 Then
                    SW.WriteLine("B700,170,2,E80,2,2,90,B,""@BARKOD@""")
                ElseIf Len(Cls_Mikro.girilenstokkodu) = 13 Then
                    SW.WriteLine("B700,170,2,E30,2,2,90,B,""@BARKOD@""")
                End If
                ' @FIYAT@, @STOKADI1@, @STOKADI2@, @BARKOD@ and @SIRKETADI@ are written as literal
                ' text, so the template carries these tokens and not values.
                SW.WriteLine("A480,170,2,3,3,6,N,""@FIYAT@ TL.""")
                SW.WriteLine("A380,20,2,2,1,1,N,""K.D.V. DAHILDIR.""")
                SW.WriteLine("A700,60,2,2,2,2,N,""@SIRKETADI@""")
                SW.WriteLine("FE")
                SW.WriteLine("P1")
                SW.Close()
                SW = Nothing
            End If
        End If
        GC.Collect()
    End Sub
    ''' <summary>
    ''' Uses the same file names and the same product template as etiketdosyazebra, so whichever of
    ''' the two runs first against a folder fixes urun.prn and raf.prn for both. Only the RAF layout
    ''' differs between them.
    ''' </summary>
    Public Shared Sub etiketdosyagardevo(ByVal etiket)

        Dim etkturu As String
        If etiket = "URUN" Then
            If File.Exists(Cls_Mikro.path & "\urun.prn") Then
                Dim SR As StreamReader
                SR = New StreamReader(Cls_Mikro.path & "\urun.prn")
                etkturu = SR.ReadLine()
                SR.Close()
            Else
                Dim SW As StreamWriter
                Dim i As Integer
                Dim c As Integer
                c = 1
                c = Val(InputBox("Basılacak Etiket Sayısı", "MITATEC GRUP", 1, 200, 200))
                If c < 1 Then Exit Sub
                SW = New StreamWriter(Cls_Mikro.path & "\urun.prn")
                For i = 1 To c
                    SW.WriteLine("N")
                    SW.WriteLine("Q300,01+0")
                    SW.WriteLine("q1000")
                    SW.WriteLine("S2")
                    SW.WriteLine("D8")
                    SW.WriteLine("ZT,")
                    SW.WriteLine("TTh:m:s:,+")
                    SW.WriteLine("TDy2.mn.dd")
                    SW.WriteLine("A160,15,1,2,1,1,N,""@STOKADI1@""")
                    SW.WriteLine("A140,15,1,2,1,1,N,""@STOKADI2@""")
                    If Len(Cls_Mikro.girilenstokkodu) = 8 Then
                        SW.WriteLine("B110,15,1,E80,2,5,70,B,""@BARKOD@""")
                    ElseIf Len(Cls_Mikro.girilenstokkodu) = 13 Then
                        SW.WriteLine("B110,15,1,E30,2,5,70,B,""@BARKOD@""")
                    End If
                    SW.WriteLine("A310,15,1,2,1,1,N,""@STOKADI1@""")
                    SW.WriteLine("A290,15,1,2,1,1,N,""@STOKADI2@""")
                    If Len(Cls_Mikro.girilenstokkodu) = 8 Then
                        SW.WriteLine("B265,15,1,E80,2,5,70,B,""@BARKOD@""")
                    ElseIf Len(Cls_Mikro.girilenstokkodu) = 13 Then
                        SW.WriteLine("B265,15,1,E30,2,5,70,B,""@BARKOD@""")
                    End If
                    SW.WriteLine("A470,15,1,2,1,1,N,""@STOKADI1@""")
                    SW.WriteLine("A450,15,1,2,1,1,N,""@STOKADI2@""")
                    If Len(Cls_Mikro.girilenstokkodu) = 8 Then
                        SW.WriteLine("B425,15,1,E80,2,5,70,B,""@BARKOD@""")
                    ElseIf Len(Cls_Mikro.girilenstokkodu) = 13 Then
                        SW.WriteLine("B425,15,1,E30,2,5,70,B,""@BARKOD@""")
                    End If
                    SW.WriteLine("A630,15,1,2,1,1,N,""@STOKADI1@""")
                    SW.WriteLine("A610,15,1,2,1,1,N,""@STOKADI2@""")
                    If Len(Cls_Mikro.girilenstokkodu) = 8 Then
                        SW.WriteLine("B585,15,1,E80,2,5,70,B,""@BARKOD@""")
                    ElseIf Len(Cls_Mikro.girilenstokkodu) = 13 Then
                        SW.WriteLine("B585,15,1,E30,2,5,70,B,""@BARKOD@""")
                    End If
                    SW.WriteLine("P1")
                Next i
                SW.Close()
                SW = Nothing
            End If
        ElseIf etiket = "RAF" Then
            If File.Exists(Cls_Mikro.path & "\raf.prn") Then
                Dim SR As StreamReader
                SR = New StreamReader(Cls_Mikro.path & "\raf.prn")
                etkturu = SR.ReadLine()
                SR.Close()
            Else
                Dim SW As StreamWriter
                SW = New StreamWriter(Cls_Mikro.path & "\raf.prn")
                SW.WriteLine("N")
                SW.WriteLine("Q300,01+0")
                SW.WriteLine("q1000")
                SW.WriteLine("S2")
                SW.WriteLine("D13")
                SW.WriteLine("ZT,")
                SW.WriteLine("TTh:m:s:,+")
                SW.WriteLine("TDy2.mn.dd")
                SW.WriteLine("A720,250,2,2,2,2,N,""@STOKADI1@""")
                SW.WriteLine("A680,30,2,2,1,1,N,""http://www.NORTEVAN.example""")
                ' Unlike etiketdosyazebra, this takes the E30 form for any length other than 8. A
                ' 12-character code therefore gets a barcode line in this layout but none in the
                ' other.
                If Len(Cls_Mikro.girilenstokkodu) = 8 Then
                    SW.WriteLine("B680,200,2,E80,2,2,120,B,""@BARKOD@""")
                Else
                    SW.WriteLine("B680,200,2,E30,2,2,120,B,""@BARKOD@""")

                End If
                ' This layout adds an @TARIH@ token and fixed dashed lines. As in the other
                ' templates, no token is filled in here.
                SW.WriteLine("A380,190,2,3,3,6,N,""@FIYAT@t""")
                SW.WriteLine("A455,80,2,1,1,1,N,""---------------------------------""")
                SW.WriteLine("A465,205,2,1,1,1,N,""----------------------------------""")
                SW.WriteLine("A130,75,1,1,1,1,N,""-------------""")
                SW.WriteLine("A465,70,1,1,1,1,N,""-------------""")
                SW.WriteLine("A680,50,2,2,1,1,N,""FIYATLARA KDV. DAHILDIR""")
                SW.WriteLine("A120,85,1,1,1,1,N,""@TARIH@""")
                SW.WriteLine("A710,30,1,1,2,2,N,""6N MARKET""")

                SW.WriteLine("FE")
                SW.WriteLine("P1")
                SW.Close()
                SW = Nothing
            End If
        End If
        GC.Collect()
    End Sub
    ''' <summary>
    ''' Always recreates its fixed-name PRN file under Cls_Mikro.path, with a sender block and a
    ''' recipient block built from the Cls_Mikro recipient fields. The writer is opened first, so
    ''' the old file is already emptied even if a later step throws.
    ''' </summary>
    Public Shared Sub etiketdosyaguvenasa()
        Dim SW As StreamWriter
        SW = New StreamWriter(Cls_Mikro.path & "\LANDEVIK.PRN")
        ' The replacements are written back into the shared Cls_Mikro fields, so any code that
        ' later reads the name, address or district and city sees the ASCII forms. As in
        ' YaziciyaGonder, only upper-case letters are mapped.
        Cls_Mikro.guvenasacariisim = Replace(Cls_Mikro.guvenasacariisim, "İ", "I")
        Cls_Mikro.guvenasacariisim = Replace(Cls_Mikro.guvenasacariisim, "Ğ", "G")
        Cls_Mikro.guvenasacariisim = Replace(Cls_Mikro.guvenasacariisim, "Ü", "U")
        Cls_Mikro.guvenasacariisim = Replace(Cls_Mikro.guvenasacariisim, "Ş", "S")
        Cls_Mikro.guvenasacariisim = Replace(Cls_Mikro.guvenasacariisim, "Ç", "C")
        Cls_Mikro.guvenasacariisim = Replace(Cls_Mikro.guvenasacariisim, "Ö", "O")
        Cls_Mikro.guvenasacariadres = Replace(Cls_Mikro.guvenasacariadres, "İ", "I")
        Cls_Mikro.guvenasacariadres = Replace(Cls_Mikro.guvenasacariadres, "Ğ", "G")
        Cls_Mikro.guvenasacariadres = Replace(Cls_Mikro.guvenasacariadres, "Ü", "U")
        Cls_Mikro.guvenasacariadres = Replace(Cls_Mikro.guvenasacariadres, "Ş", "S")
        Cls_Mikro.guvenasacariadres = Replace(Cls_Mikro.guvenasacariadres, "Ç", "C")
        Cls_Mikro.guvenasacariadres = Replace(Cls_Mikro.guvenasacariadres, "Ö", "O")
        Cls_Mikro.guvenasacariilceil = Replace(Cls_Mikro.guvenasacariilceil, "İ", "I")
        Cls_Mikro.guvenasacariilceil = Replace(Cls_Mikro.guvenasacariilceil, "Ğ", "G")
        Cls_Mikro.guvenasacariilceil = Replace(Cls_Mikro.guvenasacariilceil, "Ü", "U")
        Cls_Mikro.guvenasacariilceil = Replace(Cls_Mikro.guvenasacariilceil, "Ş", "S")
        Cls_Mikro.guvenasacariilceil = Replace(Cls_Mikro.guvenasacariilceil, "Ç", "C")
        Cls_Mikro.guvenasacariilceil = Replace(Cls_Mikro.guvenasacariilceil, "Ö", "O")
        SW.WriteLine("N")
        SW.WriteLine("Q900,01+0")
        SW.WriteLine("q1000")
        SW.WriteLine("S2")
        SW.WriteLine("D8")
        SW.WriteLine("ZT,")
        SW.WriteLine("TTh:m:s:,+")
        SW.WriteLine("TDy2.mn.dd")
        SW.WriteLine("A800,700,2,2,2,2,N,""GONDEREN : """)
        SW.WriteLine("A800,650,2,2,2,2,N,""LANDEVIK GAYRIMENKUL INSAAT""")
        SW.WriteLine("A800,600,2,2,2,2,N,""ALIM SATIM VE TAAHHUT LTD.STI""")

        SW.WriteLine("A800,600,2,2,2,2,N,"" """)
        SW.WriteLine("A800,600,2,2,2,2,N,"" """)

        SW.WriteLine("A800,300,2,2,2,2,N,""ALICI : """)
        ' The recipient name is written in full with no length limit, unlike the address and
        ' district lines below.
        SW.WriteLine("A800,200,2,2,2,2,N,""" & Cls_Mikro.guvenasacariisim & """")
        ' The address is split into two 30-character lines. A 45-character address gives
        ' characters 1 to 30 and 31 to 45, and anything after character 60 is not printed. The
        ' district and city go on the line below.
        SW.WriteLine("A800,150,2,2,2,2,N,""" & Mid(Cls_Mikro.guvenasacariadres, 1, 30) & """")
        Try
            ' Mid returns an empty string when the start is past the end of the text, so a
            ' 20-character address writes this field with empty quotes instead of failing.
            SW.WriteLine("A800,100,2,2,2,2,N,""" & Mid(Cls_Mikro.guvenasacariadres, 31, 30) & """")
        Catch ex As Exception
        End Try
        Try
            ' The district and city value is cut at 30 characters, so a 35-character value prints
            ' only its first 30.
            SW.WriteLine("A800,50,2,2,2,2,N,""" & Mid(Cls_Mikro.guvenasacariilceil, 1, 30) & """")
        Catch ex As Exception
        End Try
        SW.WriteLine("FE")
        SW.WriteLine("P1")
        SW.Close()
        SW = Nothing
        GC.Collect()
    End Sub
    Public Shared Sub etiketbasixrivik(ByVal etiket, ByVal etiketmiktari, ByVal etiketstokadi, ByVal mensei, ByVal birimfiyati)
    End Sub
    Public Shared Sub yazdir(ByVal barkod, ByVal stokadi, ByVal fiyat, ByVal mensei, ByVal fid_tarih, ByVal birim_fiyat, ByVal etiketTip)
    End Sub
    ''' <summary>
    ''' Uses the same keep-or-create rule and file names as the other two template builders. Its RAF
    ''' template, however, uses a different command format and has no barcode choice by stock code
    ''' length.
    ''' </summary>
    Public Shared Sub etiketdosyaargox(ByVal etiket)

        Dim etkturu As String
        If etiket = "URUN" Then
            If File.Exists(Cls_Mikro.path & "\urun.prn") Then
                Dim SR As StreamReader
                SR = New StreamReader(Cls_Mikro.path & "\urun.prn")
                etkturu = SR.ReadLine()
                SR.Close()
            Else
                Dim SW As StreamWriter
                Dim i As Integer
                Dim c As Integer
                c = 1
                c = Val(InputBox("Basılacak Etiket Sayısı", "MITATEC GRUP", 1, 200, 200))
                If c < 1 Then Exit Sub
                SW = New StreamWriter(Cls_Mikro.path & "\urun.prn")
                For i = 1 To c
                Next i
                SW.Close()
                SW = Nothing
            End If
        ElseIf etiket = "RAF" Then
            If File.Exists(Cls_Mikro.path & "\raf.prn") Then
                Dim SR As StreamReader
                SR = New StreamReader(Cls_Mikro.path & "\raf.prn")
                etkturu = SR.ReadLine()
                SR.Close()
            Else
                Dim SW As StreamWriter
                SW = New StreamWriter(Cls_Mikro.path & "\raf.prn")
                ' Chr(2) is the ASCII STX control character and starts each of these two lines.
                ' The rest of each line is fixed command text.
                SW.WriteLine("" & Chr(2) & "KI70")
                SW.WriteLine("" & Chr(2) & "L")
                SW.WriteLine("D11")
                SW.WriteLine("H13")
                SW.WriteLine("151100000800010" & ControlChars.Quote & "@STOKADI1@" & ControlChars.Quote)
                SW.WriteLine("1F6204000200035" & ControlChars.Quote & "@BARKOD@" & ControlChars.Quote)
                ' The closing "" inside the literal is a single quote mark, the same character
                ' ControlChars.Quote supplies on the other lines, so the field is still closed.
                SW.WriteLine("161200000100040" & ControlChars.Quote & "@FIYAT@ TL.""")
                SW.WriteLine("111200000000200" & ControlChars.Quote & "K.D.V. DAHILDIR." & ControlChars.Quote)
                SW.WriteLine("111200000000015" & ControlChars.Quote & "@SIRKETADI@" & ControlChars.Quote)
                SW.WriteLine("E")
                SW.Close()
                SW = Nothing
            End If
        End If
        GC.Collect()
    End Sub
End Class
