' Stand-in for SQL Server Compact (System.Data.SqlServerCe), which needs a Windows DLL: the
' classes pda calls, handing each statement on to SQLite through Mono.Data.Sqlite.
Namespace System.Data.SqlServerCe

    Public Class SqlCeConnection
        Friend ReadOnly baglanti As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            ' SQL Server Compact takes Windows paths; the same file is opened with forward slashes.
            baglanti = New SqliteConnection(connectionString.Replace("\", "/"))
        End Sub

        Public Sub Open()
            baglanti.Open()
        End Sub
    End Class

    Public Class SqlCeCommand
        Private ReadOnly komut As SqliteCommand

        Public Sub New(ByVal sql As String, ByVal connection As SqlCeConnection)
            komut = New SqliteCommand(sql, connection.baglanti)
        End Sub

        Public ReadOnly Property Parameters As SqlCeParameterCollection
            Get
                Return New SqlCeParameterCollection(komut.Parameters)
            End Get
        End Property

        Public Function ExecuteReader() As SqlCeDataReader
            Return New SqlCeDataReader(komut.ExecuteReader())
        End Function
    End Class

    Public Class SqlCeParameterCollection
        Private ReadOnly parametreler As SqliteParameterCollection

        Friend Sub New(ByVal parametreler As SqliteParameterCollection)
            Me.parametreler = parametreler
        End Sub

        Public Sub AddWithValue(ByVal name As String, ByVal value As Object)
            parametreler.AddWithValue(name, value)
        End Sub
    End Class

    Public Class SqlCeDataReader
        Private ReadOnly okuyucu As SqliteDataReader

        Friend Sub New(ByVal okuyucu As SqliteDataReader)
            Me.okuyucu = okuyucu
        End Sub

        Public Function Read() As Boolean
            Return okuyucu.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return okuyucu(name)
            End Get
        End Property

        ' As in SQL Server Compact: -1 after a SELECT, else the rows changed.
        Public ReadOnly Property RecordsAffected As Integer
            Get
                If okuyucu.FieldCount > 0 Then Return -1
                Return okuyucu.RecordsAffected
            End Get
        End Property

        Public Sub Close()
            okuyucu.Close()
        End Sub
    End Class

End Namespace
