' Stand-in for System.Data.OleDb.OleDbDataAdapter (not the framework class): fills a DataSet
' through a Mono.Data.Sqlite adapter, running the select command's SQL as OleDbCommand translates it.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbDataAdapter
        Implements IDisposable

        Private m_SelectCommand As OleDbCommand

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            m_SelectCommand = selectConnection.CreateCommand()
            m_SelectCommand.CommandText = selectCommandText
        End Sub

        Public ReadOnly Property SelectCommand() As OleDbCommand
            Get
                Return m_SelectCommand
            End Get
        End Property

        ''' <summary>
        ''' Like the framework adapter, a closed connection is opened for the fill and closed again.
        ''' </summary>
        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Dim cnn As OleDbConnection = m_SelectCommand.Connection
            Dim blnOpened As Boolean = Not cnn.IsOpen
            If blnOpened Then
                cnn.Open()
            End If
            Try
                Using cmd As SqliteCommand = m_SelectCommand.CreateSqliteCommand()
                    Using da As New SqliteDataAdapter(cmd)
                        Return da.Fill(dataSet)
                    End Using
                End Using
            Finally
                If blnOpened Then
                    cnn.Close()
                End If
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
