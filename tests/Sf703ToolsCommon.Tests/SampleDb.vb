Imports System.IO
Imports Mono.Data.Sqlite
Imports Sf703ToolsCommon

' The database tests share Utility.DbConfig and Utility.MyData, so test classes run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helper: fresh sample databases (schema from 002_Sf703ToolsCommon/sql plus the sample data
''' in stubs/SampleData) in a temp folder, their OLE DB connection strings, and ZenvoRioChart
''' command files that point at them. The sample events lie in the week 2026-12-07 .. 2026-12-13.
''' </summary>
Public NotInheritable Class SampleDb

    ''' <summary>
    ''' Makes a new temp folder holding Primary.db and History.db and returns the folder. Beside the
    ''' sample content, Primary.db holds Counter (K:3), a data item neither session nor state.
    ''' </summary>
    Public Shared Function Create() As String
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "zr-sample-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strFolder)
        Dim strRoot As String = RepositoryRoot()
        For Each strDb As String In {"Primary", "History"}
            Using cnn As New SqliteConnection("Data Source=" & Path.Combine(strFolder, strDb & ".db") & ";Version=3")
                cnn.Open()
                For Each strFile As String In {Path.Combine(strRoot, "002_Sf703ToolsCommon", "sql", strDb & ".sql"),
                                               Path.Combine(strRoot, "stubs", "SampleData", strDb & ".sample.sql")}
                    Using cmd As SqliteCommand = cnn.CreateCommand()
                        cmd.CommandText = File.ReadAllText(strFile)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                If strDb = "Primary" Then
                    Using cmd As SqliteCommand = cnn.CreateCommand()
                        cmd.CommandText = "INSERT INTO [ME2DataItem] ([RecordId], [DataItemName], [DataItemNumber], [ValueTypeId]) VALUES (3, 'Counter', 103, 0)"
                        cmd.ExecuteNonQuery()
                    End Using
                End If
            End Using
        Next
        Return strFolder
    End Function

    Public Shared Function PrimaryConnectionString(ByVal strFolder As String) As String
        Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Path.Combine(strFolder, "Primary.db")
    End Function

    Public Shared Function HistoryConnectionString(ByVal strFolder As String) As String
        Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Path.Combine(strFolder, "History.db")
    End Function

    ''' <summary>
    ''' Writes folder\ChartType.xml for ChartParameters.Parse: the Jet provider, both connection
    ''' strings and, when filterXml is given (a Report3Filter element), a Filter with Use="1".
    ''' Returns the file's path.
    ''' </summary>
    Public Shared Function WriteCommandFile(ByVal strFolder As String, ByVal enmChartType As ChartParameters.EChartType, ByVal filterXml As String) As String
        Dim eRoot As New XElement("ZenvoRioChart",
            New XAttribute("ChartType", enmChartType.ToString),
            New XAttribute("DbProviderId", DbConfiguration.EDbProviderId.MicrosoftAccess.ToString),
            New XAttribute("FormatVersion", "7.3.266"),
            New XElement("PrimaryConnectionString", PrimaryConnectionString(strFolder)),
            New XElement("HistoryConnectionString", HistoryConnectionString(strFolder)))
        If Not String.IsNullOrEmpty(filterXml) Then
            eRoot.Add(New XElement("Filter", New XAttribute("Use", "1"), XElement.Parse(filterXml)))
        End If
        Dim strFile As String = Path.Combine(strFolder, enmChartType.ToString & ".xml")
        eRoot.Save(strFile)
        Return strFile
    End Function

    ''' <summary>
    ''' The folder holding ZenvoRio.sln, found by walking up from the test assembly's folder.
    ''' </summary>
    Private Shared Function RepositoryRoot() As String
        Dim di As DirectoryInfo = New FileInfo(New Uri(GetType(SampleDb).Assembly.CodeBase).LocalPath).Directory
        Do Until File.Exists(Path.Combine(di.FullName, "ZenvoRio.sln"))
            di = di.Parent
        Loop
        Return di.FullName
    End Function
End Class
