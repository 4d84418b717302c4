' Stand-in for System.Data.OleDb.OleDbConnection (not the framework class): a working replacement
' that hands the work to SQLite through Mono.Data.Sqlite. Neither Jet nor SQL Server can be had
' here, and Mono's own OleDb classes throw NotImplementedException. The Data Source of the OLE DB
' connection string names the SQLite database file, as it names the .mdb file for Jet.
' Compiled (linked) into the parts that use OleDb only when the build is not on Windows.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Private m_strConnectionString As String
        Private m_Connection As SqliteConnection = Nothing

        Public Sub New(ByVal connectionString As String)
            m_strConnectionString = connectionString
        End Sub

        ''' <summary>
        ''' Opens the SQLite file named by Data Source; a missing file fails as a missing .mdb does.
        ''' </summary>
        Public Sub Open()
            Dim csb As New Common.DbConnectionStringBuilder
            csb.ConnectionString = m_strConnectionString
            m_Connection = New SqliteConnection("Data Source=" & CStr(csb("Data Source")) & ";Version=3;FailIfMissing=True")
            m_Connection.Open()
        End Sub

        Public Function CreateCommand() As OleDbCommand
            Return New OleDbCommand(Me)
        End Function

        Friend ReadOnly Property IsOpen() As Boolean
            Get
                Return m_Connection IsNot Nothing
            End Get
        End Property

        Friend ReadOnly Property SqliteConnection() As SqliteConnection
            Get
                Return m_Connection
            End Get
        End Property

        Friend Sub Close()
            If m_Connection IsNot Nothing Then
                m_Connection.Dispose()
                m_Connection = Nothing
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

End Namespace
