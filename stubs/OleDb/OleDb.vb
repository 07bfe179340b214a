' Stand-in for the Windows-only OLE DB provider, which does not run under Mono. It holds only the
' members JflToOleExporter calls and hands each one on to SQLite through Mono.Data.Sqlite: the
' database is the file named by the connection string's Data Source, and a missing file fails at
' Open as a provider does.
Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Connection As Mono.Data.Sqlite.SqliteConnection

        Public Sub New(ByVal sConnectString As String)
            Connection = New Mono.Data.Sqlite.SqliteConnection(sConnectString & ";FailIfMissing=True")
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly _cmd As Mono.Data.Sqlite.SqliteCommand

        Public Sub New(ByVal sSQL As String, ByVal cn As OleDbConnection)
            _cmd = New Mono.Data.Sqlite.SqliteCommand(sSQL, cn.Connection)
        End Sub

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(_cmd.ExecuteReader())
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly _rs As Mono.Data.Sqlite.SqliteDataReader

        Friend Sub New(ByVal rs As Mono.Data.Sqlite.SqliteDataReader)
            _rs = rs
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return _rs.HasRows
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer
            Get
                Return _rs.FieldCount
            End Get
        End Property

        Public Function Read() As Boolean
            Return _rs.Read()
        End Function

        Public Function GetName(ByVal i As Integer) As String
            Return _rs.GetName(i)
        End Function

        Public Function GetValue(ByVal i As Integer) As Object
            Return _rs.GetValue(i)
        End Function

        Public Sub Close()
            _rs.Close()
        End Sub
    End Class

End Namespace
