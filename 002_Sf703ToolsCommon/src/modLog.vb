Imports System.IO

''' <summary>
''' The library's log: command file errors are appended to ZenvoRioChart.log in the temp folder.
''' </summary>
Friend Module modLog

   ''' <summary>
   ''' Appends the time, the command file name and the error text. A log that cannot be written is
   ''' skipped, since the error has already been shown to the user.
   ''' </summary>
   Public Sub TryToLogCommandFileError(ByVal strFileName As String, ByVal strErrorText As String)
      Try
         File.AppendAllText(Path.Combine(Path.GetTempPath(), "ZenvoRioChart.log"), String.Format("{0:yyyy-MM-dd HH:mm:ss} Command file {1}: {2}{3}", Now, strFileName, strErrorText, vbCrLf))
      Catch ex As Exception
      End Try
   End Sub

End Module
