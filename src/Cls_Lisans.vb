Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Text


''' <summary>
''' Cls_Lisans is the client side of a remote licensing and settings service. Api_Veri_Gonder
''' carries all service traffic: it AES-CBC encrypts "app~~payload" with the shared key and IV,
''' posts it to Cls_Mikro.mitatec_api_adres plus an operation name, and decrypts the reply. That
''' address is set first by fetching a remote string, decrypting it and reordering its characters,
''' with a stored parameter as fallback. sifrem runs the startup sequence: it resolves the address,
''' computes a device-specific code, asks for the license status, and then exits, checks the stored
''' code, or saves it and runs the version check.
''' </summary>
Public Class Cls_Lisans
    ''' <summary>
    ''' Key and IV are used as the UTF-8 bytes of these strings. RijndaelManaged accepts only 16, 24
    ''' or 32 key bytes and, at its default block size, 16 IV bytes; anything else makes both AES
    ''' helpers return their "hata" text.
    ''' </summary>
    Private Shared Lisans_key As String = "KEY_PLACEHOLDER_"
    Private Shared Lisans_vector As String = "IV_PLACEHOLDER__"

    ''' <summary>
    ''' Sets the service address in the same way as the start of sifrem. On any exception it falls
    ''' back to the configured parameter.
    ''' </summary>
    Public Shared Sub Api_Lisans_IP_Kontrol()
        Try
            Dim src As Object = AES_Sifre_Ac(Cls_Mikro.getSrc("http://lisans.example/yazilim/ip"), Lisans_key, Lisans_vector)
            Dim aradeger As String = Convert.ToString(src)
            ' The full copy keeps positions 3, 7, 11 and 15 onward unchanged. Fewer than 15
            ' characters throws IndexOutOfRange, which leads to the fallback address.
            Dim chars() As Char = aradeger.ToCharArray()
            Dim valueAsChars(chars.Length - 1) As Char
            Array.Copy(chars, valueAsChars, chars.Length)
            ' Both eight-character groups are permuted the same way, with source offsets
            ' 2,5,0,_,6,1,4,_. Example: "abcdefghijklmno" becomes "cfadgbehknilojm".
            valueAsChars(0) = chars(2)
            valueAsChars(1) = chars(5)
            valueAsChars(2) = chars(0)
            valueAsChars(4) = chars(6)
            valueAsChars(5) = chars(1)
            valueAsChars(6) = chars(4)
            valueAsChars(8) = chars(10)
            valueAsChars(9) = chars(13)
            valueAsChars(10) = chars(8)
            valueAsChars(12) = chars(14)
            valueAsChars(13) = chars(9)
            valueAsChars(14) = chars(12)
            Dim newStr As String = New String(valueAsChars)
            ' The trailing slash matters because Api_Veri_Gonder appends the operation name
            ' directly to this address.
            Cls_Mikro.mitatec_api_adres = "http://" & newStr & ":1176/"
        Catch ex As Exception
            Cls_Mikro.mitatec_api_adres = Cls_Mikro.param_mitatecapiadres
        End Try
    End Sub

    ''' <summary>
    ''' Sends device id, device number and identity number, then parses the first "~"-separated
    ''' field of the reply as an integer. Any exception, including a non-numeric first field, yields
    ''' -1, and sifrem treats that as the offline case.
    ''' </summary>
    Public Shared Function Api_Lisans_Kontrol(deviceid)
        Dim sonuc As Integer = -1
        Try
            Dim degerler() As String = (Api_Veri_Gonder("LisansKontrol", deviceid & "~~" & Cls_Mikro.param_cihazno & "~~" & Cls_Mikro.param_tckimlikno, "PDA")).ToString.Split("~")
            sonuc = CInt(degerler(0))
        Catch ex As Exception
            sonuc = -1
        End Try
        Return sonuc
    End Function

    Public Shared Sub Api_Versiyon_Kontrolu()
        Dim gonderilenveri, gelenveri As String
        gonderilenveri = "VersiyonKontrol"
        ' The reply's "~~" separators are collapsed to "~" so that single-tilde indexes work.
        ' Field 0 is the update flag, 2 the download URL, 3 the release notes and 4 the mandatory
        ' marker. Example: "1~~a~~url~~notes~~1" becomes "1~a~url~notes~1".
        gelenveri = Replace(Api_Veri_Gonder(gonderilenveri, Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString & "~~" & Cls_Mikro.param_tckimlikno & "~~" & Cls_Mikro.param_cihazno, "PDA"), "~~", "~")
        If gelenveri.Split("~")(0) = "1" Then
            ' The mandatory branch downloads without asking. The else branch below asks the user
            ' first.
            If (gelenveri.Split("~")(4) & Chr(13)) = 1 Then
                Cls_Mikro.mesajhata("Zorunlu Güncelleme Bulundu, İndiriliyor..." & Chr(13) & "Yenilikler : " & Chr(13) & gelenveri.Split("~")(3))
                Dim request As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(gelenveri.Split("~")(2))
                Dim response As System.Net.HttpWebResponse = request.GetResponse()
                Dim sReader As System.IO.Stream = response.GetResponseStream()
                ' VB array bounds are inclusive, so the buffer starts at 10,000,001 bytes.
                ' iBytesRead tracks the real length, and reading stops when Read returns 0.
                Dim Buffer() As Byte = New [Byte](10000000) {}
                Dim iBytesToRead As Integer = Buffer.Length
                Dim iBytesRead As Integer = 0
                While iBytesToRead > 0
                    Dim iRead As Integer = sReader.Read(Buffer, iBytesRead, iBytesToRead)
                    If iRead = 0 Then
                        Exit While
                    End If
                    iBytesRead += iRead
                    iBytesToRead -= iRead
                    ' When the buffer is full it doubles and keeps its contents. Example: after
                    ' 10,000,001 bytes the buffer grows to 20,000,002, and 10,000,001 bytes are
                    ' free again.
                    If iBytesToRead = 0 Then ReDim Preserve Buffer(2 * Buffer.Length - 1) : iBytesToRead = Buffer.Length - iBytesRead
                End While
                System.IO.File.Delete("update.exe")
                ' FileMode.Create overwrites any existing update.exe. Only the first iBytesRead
                ' bytes of the buffer are written.
                Dim fstream As New System.IO.FileStream(Cls_Mikro.path + "\update.exe", System.IO.FileMode.Create, System.IO.FileAccess.Write)
                fstream.Write(Buffer, 0, iBytesRead)
                sReader.Close()
                fstream.Close()
                Dim psi As New System.Diagnostics.ProcessStartInfo()
                psi.FileName = Cls_Mikro.path + "\update.exe"
                ' The downloaded executable is started and not awaited, and the application then
                ' exits.
                System.Diagnostics.Process.Start(psi)
                System.Windows.Forms.Application.Exit()
            Else
                ' The optional update follows the same download, launch and exit steps, but only
                ' when the user answers Yes.
                Dim secim As Object = Cls_Mikro.mesajsoru("Güncel Versiyon Bulundu. İndirilsin mi?" & Chr(13) & "Yenilikler : " & Chr(13) & gelenveri.Split("~")(3))
                If secim = MsgBoxResult.Yes Then
                    Dim request As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(gelenveri.Split("~")(2))
                    Dim response As System.Net.HttpWebResponse = request.GetResponse()
                    Dim sReader As System.IO.Stream = response.GetResponseStream()
                    Dim Buffer() As Byte = New [Byte](10000000) {}
                    Dim iBytesToRead As Integer = Buffer.Length
                    Dim iBytesRead As Integer = 0
                    While iBytesToRead > 0
                        Dim iRead As Integer = sReader.Read(Buffer, iBytesRead, iBytesToRead)
                        If iRead = 0 Then
                            Exit While
                        End If
                        iBytesRead += iRead
                        iBytesToRead -= iRead
                        If iBytesToRead = 0 Then ReDim Preserve Buffer(2 * Buffer.Length - 1) : iBytesToRead = Buffer.Length - iBytesRead
                    End While
                    System.IO.File.Delete("update.exe")
                    Dim fstream As New System.IO.FileStream(Cls_Mikro.path + "\update.exe", System.IO.FileMode.Create, System.IO.FileAccess.Write)
                    fstream.Write(Buffer, 0, iBytesRead)
                    sReader.Close()
                    fstream.Close()
                    Dim psi As New System.Diagnostics.ProcessStartInfo()
                    psi.FileName = Cls_Mikro.path + "\update.exe"
                    System.Diagnostics.Process.Start(psi)
                    System.Windows.Forms.Application.Exit()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reports the device and the running assembly version to the service. The decrypted reply is
    ''' returned unparsed.
    ''' </summary>
    Public Shared Function Api_Versiyon_Guncelle(deviceid)
        Return Api_Veri_Gonder("VersiyonGuncelle", deviceid & "~~" & Cls_Mikro.param_cihazno & "~~" & Cls_Mikro.param_tckimlikno & "~~" & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString, "PDA")
    End Function

    ''' <summary>
    ''' Returns the raw decrypted settings reply. Callers must split the "~~" fields themselves.
    ''' </summary>
    Public Shared Function Api_Ayar_Getir()
        Dim gelen = Api_Veri_Gonder("AyarGetir", Cls_Mikro.param_cihazno & "~~" & Cls_Mikro.param_tckimlikno, "PDA")
        Return gelen
    End Function

    Public Shared Function Api_Ayar_Yaz() As Object
        ' Each setting is a positional "~~"-separated field, so inserting or moving a value shifts
        ' every later field. Literal fields such as "3" and "H" hold fixed positions in the
        ' record.
        Dim gelen As Object = Cls_Mikro.param_tckimlikno & "-" & Cls_Mikro.param_cihazno & "~~MITATEC GRUP~~1.1.1.1~~" & Cls_Mikro.param_tckimlikno & " ~~" & Cls_Mikro.param_calismamodu & "~~" & Cls_Mikro.param_myedb1 & "~~" & Cls_Mikro.param_sirketadi & "~~" & Cls_Mikro.param_evrakyazici1 & "~~" & Cls_Mikro.param_etiketyazici & "~~" & Cls_Mikro.param_etikettipi & "~~" & Cls_Mikro.param_etiketdefault & "~~" & Cls_Mikro.param_kagittipi & "~~" & Cls_Mikro.param_aracplaka & "~~" & Cls_Mikro.param_sabitfiyatgetir & "~~" & Cls_Mikro.param_standartmaliyetdegistir & "~~" & Cls_Mikro.param_otosipariskapat & "~~" & Cls_Mikro.param_eksistokkontrolu & "~~" & Cls_Mikro.param_kdvdahil & "~~" & Cls_Mikro.param_depomiktarigoster & "~~" & Cls_Mikro.param_cikisdepo & "~~" & Cls_Mikro.param_fiyatkodu & "~~" & Cls_Mikro.param_fiyatkodu2 & "~~" & Cls_Mikro.param_fiyat2uygulama & "~~" & Cls_Mikro.param_cihazno & "~~" & Cls_Mikro.param_plasiyerkodu & "~~" & Cls_Mikro.param_sifre & "~~3~~" & Cls_Mikro.param_aramaaktif & "~~" & Cls_Mikro.param_stok & "~~" & Cls_Mikro.param_cari & "~~" & Cls_Mikro.param_barkod & "~~" & Cls_Mikro.param_deposiparis & "~~" & Cls_Mikro.param_depodonus & "~~" & Cls_Mikro.param_carisiparis & "~~" & Cls_Mikro.param_carisiparis & "~~" & Cls_Mikro.param_profsiparis & "~~" & Cls_Mikro.param_alisirsaliyesi & "~~" & Cls_Mikro.param_satisirsaliyesi & "~~" & Cls_Mikro.param_alisfaturasi & "~~" & Cls_Mikro.param_satisfaturasi & "~~" & Cls_Mikro.param_iadesatis & "~~" & Cls_Mikro.param_iadealis & "~~" & Cls_Mikro.param_tahsilat & "~~" & Cls_Mikro.param_deposevk & "~~" & Cls_Mikro.param_depodegis & "~~" & Cls_Mikro.param_deposayim & "~~" & Cls_Mikro.param_etiket & "~~" & Cls_Mikro.param_rapor & "~~" & Cls_Mikro.param_liste & "~~" & Cls_Mikro.param_siparislekabul & "~~" & Cls_Mikro.param_maliyetsekli & "~~" & Cls_Mikro.param_kisaisimgoster & "~~" & Cls_Mikro.param_siparislesatis & "~~" & Cls_Mikro.param_stoksorumlusu & "~~" & Cls_Mikro.param_etiketbirimi & "~~" & Cls_Mikro.param_iskontoaktif & "~~" & Cls_Mikro.param_kasakodu & "~~" & Cls_Mikro.param_bankakodu & "~~" & Cls_Mikro.param_cekkodu & "~~" & Cls_Mikro.param_rutgun & "~~" & Cls_Mikro.param_okcrapor & "~~" & Cls_Mikro.param_evrakciktisi & "~~" & Cls_Mikro.param_saticizorunlu & "~~" & Cls_Mikro.param_maliyetgoster & "~~" & Cls_Mikro.param_miktarsiniri & "~~" & Cls_Mikro.param_manavdepo & "~~" & Cls_Mikro.param_merkezdepo & "~~" & Cls_Mikro.param_sqlserver & "~~" & Cls_Mikro.param_sqlkullanici & "~~" & Cls_Mikro.param_sqlkullanicisifre & "~~" & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString & "~~" & Cls_Mikro.param_emanetdepo & "~~" & Cls_Mikro.param_alisiadeirsaliyesi & "~~" & Cls_Mikro.param_satisiadeirsaliyesi & "~~" & Cls_Mikro.param_depofirefisiaktif & "~~H~~~~" & Cls_Mikro.param_firefisimasrafkodu & "~~" & Cls_Mikro.param_mensei & "~~" & Cls_Mikro.param_merkezdeposiparis & "~~" & Cls_Mikro.param_evrakserisi & "~~"
        ' Boolean text becomes E or H. Replace is case-sensitive, hence four calls. Any text value
        ' containing "true" or "false" is altered too, so "untrue" becomes "unE".
        gelen = Replace(Replace(Replace(Replace(gelen, "true", "E"), "false", "H"), "True", "E"), "False", "H")
        ' This value is appended after the conversion, so it goes out in its plain string form.
        gelen = gelen & Cls_Mikro.param_partilotkontrol
        Dim sonuc As String = ""
        Try
            ' The service reply is discarded and errors are only shown to the user. The function
            ' always returns an empty string.
            Api_Veri_Gonder("AyarKaydet", gelen, "PDA")
        Catch ex As Exception
            Cls_Mikro.mesajhata(ex.Message)
        End Try
        Return sonuc
    End Function

    ''' <summary>
    ''' There is no Try here, so network and HTTP errors propagate to the caller. The request body
    ''' is the UTF-8 bytes of the Base64 ciphertext. The reply body must also be Base64 ciphertext
    ''' under the same key and IV.
    ''' </summary>
    Public Shared Function Api_Veri_Gonder(ByVal islem As String, ByVal komut As String, ByVal uygulama As String)
        Dim request As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(Cls_Mikro.mitatec_api_adres & islem)
        Dim sonuc As System.Net.HttpWebResponse
        Dim sifrelenmisdata As Object = System.Text.Encoding.UTF8.GetBytes(AES_Sifre_Sifrele(uygulama & "~~" & komut, Lisans_key, Lisans_vector))
        Dim postbody() As Byte = CType(sifrelenmisdata, Byte())
        request.Method = "POST"
        ' ContentLength has to be set before GetRequestStream is called, because the request
        ' headers are sent at that point.
        request.ContentLength = postbody.Length()
        request.ContentType = "text/plain"
        Dim requestStream As System.IO.Stream = request.GetRequestStream()

        requestStream.Write(postbody, 0, postbody.Length)
        requestStream.Flush()
        requestStream.Close()

        ' GetResponse throws WebException for non-success status codes.
        sonuc = request.GetResponse()

        Dim sReader As System.IO.Stream
        sReader = sonuc.GetResponseStream()
        Dim tReader As System.IO.StreamReader
        tReader = New System.IO.StreamReader(sReader)

        ' A reply that cannot be decrypted comes back as the "hata" text, not as an exception.
        Dim ResponseFromServer As Object = AES_Sifre_Ac(tReader.ReadToEnd(), Lisans_key, Lisans_vector)
        tReader.Close()
        sReader.Close()
        Return ResponseFromServer
    End Function

    ''' <summary>
    ''' Posts JSON unencrypted to the URL held in param_etiketyazici and returns the response body
    ''' as text.
    ''' </summary>
    Public Shared Function Etiket_Gonder(ByVal json As String)
        Dim request As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(Cls_Mikro.param_etiketyazici)
        Dim postbody() As Byte = System.Text.Encoding.UTF8.GetBytes(json)
        request.Method = "POST"
        request.ContentLength = postbody.Length()
        request.ContentType = "application/json"
        Dim requestStream As System.IO.Stream = request.GetRequestStream()

        requestStream.Write(postbody, 0, postbody.Length)
        requestStream.Flush()
        requestStream.Close()

        Dim response As System.Net.HttpWebResponse = request.GetResponse()

        Dim sReader As System.IO.Stream
        sReader = response.GetResponseStream()
        Dim tReader As System.IO.StreamReader
        tReader = New System.IO.StreamReader(sReader)

        Dim ResponseFromServer As Object = tReader.ReadToEnd()
        tReader.Close()
        sReader.Close()
        Return ResponseFromServer
    End Function

    ''' <summary>
    ''' Encrypts UTF-8 input in CBC mode with RijndaelManaged's default PKCS7 padding and returns
    ''' Base64. Example: a 5-byte input pads to one 16-byte block, which gives 24 Base64 characters.
    ''' Failures are returned as "hata", a carriage return and the message, and that text would then
    ''' be posted as the payload.
    ''' </summary>
    Public Shared Function AES_Sifre_Sifrele(ByVal input As String, ByVal pass As String, ByVal vector As String) As String
        Dim AES As New System.Security.Cryptography.RijndaelManaged
        Dim Hash_AES As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim encrypted As String = ""

        Try
            AES.IV = System.Text.Encoding.UTF8.GetBytes(vector)
            AES.Key = System.Text.Encoding.UTF8.GetBytes(pass)
            AES.Mode = Security.Cryptography.CipherMode.CBC

            Dim DESEncrypter As System.Security.Cryptography.ICryptoTransform = AES.CreateEncryptor
            Dim Buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(input)
            encrypted = Convert.ToBase64String(DESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
            Return encrypted
        Catch ex As Exception
            Return "hata" & Chr(13) & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Reverses AES_Sifre_Sifrele, but decodes the plaintext as ASCII, so each byte above 127 comes
    ''' out as "?". Invalid Base64, a wrong key or bad padding all produce the "hata" text.
    ''' </summary>
    Private Shared Function AES_Sifre_Ac(ByVal input As String, ByVal pass As String, ByVal vector As String) As String
        Dim AES As New System.Security.Cryptography.RijndaelManaged
        Dim Hash_AES As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim decrypted As String = ""
        Try
            AES.IV = System.Text.Encoding.UTF8.GetBytes(vector)
            AES.Key = System.Text.Encoding.UTF8.GetBytes(pass)
            AES.Mode = Security.Cryptography.CipherMode.CBC
            Dim DESDecrypter As System.Security.Cryptography.ICryptoTransform = AES.CreateDecryptor
            Dim Buffer As Byte() = Convert.FromBase64String(input)
            Buffer = DESDecrypter.TransformFinalBlock(Buffer, 0, Buffer.Length)
            decrypted = System.Text.Encoding.ASCII.GetString(Buffer, 0, Buffer.Length)
            Return decrypted
        Catch ex As Exception
            Return "hata" & Chr(13) & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Runs the startup license sequence: resolve the address, derive the device code, query the
    ''' license status, then act on the result.
    ''' </summary>
    Public Shared Sub sifrem(ByVal deviceid)
        Dim sifre As Object, gsifre As String, masterkodu As String
        Dim erisimtarihi As Date
        Try
            Dim src As Object = AES_Sifre_Ac(Cls_Mikro.getSrc("http://lisans.example/yazilim/ip"), Lisans_key, Lisans_vector)
            Dim aradeger As String = Convert.ToString(src)
            Dim chars() As Char = aradeger.ToCharArray()
            Dim valueAsChars(chars.Length - 1) As Char
            Array.Copy(chars, valueAsChars, chars.Length)
            valueAsChars(0) = chars(2)
            valueAsChars(1) = chars(5)
            valueAsChars(2) = chars(0)
            valueAsChars(4) = chars(6)
            valueAsChars(5) = chars(1)
            valueAsChars(6) = chars(4)
            valueAsChars(8) = chars(10)
            valueAsChars(9) = chars(13)
            valueAsChars(10) = chars(8)
            valueAsChars(12) = chars(14)
            valueAsChars(13) = chars(9)
            valueAsChars(14) = chars(12)
            Dim newStr As String = New String(valueAsChars)
            Cls_Mikro.mitatec_api_adres = "http://" & newStr & ":1176/"
        Catch ex As Exception
            Cls_Mikro.mitatec_api_adres = Cls_Mikro.param_mitatecapiadres
        End Try
        sifre = Cls_Mikro.param_tckimlikno
        ' The date part comes from the stored code file's creation time, or from today if the file
        ' is missing. A code saved on one day therefore still matches on later days.
        If System.IO.File.Exists(Cls_Mikro.sifredosyaadi) Then
            erisimtarihi = System.IO.File.GetCreationTime(Cls_Mikro.sifredosyaadi)
        Else
            erisimtarihi = Now().Date
        End If
        'Machine Specific
        gsifre = (Mid(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(deviceid, "0", ""), "A", 1), "B", 2), "C", 3), "D", 4), "E", 5), "F", 6), "G", 7), "H", 8), 1, 8)) + (erisimtarihi.Day * 1000000) + erisimtarihi.Month * 10000 + erisimtarihi.Year
        ' Mid is 1-based, so this takes eight characters starting at the second one.
        masterkodu = Mid(Cls_Mikro.param_tckimlikno, 2, 8)
        gsifre = CInt(gsifre) + CInt(masterkodu) - Cls_Mikro.param_cihazno
        Dim ismsifre As String = ""
        Dim lisanssonuc As String = ""
        Try
            ' The device id is sent with its zeros stripped, matching what the license check
            ' expects.
            lisanssonuc = Api_Lisans_Kontrol(Replace(Cls_Mikro.GetDeviceID(), "0", ""))
            ' Status "2" and status "0" both delete the stored code file, show a message and exit
            ' the application.
            If lisanssonuc = "2" Then
                Try
                    System.IO.File.Delete(Cls_Mikro.path & Cls_Mikro.sifredosyaadi)
                Catch ex As Exception

                End Try
                Cls_Mikro.mesajhata("Lisans Bulunamadı!!!")
                Application.Exit()
            ElseIf lisanssonuc = "0" Then
                Try
                    System.IO.File.Delete(Cls_Mikro.path & Cls_Mikro.sifredosyaadi)
                Catch ex As Exception

                End Try
                Cls_Mikro.mesajhata("Lisans Kaydı Sonlandırılmış!!!")
                Application.Exit()
            ElseIf lisanssonuc = "-1" Then
                Try
                    Dim dosya As New System.IO.FileStream(Cls_Mikro.sifredosyaadi, IO.FileMode.Open)
                    Dim _reader As New System.IO.StreamReader(dosya)
                    ismsifre = _reader.ReadLine
                    _reader.Dispose()
                    If ismsifre <> gsifre Then
                        Cls_Mikro.mesajhata("Lisans Kodu Hatalı!!!")
                        Application.Exit()
                    End If
                Catch ex As Exception
                    Cls_Mikro.mesajhata("Mitatec Sunucusuna Bağlanamadı. Ayarlarınız Düzgün Çalışmayabilir...")
                End Try
            ElseIf lisanssonuc = "1" Then
                Api_Versiyon_Guncelle(Replace(Cls_Mikro.GetDeviceID(), "0", ""))
                If Not System.IO.File.Exists(Cls_Mikro.path & Cls_Mikro.sifredosyaadi) Then
                    Dim dosya As New System.IO.FileStream(Cls_Mikro.sifredosyaadi, IO.FileMode.Create)
                    Dim _writer As New System.IO.StreamWriter(dosya)
                    _writer.WriteLine(gsifre)
                    _writer.Flush()
                    _writer.Close()
                    _writer.Dispose()
                End If
                Api_Versiyon_Kontrolu()
            End If
        Catch ex As Exception
            Try
                System.IO.File.Delete(Cls_Mikro.path & Cls_Mikro.sifredosyaadi)
            Catch exx As Exception

            End Try
            Cls_Mikro.mesajhata(ex.Message)
        End Try
    End Sub

End Class
