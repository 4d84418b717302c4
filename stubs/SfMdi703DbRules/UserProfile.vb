' Stand-in for SfMdi703DbRules.UserProfile, the maker's rules library (not available): the
' signed-in user's saved entries, kept by section and entry name in an XML file of the user's
' application data folder (GetStorageLocationDescription names it).
''' <summary>
''' Entries are changed in memory and written to the file by Save (DbRulesWrapper calls it on
''' every instance update and on Dispose). A missing entry reads as the caller's default.
''' </summary>
Public Class UserProfile
    Private Const m_strcRootName As String = "UserProfile"
    Private Const m_strcSectionName As String = "Section"
    Private Const m_strcEntryName As String = "Entry"
    Private Const m_strcNameAttribute As String = "Name"

    Private ReadOnly m_strFileName As String
    Private ReadOnly m_xdocProfile As XDocument
    Private m_blnIsChanged As Boolean = False

    ''' <summary>
    ''' The file is read when it exists; otherwise the profile starts empty.
    ''' </summary>
    Friend Sub New(ByVal strFileName As String)
        m_strFileName = strFileName
        If File.Exists(strFileName) Then
            m_xdocProfile = XDocument.Load(strFileName)
        Else
            m_xdocProfile = New XDocument(New XElement(m_strcRootName))
        End If
    End Sub

    Public Function GetStorageLocationDescription() As String
        Return m_strFileName
    End Function

    Public Sub SaveEntryInteger(ByVal strSection As String, ByVal strEntry As String, ByVal iValue As Integer)
        SaveEntry(strSection, strEntry, iValue.ToString(CultureInfo.InvariantCulture))
    End Sub

    Public Sub SaveEntryDouble(ByVal strSection As String, ByVal strEntry As String, ByVal rValue As Double)
        SaveEntry(strSection, strEntry, rValue.ToString("R", CultureInfo.InvariantCulture))
    End Sub

    Public Sub SaveEntryString(ByVal strSection As String, ByVal strEntry As String, ByVal strValue As String)
        SaveEntry(strSection, strEntry, strValue)
    End Sub

    Public Function GetEntryInteger(ByVal strSection As String, ByVal strEntry As String, ByVal iDefault As Integer) As Integer
        Dim iValue As Integer
        If Integer.TryParse(GetEntry(strSection, strEntry), NumberStyles.Integer, CultureInfo.InvariantCulture, iValue) Then Return iValue
        Return iDefault
    End Function

    Public Function GetEntryDouble(ByVal strSection As String, ByVal strEntry As String, ByVal rDefault As Double) As Double
        Dim rValue As Double
        If Double.TryParse(GetEntry(strSection, strEntry), NumberStyles.Float, CultureInfo.InvariantCulture, rValue) Then Return rValue
        Return rDefault
    End Function

    Public Function GetEntryString(ByVal strSection As String, ByVal strEntry As String, ByVal strDefault As String) As String
        Dim strValue As String = GetEntry(strSection, strEntry)
        Return If(strValue Is Nothing, strDefault, strValue)
    End Function

    ''' <summary>
    ''' Writes the file only when an entry changed since the last save; creates its folder.
    ''' </summary>
    Friend Sub Save()
        If Not m_blnIsChanged Then Exit Sub
        Directory.CreateDirectory(Path.GetDirectoryName(m_strFileName))
        m_xdocProfile.Save(m_strFileName)
        m_blnIsChanged = False
    End Sub

    Private Sub SaveEntry(ByVal strSection As String, ByVal strEntry As String, ByVal strValue As String)
        Dim xeSection As XElement = FindNamed(m_xdocProfile.Root, m_strcSectionName, strSection)
        If xeSection Is Nothing Then
            xeSection = New XElement(m_strcSectionName, New XAttribute(m_strcNameAttribute, strSection))
            m_xdocProfile.Root.Add(xeSection)
        End If
        Dim xeEntry As XElement = FindNamed(xeSection, m_strcEntryName, strEntry)
        If xeEntry Is Nothing Then
            xeEntry = New XElement(m_strcEntryName, New XAttribute(m_strcNameAttribute, strEntry))
            xeSection.Add(xeEntry)
        End If
        xeEntry.Value = If(strValue, "")
        m_blnIsChanged = True
    End Sub

    ''' <summary>
    ''' Nothing when the section or the entry is not there.
    ''' </summary>
    Private Function GetEntry(ByVal strSection As String, ByVal strEntry As String) As String
        Dim xeEntry As XElement = FindNamed(FindNamed(m_xdocProfile.Root, m_strcSectionName, strSection), m_strcEntryName, strEntry)
        Return If(xeEntry Is Nothing, Nothing, xeEntry.Value)
    End Function

    Private Shared Function FindNamed(ByVal xeParent As XElement, ByVal strElementName As String, ByVal strName As String) As XElement
        If xeParent Is Nothing Then Return Nothing
        Return xeParent.Elements(strElementName).FirstOrDefault(Function(xe) CStr(xe.Attribute(m_strcNameAttribute)) = strName)
    End Function
End Class
