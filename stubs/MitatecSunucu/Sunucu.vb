' Stand-in for the vendor's licence, version and settings server and for the label service
' (PRITEVIK): one HTTP server on 127.0.0.1. The licence is always refused.
' Arguments: port, and the folder that holds its state (surum.txt: latest version, notes,
' mandatory 0/1; update.exe: the update it serves; ayarlar\, surumler.txt, etiketler.txt).
Module Sunucu
    ' The protocol's own encoding: base-64 AES-CBC with Cls_Lisans's key and vector.
    Private ReadOnly anahtar As Byte() = Encoding.UTF8.GetBytes("KEY_PLACEHOLDER_")
    Private ReadOnly vektor As Byte() = Encoding.UTF8.GetBytes("IV_PLACEHOLDER__")
    Private klasor As String
    Private adres As String

    Sub Main(ByVal args As String())
        adres = "http://127.0.0.1:" & args(0) & "/"
        klasor = If(args.Length > 1, args(1), AppDomain.CurrentDomain.BaseDirectory)
        Directory.CreateDirectory(Path.Combine(klasor, "ayarlar"))
        Dim dinleyici As New HttpListener()
        dinleyici.Prefixes.Add(adres)
        dinleyici.Start()
        Console.WriteLine("dinleniyor " & adres)
        Do
            Dim istek = dinleyici.GetContext()
            Try
                Cevapla(istek)
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
                istek.Response.StatusCode = 500
                istek.Response.Close()
            End Try
        Loop
    End Sub

    Private Sub Cevapla(ByVal istek As HttpListenerContext)
        Dim islem As String = istek.Request.Url.AbsolutePath.Trim("/"c)
        Dim govde As String
        Using okuyucu As New StreamReader(istek.Request.InputStream, Encoding.UTF8)
            govde = okuyucu.ReadToEnd()
        End Using
        Console.WriteLine(istek.Request.HttpMethod & " /" & islem)
        Dim cevap As Byte()
        If islem = "guncelleme" Then
            cevap = File.ReadAllBytes(Path.Combine(klasor, "update.exe"))
        ElseIf islem = "etiket" Then
            File.AppendAllText(Path.Combine(klasor, "etiketler.txt"), govde & vbLf)
            cevap = Encoding.UTF8.GetBytes("OK")
        Else
            ' The body is "uygulama~~komut"; the fields of komut are split by "~~".
            Dim alanlar As String() = Coz(govde).Split(New String() {"~~"}, StringSplitOptions.None)
            cevap = Encoding.UTF8.GetBytes(Sifrele(Isle(islem, alanlar)))
        End If
        istek.Response.OutputStream.Write(cevap, 0, cevap.Length)
        istek.Response.Close()
    End Sub

    Private Function Isle(ByVal islem As String, ByVal alanlar As String()) As String
        Select Case islem
            Case "LisansKontrol"
                Return "2"
            Case "VersiyonKontrol"
                Dim surum As String() = File.ReadAllLines(Path.Combine(klasor, "surum.txt"))
                If New Version(surum(0)) > New Version(alanlar(1)) Then
                    Return "1~~" & surum(0) & "~~" & adres & "guncelleme~~" & surum(1) & "~~" & surum(2)
                End If
                Return "0"
            Case "VersiyonGuncelle"
                File.AppendAllText(Path.Combine(klasor, "surumler.txt"), alanlar(1) & " " & alanlar(4) & vbLf)
                Return "1"
            Case "AyarKaydet"
                Dim satir As String = String.Join("~~", alanlar, 1, alanlar.Length - 1)
                File.WriteAllText(AyarDosyasi(alanlar(1)), satir)
                Return "1"
            Case "AyarGetir"
                Dim dosya As String = AyarDosyasi(alanlar(2) & "-" & alanlar(1))
                If File.Exists(dosya) Then Return File.ReadAllText(dosya)
                Return ""
        End Select
        Return "-1"
    End Function

    Private Function AyarDosyasi(ByVal cihaz As String) As String
        Return Path.Combine(klasor, "ayarlar", String.Join("_", cihaz.Split(Path.GetInvalidFileNameChars())) & ".txt")
    End Function

    Private Function Sifrele(ByVal metin As String) As String
        Using aes As New Security.Cryptography.RijndaelManaged()
            Dim veri As Byte() = Encoding.UTF8.GetBytes(metin)
            Return Convert.ToBase64String(aes.CreateEncryptor(anahtar, vektor).TransformFinalBlock(veri, 0, veri.Length))
        End Using
    End Function

    Private Function Coz(ByVal metin As String) As String
        Using aes As New Security.Cryptography.RijndaelManaged()
            Dim veri As Byte() = Convert.FromBase64String(metin)
            Return Encoding.UTF8.GetString(aes.CreateDecryptor(anahtar, vektor).TransformFinalBlock(veri, 0, veri.Length))
        End Using
    End Function
End Module
