' Drives the directory component against the in-memory directory. Each test works under a server
' path of its own. Users builds the name Collection that the group methods take. Names sorts
' returned names so comparisons do not depend on listing order.
Imports RALVOTRO.FRW.TTDirectoryServices

''' <summary>
''' Each test works on a server path of its own in the directory stand-in.
''' </summary>
Public Class DirectoryTests
    Private ReadOnly objDir As New TTDirectoryServicesComponent
    ''' <summary>
    ''' xUnit creates a new instance for every test, so each test gets a fresh GUID path. The
    ''' directory keeps one shared store per path for the whole process, so tests never see each
    ''' other's users or groups.
    ''' </summary>
    Private ReadOnly strServer As String = "WinNT://BRANCH" & Guid.NewGuid().ToString("N")

    Private Shared Function Names(ByVal col As Collection) As String()
        Return col.Cast(Of String)().OrderBy(Function(s) s).ToArray()
    End Function

    Private Shared Function Users(ByVal ParamArray strNames() As String) As Collection
        Dim col As New Collection
        For Each strName As String In strNames
            col.Add(strName)
        Next
        Return col
    End Function

    <Fact>
    Public Sub UserIsCreatedModifiedAndDeleted()
        Assert.True(objDir.CreateUser(strServer, "asha", "Asha Rao", "Teller", , "pw1"))
        ' Names are compared without regard to case, so ASHA clashes with asha and creation fails.
        Assert.False(objDir.CreateUser(strServer, "ASHA", "Another Asha"))
        Assert.True(objDir.ModifyUser(strServer, "asha", Password:="pw2"))
        Assert.True(objDir.FindUser(strServer, "asha", "pw2"))
        ' After the change only the new password logs on; the old one fails.
        Assert.False(objDir.FindUser(strServer, "asha", "pw1"))
        Assert.True(objDir.DeleteUser(strServer, "asha"))
        Assert.False(objDir.FindUser(strServer, "asha"))
        ' Deleting a user who no longer exists returns False.
        Assert.False(objDir.DeleteUser(strServer, "asha"))
        ' A user created into a group is made a user and joins the group.
        objDir.CreateGroup(strServer, "tellers")
        Assert.True(objDir.CreateUser(strServer, "ben", , , "tellers"))
        Assert.True(objDir.FindUser(strServer, "ben", , "tellers"))
    End Sub

    <Fact>
    Public Sub UserIsFoundByNamePasswordAndGroupAndItsDetailsRead()
        objDir.CreateUser(strServer, "asha", "Asha Rao", "Teller", , "pw1")
        objDir.CreateUser(strServer, "ben", "Ben Ng", "Clerk", , "pw2")
        objDir.CreateGroup(strServer, "tellers")
        objDir.ModifyGroup(strServer, "tellers", , Users("asha"))
        Assert.True(objDir.FindUser(strServer, "asha"))
        Assert.False(objDir.FindUser(strServer, "carl"))
        ' A group's name is not found as a user.
        Assert.False(objDir.FindUser(strServer, "tellers"))
        Assert.False(objDir.FindUser(strServer, "carl", "pw1"))
        Assert.True(objDir.FindUser(strServer, "asha", , "tellers"))
        Assert.False(objDir.FindUser(strServer, "ben", , "tellers"))
        ' With a password the user must still be a member of the group.
        Assert.True(objDir.FindUser(strServer, "asha", "pw1", "tellers"))
        Assert.False(objDir.FindUser(strServer, "ben", "pw2", "tellers"))
        ' The details come back as full name, then description. An unknown user gives Nothing.
        Assert.Equal(New String() {"Asha Rao", "Teller"}, objDir.getUserDetails(strServer, "asha").Cast(Of String)())
        Assert.Null(objDir.getUserDetails(strServer, "carl"))
    End Sub

    <Fact>
    Public Sub UsersAreListedAllOrOfAGroup()
        objDir.CreateUser(strServer, "asha")
        objDir.CreateUser(strServer, "ben")
        objDir.CreateGroup(strServer, "tellers", , Nothing)
        Assert.Empty(objDir.UsersList(strServer, "tellers"))
        objDir.ModifyGroup(strServer, "tellers", , Users("ben"))
        Assert.Equal(New String() {"asha", "ben"}, Names(objDir.UsersList(strServer)))
        Assert.Equal(New String() {"ben"}, Names(objDir.UsersList(strServer, "tellers")))
    End Sub

    <Fact>
    Public Sub GroupsAreCreatedModifiedFoundListedAndDeleted()
        ' A server with no groups is expected to give Nothing, not an empty Collection.
        Assert.Null(objDir.GroupsList(strServer))
        Assert.True(objDir.CreateGroup(strServer, "tellers", "Front desk"))
        Assert.True(objDir.CreateGroup(strServer, "clerks"))
        Assert.False(objDir.CreateGroup(strServer, ""))
        ' Group look-up ignores case.
        Assert.True(objDir.FindGroup(strServer, "Tellers"))
        Assert.False(objDir.FindGroup(strServer, "auditors"))
        objDir.CreateUser(strServer, "asha")
        Assert.True(objDir.ModifyGroup(strServer, "tellers", "Counter", Users("asha")))
        ' Modifying a group that does not exist returns False.
        Assert.False(objDir.ModifyGroup(strServer, "auditors", "Audit"))
        Assert.Equal(New String() {"asha"}, Names(objDir.UsersList(strServer, "tellers")))
        Assert.Equal(New String() {"clerks", "tellers"}, Names(objDir.GroupsList(strServer)))
        Assert.True(objDir.DeleteGroup(strServer, "clerks"))
        Assert.False(objDir.FindGroup(strServer, "clerks"))
        ' Unlike DeleteUser, deleting a group that is already gone is still expected to return
        ' True, while an empty name returns False.
        Assert.True(objDir.DeleteGroup(strServer, "clerks"))
        Assert.False(objDir.DeleteGroup(strServer, ""))
        Assert.Equal(New String() {"tellers"}, Names(objDir.GroupsList(strServer)))
    End Sub

    <Fact>
    Public Sub UsersAreRemovedFromAGroup()
        objDir.CreateUser(strServer, "asha")
        objDir.CreateUser(strServer, "ben")
        objDir.CreateUser(strServer, "carl")
        objDir.CreateGroup(strServer, "tellers")
        objDir.ModifyGroup(strServer, "tellers", , Users("asha", "ben"))
        Assert.True(objDir.DeleteGroupUser(strServer, "tellers", Users("asha")))
        Assert.Equal(New String() {"ben"}, Names(objDir.UsersList(strServer, "tellers")))
        ' Only the last user of the list decides the result.
        Assert.False(objDir.DeleteGroupUser(strServer, "tellers", Users("ben", "carl")))
        Assert.Empty(objDir.UsersList(strServer, "tellers"))
    End Sub
End Class
