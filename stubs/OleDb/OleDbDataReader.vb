' Stand-in for System.Data.OleDb.OleDbDataReader (not the framework class), over a Mono.Data.Sqlite
' reader. SQLite hands back Int64, Double, String or DBNull; the typed getters convert those stored
' forms the way the OLE DB reader returns the Jet / SQL Server column types: dates stored as text
' 'yyyy-MM-dd HH:mm:ss', booleans as 0/1, integers as Int64.
Imports System.Globalization
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbDataReader
        Implements IDisposable

        Private m_Command As SqliteCommand
        Private m_Reader As SqliteDataReader

        Friend Sub New(ByVal cmd As SqliteCommand, ByVal reader As SqliteDataReader)
            m_Command = cmd
            m_Reader = reader
        End Sub

        Public Function Read() As Boolean
            Return m_Reader.Read()
        End Function

        Public ReadOnly Property HasRows() As Boolean
            Get
                Return m_Reader.HasRows
            End Get
        End Property

        Public ReadOnly Property FieldCount() As Integer
            Get
                Return m_Reader.FieldCount
            End Get
        End Property

        Public Function GetName(ByVal i As Integer) As String
            Return m_Reader.GetName(i)
        End Function

        Public Function IsDBNull(ByVal i As Integer) As Boolean
            Return m_Reader.IsDBNull(i)
        End Function

        Default Public ReadOnly Property Item(ByVal i As Integer) As Object
            Get
                Return m_Reader.GetValue(i)
            End Get
        End Property

        ''' <summary>
        ''' The column name is matched ignoring case, as OLE DB does.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return m_Reader.GetValue(m_Reader.GetOrdinal(name))
            End Get
        End Property

        Public Function GetInt32(ByVal i As Integer) As Integer
            Return Convert.ToInt32(Item(i), CultureInfo.InvariantCulture)
        End Function

        Public Function GetString(ByVal i As Integer) As String
            Return Convert.ToString(Item(i), CultureInfo.InvariantCulture)
        End Function

        Public Function GetDouble(ByVal i As Integer) As Double
            Return Convert.ToDouble(Item(i), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Any nonzero number is True, so Jet's -1 reads True as well as 1.
        ''' </summary>
        Public Function GetBoolean(ByVal i As Integer) As Boolean
            Return Convert.ToBoolean(Item(i), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Parses the stored text, e.g. '2026-12-07 08:00:00'; a null column throws, as in OLE DB.
        ''' </summary>
        Public Function GetDateTime(ByVal i As Integer) As Date
            Return Convert.ToDateTime(Item(i), CultureInfo.InvariantCulture)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Reader.Dispose()
            m_Command.Dispose()
        End Sub
    End Class

End Namespace
