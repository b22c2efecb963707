' Stand-in for the SQL Server that holds the accounting database: a TDS 7.4 server on 127.0.0.1
' (PRELOGIN without encryption, LOGIN7, MARS, SQLBatch, RPC sp_executesql) that hands each
' statement, its parameters bound by name, on to SQLite through Mono.Data.Sqlite.
' Arguments: port, database file (made from schema.sql beside this program when missing).
Module Sunucu
    Private veritabani As SqliteConnection
    Private ReadOnly kilit As New Object()
    ' SQL_Latin1_General_CP1_CI_AS
    Private ReadOnly harmanlama As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub Main(ByVal args As String())
        Dim dosya As String = Path.GetFullPath(args(1))
        veritabani = New SqliteConnection("Data Source=" & dosya & ";Version=3")
        veritabani.Open()
        Using komut As New SqliteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")), veritabani)
            komut.ExecuteNonQuery()
        End Using
        ' dbo.STOKLAR and STOKLAR name one table.
        Using komut As New SqliteCommand("ATTACH DATABASE @dosya AS dbo", veritabani)
            komut.Parameters.AddWithValue("@dosya", dosya)
            komut.ExecuteNonQuery()
        End Using
        Dim dinleyici As New TcpListener(Net.IPAddress.Loopback, CInt(args(0)))
        dinleyici.Start()
        Console.WriteLine("dinleniyor 127.0.0.1:" & args(0))
        Do
            Dim istemci As TcpClient = dinleyici.AcceptTcpClient()
            Dim oturum As New Baglanti(istemci.GetStream())
            Dim is_ As New Threading.Thread(AddressOf oturum.Calis)
            is_.IsBackground = True
            is_.Start()
        Loop
    End Sub

    ''' <summary>
    ''' One client connection; with MARS its TDS packets travel in SMP frames, one session per SID.
    ''' </summary>
    Private Class Baglanti
        Private ReadOnly akis As NetworkStream
        Private ReadOnly mesajlar As New Dictionary(Of Integer, MemoryStream)
        Private ReadOnly siralar As New Dictionary(Of Integer, UInteger)
        Private istemcisira As UInteger

        Public Sub New(ByVal akis As NetworkStream)
            Me.akis = akis
        End Sub

        Public Sub Calis()
            Try
                Do
                    Dim ilk As Byte() = Oku(1)
                    If ilk(0) = &H53 Then
                        ' SMP header: SMID, FLAGS, SID, LENGTH, SEQNUM, WNDW (little-endian).
                        Dim baslik As Byte() = Oku(15)
                        Dim bayrak As Byte = baslik(0)
                        Dim sid As Integer = BitConverter.ToUInt16(baslik, 1)
                        Dim uzunluk As Integer = BitConverter.ToInt32(baslik, 3)
                        istemcisira = BitConverter.ToUInt32(baslik, 7)
                        If bayrak = &H1 Then siralar(sid) = 0
                        If bayrak = &H8 Then
                            Dim paket As Byte() = Oku(uzunluk - 16)
                            PaketAl(sid, paket)
                        End If
                    Else
                        Dim baslik As Byte() = Oku(7)
                        Dim uzunluk As Integer = baslik(1) * 256 + baslik(2)
                        Dim paket(uzunluk - 1) As Byte
                        paket(0) = ilk(0)
                        Array.Copy(baslik, 0, paket, 1, 7)
                        Array.Copy(Oku(uzunluk - 8), 0, paket, 8, uzunluk - 8)
                        PaketAl(-1, paket)
                    End If
                Loop
            Catch ex As EndOfStreamException
            Catch ex As IOException
            End Try
            akis.Close()
        End Sub

        Private Function Oku(ByVal adet As Integer) As Byte()
            Dim tampon(adet - 1) As Byte
            Dim okunan As Integer = 0
            While okunan < adet
                Dim n As Integer = akis.Read(tampon, okunan, adet - okunan)
                If n = 0 Then Throw New EndOfStreamException()
                okunan += n
            End While
            Return tampon
        End Function

        ' Collects the packets of one message; the last one carries status bit 0x01.
        Private Sub PaketAl(ByVal sid As Integer, ByVal paket As Byte())
            If Not mesajlar.ContainsKey(sid) Then mesajlar(sid) = New MemoryStream()
            mesajlar(sid).Write(paket, 8, paket.Length - 8)
            If (paket(1) And &H1) = 0 Then
                If sid >= 0 Then Gonder(sid, &H2, New Byte() {})
                Exit Sub
            End If
            Dim govde As Byte() = mesajlar(sid).ToArray()
            mesajlar.Remove(sid)
            Dim cevap As New MemoryStream()
            Select Case paket(0)
                Case &H12 : cevap = OnGiris(govde)
                Case &H10 : cevap = Giris(govde)
                Case &H1 : Komut(Encoding.Unicode.GetString(govde, BasliklarSonu(govde), govde.Length - BasliklarSonu(govde)), New Dictionary(Of String, Object), False, cevap)
                Case &H3 : Rpc(govde, cevap)
                Case &H6 : Bitir(cevap, &HFD, &H20, 0, 0)
                ' Every other packet type, transaction manager requests among them, is refused
                ' with an ERROR and DONE here, while SQL Server carries such requests out.
                Case Else : Hata(cevap, "desteklenmeyen paket " & paket(0), &HFD)
            End Select
            Yolla(sid, cevap.ToArray())
        End Sub

        ' Splits the answer into TDS packets (type 0x04) and, with MARS, wraps each in SMP DATA.
        Private Sub Yolla(ByVal sid As Integer, ByVal veri As Byte())
            Dim konum As Integer = 0
            Do
                Dim parca As Integer = Math.Min(4088, veri.Length - konum)
                Dim paket(parca + 7) As Byte
                paket(0) = &H4
                paket(1) = If(konum + parca >= veri.Length, CByte(1), CByte(0))
                paket(2) = CByte((parca + 8) >> 8)
                paket(3) = CByte((parca + 8) And &HFF)
                paket(6) = 1
                Array.Copy(veri, konum, paket, 8, parca)
                If sid >= 0 Then
                    Gonder(sid, &H8, paket)
                Else
                    akis.Write(paket, 0, paket.Length)
                End If
                konum += parca
            Loop While konum < veri.Length
        End Sub

        Private Sub Gonder(ByVal sid As Integer, ByVal bayrak As Byte, ByVal paket As Byte())
            If bayrak = &H8 Then siralar(sid) = siralar(sid) + 1UI
            Dim cerceve As New MemoryStream()
            cerceve.WriteByte(&H53)
            cerceve.WriteByte(bayrak)
            cerceve.Write(BitConverter.GetBytes(CUShort(sid)), 0, 2)
            cerceve.Write(BitConverter.GetBytes(paket.Length + 16), 0, 4)
            cerceve.Write(BitConverter.GetBytes(siralar(sid)), 0, 4)
            ' Keeps the client's window open.
            cerceve.Write(BitConverter.GetBytes(istemcisira + 16UI), 0, 4)
            cerceve.Write(paket, 0, paket.Length)
            akis.Write(cerceve.ToArray(), 0, CInt(cerceve.Length))
        End Sub
    End Class

    Private Function OnGiris(ByVal govde As Byte()) As MemoryStream
        ' The client's MARS option decides ours.
        Dim mars As Byte = 0
        Dim i As Integer = 0
        While govde(i) <> &HFF
            If govde(i) = 4 Then mars = govde(govde(i + 1) * 256 + govde(i + 2))
            i += 5
        End While
        ' Encryption is always answered as not supported, so the connection stays in plain text
        ' even where SQL Server would offer or require TLS, and the version bytes are fixed.
        Dim secenekler As Byte()() = {New Byte() {15, 0, 7, 208, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {mars}}
        Dim cevap As New MemoryStream()
        Dim konum As Integer = secenekler.Length * 5 + 1
        For j As Integer = 0 To secenekler.Length - 1
            cevap.Write(New Byte() {CByte(j), CByte(konum >> 8), CByte(konum And &HFF), 0, CByte(secenekler(j).Length)}, 0, 5)
            konum += secenekler(j).Length
        Next
        cevap.WriteByte(&HFF)
        For Each secenek In secenekler
            cevap.Write(secenek, 0, secenek.Length)
        Next
        Return cevap
    End Function

    Private Function Giris(ByVal govde As Byte()) As MemoryStream
        Dim cevap As New MemoryStream()
        Dim ad As Byte() = BVarchar("pda SQL stand-in")
        Dim ack As New MemoryStream()
        ack.WriteByte(1)
        ack.Write(New Byte() {&H74, 0, 0, &H4}, 0, 4)
        ack.Write(ad, 0, ad.Length)
        ack.Write(New Byte() {15, 0, 7, 208}, 0, 4)
        Jeton(cevap, &HAD, ack.ToArray())
        ' ENVCHANGE: the database LOGIN7 names, and the collation string parameters are sent in.
        Dim vt As String = Encoding.Unicode.GetString(govde, BitConverter.ToUInt16(govde, 68), BitConverter.ToUInt16(govde, 70) * 2)
        Dim degisim As New MemoryStream()
        degisim.WriteByte(1)
        Dim yeni As Byte() = BVarchar(vt)
        degisim.Write(yeni, 0, yeni.Length)
        degisim.WriteByte(0)
        Jeton(cevap, &HE3, degisim.ToArray())
        Jeton(cevap, &HE3, New Byte() {7, 5, harmanlama(0), harmanlama(1), harmanlama(2), harmanlama(3), harmanlama(4), 0})
        Bitir(cevap, &HFD, 0, 0, 0)
        Return cevap
    End Function

    Private Function BasliklarSonu(ByVal govde As Byte()) As Integer
        Return BitConverter.ToInt32(govde, 0)
    End Function

    ' RPC: sp_executesql (id 10, or by name) with the statement, its declarations, then the values.
    Private Sub Rpc(ByVal govde As Byte(), ByVal cevap As MemoryStream)
        Dim i As Integer = BasliklarSonu(govde)
        If BitConverter.ToUInt16(govde, i) = &HFFFF Then
            i += 4
        Else
            i += 2 + BitConverter.ToUInt16(govde, i) * 2
        End If
        i += 2
        Dim degerler As New List(Of KeyValuePair(Of String, Object))
        While i < govde.Length
            Dim ad As String = Encoding.Unicode.GetString(govde, i + 1, govde(i) * 2)
            i += 1 + govde(i) * 2 + 1
            degerler.Add(New KeyValuePair(Of String, Object)(ad, Deger(govde, i)))
        End While
        Dim parametreler As New Dictionary(Of String, Object)
        ' Only the values from the third parameter on are bound, by name; the declaration list in
        ' the second is never read, so unlike sp_executesql on SQL Server no declared type or
        ' length is applied and no OUTPUT value is sent back.
        For j As Integer = 2 To degerler.Count - 1
            parametreler(degerler(j).Key) = degerler(j).Value
        Next
        If Komut(degerler(0).Value, parametreler, True, cevap) Then
            Jeton(cevap, &H79, New Byte() {}, False)
            cevap.Write(BitConverter.GetBytes(0), 0, 4)
            Bitir(cevap, &HFE, 0, &HE0, 0)
        End If
    End Sub

    ' One parameter value by its TYPE_INFO: NVARCHAR (possibly PLP), INTN, FLTN, BITN.
    Private Function Deger(ByVal govde As Byte(), ByRef i As Integer) As Object
        Dim tip As Byte = govde(i)
        Select Case tip
            Case &HE7
                Dim enbuyuk As Integer = BitConverter.ToUInt16(govde, i + 1)
                i += 3 + 5
                If enbuyuk = &HFFFF Then
                    Dim toplam As ULong = BitConverter.ToUInt64(govde, i)
                    i += 8
                    If toplam = ULong.MaxValue Then Return DBNull.Value
                    Dim metin As New MemoryStream()
                    Do
                        Dim parca As Integer = BitConverter.ToInt32(govde, i)
                        i += 4
                        If parca = 0 Then Exit Do
                        metin.Write(govde, i, parca)
                        i += parca
                    Loop
                    Return Encoding.Unicode.GetString(metin.ToArray())
                End If
                Dim uzunluk As Integer = BitConverter.ToUInt16(govde, i)
                i += 2
                If uzunluk = &HFFFF Then Return DBNull.Value
                i += uzunluk
                Return Encoding.Unicode.GetString(govde, i - uzunluk, uzunluk)
            Case &H26, &H6D, &H68
                Dim uzunluk As Integer = govde(i + 2)
                i += 3 + uzunluk
                Dim b As Integer = i - uzunluk
                If uzunluk = 0 Then Return DBNull.Value
                If tip = &H6D Then Return If(uzunluk = 8, BitConverter.ToDouble(govde, b), CDbl(BitConverter.ToSingle(govde, b)))
                Select Case uzunluk
                    Case 1 : Return CLng(govde(b))
                    Case 2 : Return CLng(BitConverter.ToInt16(govde, b))
                    Case 4 : Return CLng(BitConverter.ToInt32(govde, b))
                    Case Else : Return BitConverter.ToInt64(govde, b)
                End Select
        End Select
        Throw New NotSupportedException("desteklenmeyen parametre tipi " & tip)
    End Function

    ' Runs one statement on SQLite and writes its answer; False when it failed (ERROR written).
    Private Function Komut(ByVal sql As String, ByVal parametreler As Dictionary(Of String, Object), ByVal rpc As Boolean, ByVal cevap As MemoryStream) As Boolean
        Dim bitis As Byte = If(rpc, CByte(&HFF), CByte(&HFD))
        Dim durum As Short = If(rpc, &H11S, &H10S)
        ' All connections share one SQLite connection, and this lock runs one statement at a time,
        ' where SQL Server runs sessions side by side.
        SyncLock kilit
            Try
                ' The text goes to SQLite as it is, so a T-SQL form that SQLite does not accept
                ' fails with SQLite's message instead of running as on SQL Server.
                Using komut_ As New SqliteCommand(sql, veritabani)
                    For Each p In parametreler
                        komut_.Parameters.AddWithValue(p.Key, p.Value)
                    Next
                    Using okuyucu As SqliteDataReader = komut_.ExecuteReader()
                        If okuyucu.FieldCount = 0 Then
                            Bitir(cevap, bitis, durum, &HC3, okuyucu.RecordsAffected)
                            Return True
                        End If
                        Dim satirlar As New List(Of Object())
                        While okuyucu.Read()
                            Dim satir(okuyucu.FieldCount - 1) As Object
                            okuyucu.GetValues(satir)
                            satirlar.Add(satir)
                        End While
                        Sonuc(cevap, okuyucu, satirlar)
                        Bitir(cevap, bitis, durum, &HC1, satirlar.Count)
                    End Using
                End Using
                Return True
            Catch ex As Exception
                Hata(cevap, ex.Message, If(rpc, CByte(&HFE), CByte(&HFD)))
                Return False
            End Try
        End SyncLock
    End Function

    ' COLMETADATA and ROWs: INTN 8 for whole numbers, FLTN 8 for reals, NVARCHAR for the rest.
    Private Sub Sonuc(ByVal cevap As MemoryStream, ByVal okuyucu As SqliteDataReader, ByVal satirlar As List(Of Object()))
        Dim sayi As Integer = okuyucu.FieldCount
        Dim tipler(sayi - 1) As Byte
        ' Column types come from the returned values, not from the table: whole numbers always go
        ' out as bigint, reals as float, and all else, dates and binary included, as
        ' nvarchar(4000); a column with no non-null value goes out as nvarchar, where SQL Server
        ' sends each column's declared type.
        For k As Integer = 0 To sayi - 1
            tipler(k) = 0
            For Each satir In satirlar
                Dim d As Object = satir(k)
                If TypeOf d Is String OrElse TypeOf d Is Byte() OrElse TypeOf d Is DateTime Then
                    tipler(k) = &HE7
                ElseIf (TypeOf d Is Double OrElse TypeOf d Is Single OrElse TypeOf d Is Decimal) AndAlso tipler(k) <> &HE7 Then
                    tipler(k) = &H6D
                ElseIf Not IsDBNull(d) AndAlso tipler(k) = 0 Then
                    tipler(k) = &H26
                End If
            Next
            If tipler(k) = 0 Then tipler(k) = &HE7
        Next
        cevap.WriteByte(&H81)
        cevap.Write(BitConverter.GetBytes(CUShort(sayi)), 0, 2)
        For k As Integer = 0 To sayi - 1
            cevap.Write(New Byte() {0, 0, 0, 0, 1, 0, tipler(k)}, 0, 7)
            If tipler(k) = &HE7 Then
                cevap.Write(BitConverter.GetBytes(CUShort(8000)), 0, 2)
                cevap.Write(harmanlama, 0, 5)
            Else
                cevap.WriteByte(8)
            End If
            Dim ad As Byte() = BVarchar(okuyucu.GetName(k))
            cevap.Write(ad, 0, ad.Length)
        Next
        For Each satir In satirlar
            cevap.WriteByte(&HD1)
            For k As Integer = 0 To sayi - 1
                Dim d As Object = satir(k)
                If tipler(k) = &HE7 Then
                    If IsDBNull(d) Then
                        cevap.Write(New Byte() {&HFF, &HFF}, 0, 2)
                    Else
                        Dim metin As Byte() = Encoding.Unicode.GetBytes(If(TypeOf d Is Double, CDbl(d).ToString(Globalization.CultureInfo.InvariantCulture), d.ToString()))
                        cevap.Write(BitConverter.GetBytes(CUShort(metin.Length)), 0, 2)
                        cevap.Write(metin, 0, metin.Length)
                    End If
                ElseIf IsDBNull(d) Then
                    cevap.WriteByte(0)
                Else
                    cevap.WriteByte(8)
                    If tipler(k) = &H6D Then
                        cevap.Write(BitConverter.GetBytes(CDbl(d)), 0, 8)
                    Else
                        cevap.Write(BitConverter.GetBytes(CLng(d)), 0, 8)
                    End If
                End If
            Next
        Next
    End Sub

    ' ERROR (class 16) with SQLite's message, then DONE with DONE_ERROR.
    Private Sub Hata(ByVal cevap As MemoryStream, ByVal mesaj As String, ByVal bitis As Byte)
        Dim hata_ As New MemoryStream()
        hata_.Write(BitConverter.GetBytes(50000), 0, 4)
        hata_.WriteByte(1)
        hata_.WriteByte(16)
        Dim metin As Byte() = Encoding.Unicode.GetBytes(mesaj)
        hata_.Write(BitConverter.GetBytes(CUShort(mesaj.Length)), 0, 2)
        hata_.Write(metin, 0, metin.Length)
        Dim sunucu As Byte() = BVarchar("pda")
        hata_.Write(sunucu, 0, sunucu.Length)
        hata_.WriteByte(0)
        hata_.Write(BitConverter.GetBytes(1), 0, 4)
        Jeton(cevap, &HAA, hata_.ToArray())
        Bitir(cevap, bitis, 2, &HC1, 0)
    End Sub

    Private Sub Bitir(ByVal cevap As MemoryStream, ByVal jeton_ As Byte, ByVal durum As Short, ByVal komut_ As Short, ByVal adet As Long)
        cevap.WriteByte(jeton_)
        cevap.Write(BitConverter.GetBytes(durum), 0, 2)
        cevap.Write(BitConverter.GetBytes(komut_), 0, 2)
        cevap.Write(BitConverter.GetBytes(Math.Max(adet, 0L)), 0, 8)
    End Sub

    Private Sub Jeton(ByVal cevap As MemoryStream, ByVal jeton_ As Byte, ByVal veri As Byte(), Optional ByVal uzunluklu As Boolean = True)
        cevap.WriteByte(jeton_)
        If uzunluklu Then cevap.Write(BitConverter.GetBytes(CUShort(veri.Length)), 0, 2)
        cevap.Write(veri, 0, veri.Length)
    End Sub

    Private Function BVarchar(ByVal metin As String) As Byte()
        Dim b As Byte() = Encoding.Unicode.GetBytes(metin)
        Dim sonuc(b.Length) As Byte
        sonuc(0) = CByte(metin.Length)
        Array.Copy(b, 0, sonuc, 1, b.Length)
        Return sonuc
    End Function
End Module
