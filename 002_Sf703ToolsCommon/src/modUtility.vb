#Region "  Namespaces"
Imports System.Data.OleDb
Imports System.Security.Permissions
Imports System.Windows.Forms
Imports System.Xml.Serialization
#End Region

#Region "   Utility"
Public Module Utility

#Region "Constants & Fields"
   Private Const m_strcAttributeEnabled As String = "Enabled"

   Public Function GetAttributeEnabled(ByVal eBase As XElement) As Boolean
      Return GetAttributeBoolean(eBase, m_strcAttributeEnabled)
   End Function

   ''' <summary>
   ''' Returns True only when eBase has an attribute named strAttribute, ignoring case, whose value
   ''' is a nonzero number or "true" in any case. "0", "no" or an empty value give False, as do a
   ''' null element or a blank name. A namespaced attribute's name reads "{namespace}name" and never
   ''' matches a plain name.
   ''' </summary>
   Public Function GetAttributeBoolean(ByVal eBase As XElement, ByVal strAttribute As String) As Boolean
      If (Not eBase Is Nothing) And (0 < Len(Trim(strAttribute))) Then
         For Each aAttribute As XAttribute In eBase.Attributes
            If aAttribute.Name.ToString.Equals(strAttribute, StringComparison.InvariantCultureIgnoreCase) Then
               Try
                  If IsNumeric(aAttribute.Value) Then
                     Dim dblValue As Double
                     If Double.TryParse(aAttribute.Value, dblValue) Then
                        Return dblValue <> 0
                     End If
                  Else
                     Dim blnValue As Boolean
                     If Boolean.TryParse(aAttribute.Value, blnValue) Then
                        Return blnValue
                     End If
                     Return False
                  End If
               Catch ex As Exception
                  Return False
               End Try
            End If
         Next
      End If
      Return False
   End Function
   ''' <summary>
   ''' Created on first access and then shared by every later caller.
   ''' </summary>
   Private m_MyData As SfData = Nothing
   Public ReadOnly Property MyData() As SfData
      Get
         If m_MyData Is Nothing Then
            m_MyData = New SfData
         End If
         Return m_MyData
      End Get
   End Property
#End Region

#Region "Methods - SQL Assistance"

   ''' <summary>
   ''' Example: it's becomes 'it''s'. Scanning resumes after each quote found, so doubled quotes are
   ''' not rescanned. A null value gives ''.
   ''' </summary>
   Public Function SQLQuote(ByVal strValue As String) As String
      '*  Double any single quotations marks that are part of the
      '*  specified value so that the value string will not
      '*  be prematurely terminated when put into an SQL statement.

      Dim intIndex As Integer
      Dim strQuoted As String = ""
      Dim strText As String = strValue

      intIndex = InStr(strText, "'")
      Do While 0 < intIndex
         strQuoted &= Left(strText, intIndex - 1) & "''"
         strText = Mid(strText, intIndex + 1)
         intIndex = InStr(strText, "'")
      Loop

      '*  Return the quoted text value.
      Return "'" & strQuoted & strText & "'"

   End Function

   Public Function SQLDelimit(ByVal strText As String) As String
      '*  Return the specified text enclosed within delimiters
      '*  appropriate for part of an SQL statement.

      Return "[" & strText & "]"

   End Function
   Private m_Parameters As ChartParameters = Nothing
   Public Property Parameters() As ChartParameters
      Get
         Return m_Parameters
      End Get
      Set(ByVal value As ChartParameters)
         ' Setting Parameters also replaces DbConfig, which decides the literal format used by the
         ' SQL date and time helpers.
         m_Parameters = value
         DbConfig = value
      End Set
   End Property

   Private m_dbConfig As DbConfiguration = Nothing
   Public Property DbConfig() As DbConfiguration
      Set(ByVal value As DbConfiguration)
         m_dbConfig = value
      End Set
      Get
         Return m_dbConfig
      End Get
   End Property

   ''' <summary>
   ''' DbConfig must be set before calling. Access gets month-first #MM-dd-yyyy HH:mm:ss#, and every
   ''' other provider gets a quoted yyyy-MM-dd HH:mm:ss.
   ''' </summary>
   Public Function SQLDateTime(ByVal dtmValue As Date) As String
      '*  Return the specified date-time formatted for insertion
      '*  as part of an SQL statement.

      Select Case DbConfig.BaseDbProviderId
         Case DbConfiguration.EDbProviderId.MicrosoftAccess
            Return "#" & Format(dtmValue, "MM-dd-yyyy HH:mm:ss") & "#"
         Case DbConfiguration.EDbProviderId.MicrosoftSqlServer
            Return "'" & Format(dtmValue, "yyyy-MM-dd HH:mm:ss") & "'"
         Case Else
            Return "'" & Format(dtmValue, "yyyy-MM-dd HH:mm:ss") & "'"
      End Select

   End Function

   ''' <summary>
   ''' Negating a VB Boolean gives 1 for True and 0 for False.
   ''' </summary>
   Public Function SQLBoolean(ByVal blnValue As Boolean) As String
      '*  Return the specified boolean formatted for insertion
      '*  as part of an SQL statement.

      Return (-blnValue).ToString

   End Function

   Public Function SQLDateOnly(ByVal dtmValue As Date) As String
      '*  Return the specified date without a time formatted
      '*  for insertion as part of an SQL statement.

      Select Case DbConfig.BaseDbProviderId
         Case DbConfiguration.EDbProviderId.MicrosoftAccess
            Return "#" & Format(dtmValue, "MM-dd-yyyy") & "#"
         Case DbConfiguration.EDbProviderId.MicrosoftSqlServer
            Return "'" & Format(dtmValue, "yyyy-MM-dd") & "'"
         Case Else
            Return "'" & Format(dtmValue, "yyyy-MM-dd") & "'"
      End Select

   End Function

    Public Function SQLTimeOnly(ByVal dtmValue As Date) As String
        '*  Return the specified time without a date formatted
        '*  for insertion as part of an SQL statement.

        Select Case DbConfig.BaseDbProviderId
            Case DbConfiguration.EDbProviderId.MicrosoftAccess
                Return "#" & Format(dtmValue, "HH:mm:ss") & "#"
            Case DbConfiguration.EDbProviderId.MicrosoftSqlServer
                Return "'" & Format(dtmValue, "HH:mm:ss") & "'"
            Case Else
                Return "'" & Format(dtmValue, "HH:mm:ss") & "'"
        End Select

    End Function

   ''' <summary>
   ''' Example: Orders and Id give [Orders].[Id].
   ''' </summary>
   Public Function SQLTableField(ByVal strTable As String, ByVal strField As String) As String
      '*  Return a field specifier appropriate for part
      '*  of an SQL statement.

      Return SQLDelimit(strTable) & "." & SQLDelimit(strField)

   End Function
#End Region

#Region "Methods - Status Update"
   ''' <summary>
   ''' Reuses the current BackColor, so only the text changes. A null item is ignored.
   ''' </summary>
   Public Sub UpdateStatus(ByVal status As ToolStripItem, ByVal strText As String)
      If Not status Is Nothing Then
         UpdateStatus(status, strText, status.BackColor)
         status.Text = strText
      End If
   End Sub

   Public Sub UpdateStatus(ByVal status As ToolStripItem, ByVal strText As String, ByVal backColor As System.Drawing.Color)
      If Not status Is Nothing Then
         status.Text = strText
         status.BackColor = backColor
      End If
   End Sub
#End Region

End Module
#End Region
