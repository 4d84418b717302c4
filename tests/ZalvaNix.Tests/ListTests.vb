Imports Sf703ToolsCommon
Imports ZalvaNix
Imports ZalvaNix.MachineEvent

''' <summary>
''' The lists the windows show that are read without a WPF type: users, DNC files, session values.
''' </summary>
Public Class ListTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own fresh sample database
    ''' through Utility.DbConfig.
    ''' </summary>
    Public Sub New()
        Utility.DbConfig = New SampleConfiguration(SampleDb.Create())
    End Sub

    <Fact>
    Public Sub UsersAreReadInNameOrder()
        Dim users As Users = New SharedData().Users
        ' Operator One has Id 1 but comes second, so the order follows the name and not the Id.
        Assert.Equal({"Anna Berg", "Operator One"}, users.Select(Function(u) u.UserName))
        Assert.Equal("Operator One", users.ById(1).ToString(IdentifierObjectInterface.ModeIdEnum.Name))
        ' SharedData.ActiveUser catches this to report a missing active user.
        Assert.Throws(Of KeyNotFoundException)(Function() users.ById(99))
    End Sub

    <Fact>
    Public Sub DncFileIdentifierWritesIdOrNameAndUnknownIdGivesNothing()
        Dim files As DncFiles = New SharedData().DncFiles
        Assert.Equal("2", files.ItemById(2).ToString(IdentifierObjectInterface.ModeIdEnum.Id))
        Assert.Equal("P2040.nc", files.ItemById(2).ToString(IdentifierObjectInterface.ModeIdEnum.Name))
        ' An unknown Id gives Nothing here, while Users.ById throws KeyNotFoundException.
        Assert.Null(files.ItemById(99))
    End Sub

    <Fact>
    Public Sub SessionValuesAreReadInOrderWithRolesAndMatchAcrossLoads()
        Dim sl As SessionList = SessionList.Create(1, "Cycle Sessions", 1, True, False)
        ' Values are loaded by Refresh; without it the role list would not reflect the database.
        sl.Values.Refresh()
        Assert.Equal("Open,Mark,Close", String.Join(",", sl.Values.Select(Function(v) v.Role)))
        Dim kept As SessionValue = sl.Values(1)
        ' ItemById returns a different object than Values(1), so the Equals check below must hold
        ' by content and not by reference.
        Dim reloaded As ValueBase = sl.ItemById(2)
        Assert.NotSame(kept, reloaded)
        Assert.True(reloaded.Equals(kept))
        Assert.True(reloaded.HasData)
        Assert.Equal(ValueBase.ValueDataTypeIdEnum.IntegerValue, reloaded.DataTypeId)
        Assert.Equal("Count", reloaded.RemoteRequestCommandLabel)
    End Sub
End Class
