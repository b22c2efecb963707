' Test helpers: a folder and local database per test, the stand-ins, and the modal dialogs.
Public Module Yardimci
    ''' <summary>
    ''' The test assembly's folder, where schema.sql and the server programs are looked up.
    ''' </summary>
    Public ReadOnly Bin As String = IO.Path.GetDirectoryName(GetType(Yardimci).Assembly.Location)
    Public SunucuDb As String
    Public SunucuKlasoru As String
    ' What the vendor server stand-in printed: one line per request.
    Public ReadOnly Istekler As New List(Of String)
    ''' <summary>
    ''' Processes started by Baslat, killed together when the test process exits.
    ''' </summary>
    Private sunucular As New List(Of Process)

    ''' <summary>
    ''' A new program folder with an empty local database, opened as Cls_Mikro.baglantice.
    ''' </summary>
    Public Function Kur() As String
        ' A GUID folder per call, so tests never share files or a local database.
        Dim klasor As String = IO.Path.Combine(IO.Path.GetTempPath(), "pdatest", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(klasor)
        Cls_Mikro.path = klasor
        ' Kur leaves the program in OFFLINE mode, and Online switches it over afterwards.
        Cls_Mikro.param_calismamodu = "OFFLINE"
        Cls_Mikro.param_sirketadi = "MITATEC GRUP"
        Cls_Mikro.param_kisaisimgoster = "H"
        Cls_Mikro.param_cikisdepo = "2"
        Cls_Mikro.param_aracplaka = "34 ABC 123"
        ' The schema is executed into pda.sdf before the connection to it is opened.
        Calistir(klasor & "/pda.sdf", File.ReadAllText(IO.Path.Combine(Bin, "schema.sql")))
        Cls_Mikro.baglantice = New System.Data.SqlServerCe.SqlCeConnection("Data Source=" & klasor & "\pda.sdf")
        Cls_Mikro.baglantice.Open()
        Return klasor
    End Function

    Public Sub Calistir(ByVal dosya As String, ByVal sql As String)
        ' Each call opens its own connection. The tests pass several statements in one text,
        ' separated by semicolons.
        Using baglanti As New SqliteConnection("Data Source=" & dosya & ";Version=3")
            baglanti.Open()
            Using komut As New SqliteCommand(sql, baglanti)
                komut.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The SQL Server and vendor server stand-ins, started once; ONLINE mode on an emptied database.
    ''' </summary>
    Public Function Online() As String
        Dim klasor As String = Kur()
        ' SunucuDb is set only on the first call, so the servers start once per test process.
        If SunucuDb Is Nothing Then
            ' The folder name carries the process Id, so two test runs at once use separate
            ' databases.
            SunucuKlasoru = IO.Path.Combine(IO.Path.GetTempPath(), "pdatest", "sunucu" & Process.GetCurrentProcess().Id)
            Directory.CreateDirectory(SunucuKlasoru)
            SunucuDb = IO.Path.Combine(SunucuKlasoru, "sunucu.db")
            Baslat("SqlSunucu.exe", "14331 " & SunucuDb)
            Baslat("MitatecSunucu.exe", "11761 " & SunucuKlasoru)
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() sunucular.ForEach(Sub(p) p.Kill())
            ' Gives both servers time to start listening before the first connection.
            Threading.Thread.Sleep(1500)
        End If
        ' Clears the five tables, so one test's rows never reach the next.
        Calistir(SunucuDb, "DELETE FROM STOKLAR; DELETE FROM STOK_HAREKETLERI; DELETE FROM CARI_HESAPLAR; DELETE FROM CARI_HESAP_HAREKETLERI; DELETE FROM STOK_FIYAT_DEGISIKLIKLERI;")
        Cls_Mikro.param_calismamodu = "ONLINE"
        Cls_Mikro.param_mitatecapiadres = "http://127.0.0.1:11761/"
        Cls_Mikro.mitatec_api_adres = Cls_Mikro.param_mitatecapiadres
        ' MultipleActiveResultSets lets more than one open reader share this single connection.
        Cls_Mikro.baglanti = New System.Data.SqlClient.SqlConnection("Data Source=127.0.0.1,14331;Initial Catalog=MikroDB;User ID=sa;Password=pda;MultipleActiveResultSets=True")
        Cls_Mikro.baglanti.Open()
        Return klasor
    End Function

    Private Sub Baslat(ByVal program As String, ByVal argumanlar As String)
        Dim bilgi As New ProcessStartInfo("mono", IO.Path.Combine(Bin, program) & " " & argumanlar)
        bilgi.UseShellExecute = False
        bilgi.RedirectStandardOutput = True
        Dim p As Process = Process.Start(bilgi)
        ' OutputDataReceived fires on another thread, hence the lock. A Nothing Data marks the end
        ' of the stream and is skipped.
        AddHandler p.OutputDataReceived, Sub(o, e) If e.Data IsNot Nothing Then SyncLock Istekler : Istekler.Add(e.Data) : End SyncLock
        p.BeginOutputReadLine()
        sunucular.Add(p)
    End Sub

    ''' <summary>
    ''' The network printer stand-in: socat on 127.0.0.1:9100 takes one job into a file.
    ''' </summary>
    Public Function Yazici(ByVal dosya As String) As Process
        ' socat listens on port 9100 and copies one incoming connection into the file, creating it
        ' if needed.
        Dim p As Process = Process.Start("socat", "-u TCP-LISTEN:9100,bind=127.0.0.1,reuseaddr OPEN:" & dosya & ",creat")
        ' Lets socat start listening before the job connects.
        Threading.Thread.Sleep(500)
        Return p
    End Function

    Public Function Teslim(ByVal p As Process, ByVal dosya As String) As Byte()
        ' socat exits once the job's connection closes. After 10 seconds it is killed instead.
        If Not p.WaitForExit(10000) Then p.Kill()
        ' When nothing arrived, the result is an empty array, so the assertion shows a mismatch
        ' instead of throwing.
        Return If(File.Exists(dosya), File.ReadAllBytes(dosya), New Byte() {})
    End Function

    ' The default instance of the main window, the one the jobs read.
    Public Function Menum() As Frm_Menum
        Return Global.pda.My.MyProject.Forms.Frm_Menum
    End Function

    Public Function DosyaSatirlari(ByVal dosya As String) As String()
        ' Read with Encoding.Default, the same encoding the tests use to build expected bytes.
        Return File.ReadAllLines(dosya, Text.Encoding.Default)
    End Function
End Module

''' <summary>
''' Answers the program's message boxes and input boxes on the test's thread, keeping their texts.
''' </summary>
Public Class Cevaplayici
    Implements IDisposable
    Public ReadOnly Mesajlar As New List(Of String)
    Public Sorular As Integer
    ''' <summary>
    ''' A Windows Forms timer ticks on this thread while a modal dialog runs its message loop, so it
    ''' can answer the dialog.
    ''' </summary>
    Private ReadOnly zamanlayici As New Timer()

    Public Sub New(Optional ByVal girdi As String = "1", Optional ByVal hayir As Boolean = False)
        zamanlayici.Interval = 200
        AddHandler zamanlayici.Tick,
            Sub()
                ' A copy of OpenForms, since closing a form changes the collection during the
                ' loop.
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                    ' Only forms with a private msgbox_text field add a message. Every open form
                    ' is still answered.
                    Dim metin = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                    If metin IsNot Nothing Then Mesajlar.Add(metin.GetValue(f))
                    ' Each text box gets the answer, and Sorular counts how many were filled.
                    For Each kutu In f.Controls.OfType(Of TextBox)()
                        kutu.Text = girdi
                        Sorular += 1
                    Next
                    ' The No button is used only when hayir is set. Otherwise the form's
                    ' AcceptButton is used, and without one the form is closed.
                    Dim no = f.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text = "No")
                    If hayir AndAlso no IsNot Nothing Then
                        no.PerformClick()
                    ElseIf f.AcceptButton IsNot Nothing Then
                        f.AcceptButton.PerformClick()
                    Else
                        f.Close()
                    End If
                Next
            End Sub
        zamanlayici.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        zamanlayici.Stop()
        zamanlayici.Dispose()
    End Sub
End Class
