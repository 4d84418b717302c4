' Stand-in for System.Data.OleDb.OleDbCommand and OleDbParameterCollection (not the framework
' classes), over Mono.Data.Sqlite. The given Jet / SQL Server SQL runs as written, except for the
' few forms SQLite lacks, which TranslateSql rewrites: a leading SELECT TOP n (to LIMIT n), a number
' glued to AND/OR (5AND), and Jet #date# literals (to quoted text in the stored form
' 'yyyy-MM-dd HH:mm:ss'). Parameters are positional "?", bound by order; their names are ignored.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbCommand
        Implements IDisposable

        Private m_Connection As OleDbConnection
        Private m_strCommandText As String = ""
        Private m_Parameters As New OleDbParameterCollection

        Friend Sub New(ByVal connection As OleDbConnection)
            m_Connection = connection
        End Sub

        Public Property CommandText() As String
            Get
                Return m_strCommandText
            End Get
            Set(ByVal value As String)
                m_strCommandText = value
            End Set
        End Property

        Public ReadOnly Property Parameters() As OleDbParameterCollection
            Get
                Return m_Parameters
            End Get
        End Property

        Friend ReadOnly Property Connection() As OleDbConnection
            Get
                Return m_Connection
            End Get
        End Property

        Public Function ExecuteReader() As OleDbDataReader
            Dim cmd As SqliteCommand = CreateSqliteCommand()
            Return New OleDbDataReader(cmd, cmd.ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using cmd As SqliteCommand = CreateSqliteCommand()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' A SQLite command for the translated text, with the values bound in the order they were
        ''' added (OLE DB binds "?" by position).
        ''' </summary>
        Friend Function CreateSqliteCommand() As SqliteCommand
            Dim cmd As SqliteCommand = m_Connection.SqliteConnection.CreateCommand()
            cmd.CommandText = TranslateSql(m_strCommandText)
            For Each objValue As Object In m_Parameters.Values
                Dim prm As SqliteParameter = cmd.CreateParameter()
                prm.Value = objValue
                cmd.Parameters.Add(prm)
            Next
            Return cmd
        End Function

        ''' <summary>
        ''' Example: "SELECT TOP 1 * FROM [T] WHERE [A] = 5AND [D] > #12-07-2026 08:00:00# ORDER BY [Id]"
        ''' becomes "SELECT * FROM [T] WHERE [A] = 5 AND [D] > '2026-12-07 08:00:00' ORDER BY [Id]
        ''' LIMIT 1". Text inside '...' strings and [...] names is never changed. A Jet date-only
        ''' literal gets midnight and a time-only literal Jet's zero date 1899-12-30, as Jet stores them.
        ''' </summary>
        Friend Shared Function TranslateSql(ByVal strSql As String) As String
            Dim strText As String = strSql
            Dim mTop As Match = Regex.Match(strText, "^\s*SELECT\s+TOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
            If mTop.Success Then
                strText = "SELECT " & strText.Substring(mTop.Length) & vbCrLf & "LIMIT " & mTop.Groups(1).Value
            End If

            Return Regex.Replace(strText,
                "('[^']*'|\[[^\]]*\])|\b(\d+)(?=(AND|OR)\b)|#(\d\d)-(\d\d)-(\d{4})( \d\d:\d\d:\d\d)?#|#(\d\d:\d\d:\d\d)#",
                AddressOf TranslateToken, RegexOptions.IgnoreCase)
        End Function

        Private Shared Function TranslateToken(ByVal m As Match) As String
            If m.Groups(1).Success Then
                Return m.Value
            ElseIf m.Groups(2).Success Then
                Return m.Groups(2).Value & " "
            ElseIf m.Groups(4).Success Then
                Return "'" & m.Groups(6).Value & "-" & m.Groups(4).Value & "-" & m.Groups(5).Value &
                    If(m.Groups(7).Success, m.Groups(7).Value, " 00:00:00") & "'"
            Else
                Return "'1899-12-30 " & m.Groups(8).Value & "'"
            End If
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Private m_Values As New Generic.List(Of Object)

        ''' <summary>
        ''' OLE DB parameters are positional: the name is not used.
        ''' </summary>
        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            m_Values.Add(value)
        End Sub

        Friend ReadOnly Property Values() As Generic.List(Of Object)
            Get
                Return m_Values
            End Get
        End Property
    End Class

End Namespace
