' Wraps System.DirectoryServices to create, find, change, list and delete users and groups under a
' server entry given by a path string. Each public method opens its own DirectoryEntry from
' ServerName, so no state is shared between calls. Several methods check that an object exists
' first through FindUser or FindGroup. FindUser calls itself to check group membership after a
' credential check succeeds. Errors are caught and handled in one of two ways: a few specific
' error numbers become a False or Nothing result, and any other error is raised again through
' Err.Raise with the same number.
Imports System.DirectoryServices
Namespace TTDirectoryServices
Public Class TTDirectoryServicesComponent
    ''' <summary>
    ''' Returns True once the user is committed and, where asked, added to the group. A GroupName
    ''' that FindGroup does not report as existing is ignored rather than failing the call.
    ''' </summary>
    Public Function CreateUser(ByVal ServerName As String, ByVal UserName As String, Optional ByVal FullName As String = "", Optional ByVal Description As String = "", Optional ByVal GroupName As String = "", Optional ByVal Password As String = "") As Boolean
        Try
            Dim Root As DirectoryEntry = New DirectoryEntry(ServerName)
            Dim objEntry As DirectoryEntry
            Dim strGroup As String
            ' strGroup is the group the new user joins, or "user" where there is none.
            If Not GroupName = "" Then
                If FindGroup(ServerName, GroupName) = True Then
                    strGroup = GroupName
                Else
                    strGroup = "user"
                End If
            Else
                strGroup = "user"
            End If

            ' The password and both properties are set on the new entry before the single
            ' CommitChanges that writes it.
            objEntry = Root.Children.Add(UserName, "user")
            If Not Password = "" Then
                objEntry.Invoke("SetPassword", New Object() {Password})
            End If
            ' FullName and Description are written even when they are left at their empty
            ' defaults.
            objEntry.Invoke("Put", New Object() {"fullname", FullName})
            objEntry.Invoke("Put", New Object() {"Description", Description})
            objEntry.CommitChanges()
            ' The group add runs after the commit and passes the user's path. Because the test
            ' compares against the "user" marker, a group literally named user is never joined.
            If Not strGroup = "user" Then
                Root.Children.Find(strGroup, "group").Invoke("Add", New Object() {objEntry.Path})
            End If
            Return True
        Catch ex As Exception
            ' Only this one error number turns into a False result; any other error is raised
            ' again with its number.
            If Err.Number = -2147022672 Then
                'error of already exisitin user
                Return False
            Else
                Err.Raise(Err.Number)
            End If

        End Try
    End Function

    ''' <summary>
    ''' Returns False, without removing anything, when FindUser does not find the account by name
    ''' alone, with no group or password given.
    ''' </summary>
    Public Function DeleteUser(ByVal ServerName As String, ByVal UserName As String) As Boolean
        Try
            Dim Root As DirectoryEntry = New DirectoryEntry(ServerName)
            Dim objEntries As DirectoryEntries = Root.Children
            Dim objEntry As DirectoryEntry

            If FindUser(ServerName, UserName) = True Then
                ' This Find has no class filter, unlike the "user"-typed lookup inside FindUser,
                ' so it matches the child by name alone.
                objEntry = objEntries.Find(UserName)
                objEntries.Remove(objEntry)
                DeleteUser = True
            Else
                DeleteUser = False
            End If
        Catch ex As Exception
            Err.Raise(Err.Number)
        End Try
    End Function

    ''' <summary>
    ''' Of the optional arguments, only Password is applied. The result stays False when the found
    ''' entry's Name is empty.
    ''' </summary>
    Public Function ModifyUser(ByVal ServerName As String, ByVal UserName As String, Optional ByVal FullName As String = "", Optional ByVal Description As String = "", Optional ByVal Password As String = "", Optional ByVal colGroupName As Collection = Nothing) As Boolean
        Try

            Dim objEntry As DirectoryEntry = New DirectoryEntry(ServerName)
            Dim objUser As DirectoryEntry = objEntry.Children.Find(UserName)

            If Not objUser.Name = "" Then
                If Not Password = "" Then
                    objUser.Invoke("SetPassword", New Object() {Password})
                End If
                objUser.CommitChanges()
                ModifyUser = True
            End If

        Catch ex As Exception
            Err.Raise(Err.Number)
        End Try

    End Function

    ''' <summary>
    ''' Returns True when a child of class "group" with this name exists. The error number in the
    ''' Catch becomes False, and anything else is raised again.
    ''' </summary>
    Public Function FindGroup(ByVal ServerName As String, ByVal GroupName As String) As Boolean
        Try
            Dim objEntry As DirectoryEntry = New DirectoryEntry(ServerName)
            Dim objGroup As DirectoryEntry
            objGroup = objEntry.Children.Find(GroupName, "group")
            If objGroup.Name <> "" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            If Err.Number = -2147022676 Then
                'error of namr not fond
                Return False
            Else
                Err.Raise(Err.Number)
            End If

        End Try
    End Function

    ''' <summary>
    ''' Escapes the characters that are special in an LDAP search filter. Backslash is replaced
    ''' first so that the backslashes added by later replacements are not escaped again; for example
    ''' a*(b becomes a\2a\28b. A value of Nothing is returned as Nothing.
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(ByVal Value As String) As String
        If Value Is Nothing Then
            Return Value
        End If
        Return Value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
    End Function

    ''' <summary>
    ''' Takes one of four paths depending on which of GroupName and Password are given: credential
    ''' bind plus membership, membership only, credential bind only, or a plain lookup by name with
    ''' class user.
    ''' </summary>
    Public Function FindUser(ByVal ServerName As String, ByVal UserName As String, Optional ByVal Password As String = "", Optional ByVal GroupName As String = "") As Boolean
        Try
            Dim objEntry As DirectoryEntry = New DirectoryEntry(ServerName)
            Dim objUser As DirectoryEntry
            FindUser = False

            If Not GroupName = "" Then
                If Not Password = "" Then 'group check and user check with password
                    Dim objUsr As DirectoryEntry = New DirectoryEntry(ServerName, UserName, Password)
                    Dim objUsrSearcher As DirectorySearcher = New DirectorySearcher(objUsr)
                    objUsrSearcher.Filter = ("(SAMAccountName=" & EscapeLdapFilterValue(UserName) & ")")
                    ' The bind with the given credentials happens on this call, so wrong
                    ' credentials raise here and end up in the Catch block. Reaching the next line
                    ' means the bind and the search did not throw; the group's members are then checked.
                    objUsrSearcher.FindOne()
                    ' Recursing with Password omitted takes the membership branch, so once the
                    ' bind has succeeded the result depends only on the group check.
                    FindUser = FindUser(ServerName, UserName, , GroupName)
                Else 'group check and user check without password
                    ' The group is found by name with no class filter.
                    Dim objGrp As DirectoryEntry = objEntry.Children.Find(GroupName)
                    Dim objUsr As Object
                    'Applying dynamic cast since GroupMember is an Object
                    Dim objGrpMembers = objGrp.Invoke("members")
                    'Iterates on the members(each being an object type)
                    For Each objUsr In objGrpMembers
                        Dim objMember As DirectoryEntry = New DirectoryEntry(objUsr)
                        ' Members are matched on their Name only. The loop stops at the first
                        ' match, and an empty group leaves the False set earlier.
                        If objMember.Name = UserName Then
                            FindUser = True
                            Exit For
                        Else
                            FindUser = False
                        End If
                    Next
                End If
            Else
                If Not Password = "" Then
                    Dim objUsr As DirectoryEntry = New DirectoryEntry(ServerName, UserName, Password)
                    Dim objUsrSearcher As DirectorySearcher = New DirectorySearcher(objUsr)
                    objUsrSearcher.Filter = ("(SAMAccountName=" & EscapeLdapFilterValue(UserName) & ")")
                    objUsrSearcher.FindOne()
                    ' Returns True as soon as FindOne comes back without an exception; the
                    ' returned result itself is not inspected.
                    FindUser = True

                Else
                    objUser = objEntry.Children.Find(UserName, "user")
                    If Not objUser.Name = "" Then
                        FindUser = True
                    Else
                        FindUser = False
                    End If
                End If

            End If
        Catch ex As Exception
            ' These two error numbers give False instead of an error; any other error is raised
            ' again.
            If Err.Number = -2147023570 Then
                FindUser = False
            ElseIf Err.Number = -2147022675 Then
                FindUser = False
            Else
                Err.Raise(Err.Number)
            End If
        End Try
    End Function

    ''' <summary>
    ''' An empty GroupName returns False without creating anything. Otherwise the group is added,
    ''' its description is written and the entry is committed.
    ''' </summary>
    Public Function CreateGroup(ByVal ServerName As String, ByVal GroupName As String, Optional ByVal Description As String = "", Optional ByVal colUsers As Collection = Nothing) As Boolean
        Try
            Dim Root As DirectoryEntry = New DirectoryEntry(ServerName)
            Dim objEntry As DirectoryEntry

            If Not GroupName = "" Then
                objEntry = Root.Children.Add(GroupName, "group")
                objEntry.Invoke("Put", New Object() {"description", Description})
                objEntry.CommitChanges()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Err.Raise(Err.Number)
        End Try
    End Function

    ''' <summary>
    ''' Returns True for any non-empty name, whether or not a group was actually found and removed;
    ''' it returns False only for an empty name.
    ''' </summary>
    Public Function DeleteGroup(ByVal ServerName As String, ByVal groupName As String) As Boolean
        Try
            Dim Root As DirectoryEntry = New DirectoryEntry(ServerName)

            If Not groupName = "" Then
                Dim objEntries As DirectoryEntries = Root.Children
                Dim objEntry As DirectoryEntry
                If FindGroup(ServerName, groupName) = True Then
                    objEntry = objEntries.Find(groupName)
                    objEntries.Remove(objEntry)
                End If
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Err.Raise(Err.Number)
        End Try
    End Function

    ''' <summary>
    ''' Returns False when FindGroup reports the group missing. The description is overwritten even
    ''' when it is left at its empty default.
    ''' </summary>
    Public Function ModifyGroup(ByVal ServerName As String, ByVal GroupName As String, Optional ByVal Description As String = "", Optional ByVal colUsersList As Collection = Nothing) As Boolean
        Try

            Dim objEntry As DirectoryEntry = New DirectoryEntry(ServerName)
            Dim objGroup As DirectoryEntry
            Dim i As Integer
            Dim objUserEntry As DirectoryEntry

            If FindGroup(ServerName, GroupName) = True Then
                objGroup = objEntry.Children.Find(GroupName, "group")

                objGroup.Invoke("Put", New Object() {"Description", Description})
                If Not IsNothing(colUsersList) Then
                    ' Collection indexes start at 1. Each name is looked up without a class filter
                    ' and added to the group by its path, and the changes are committed once after
                    ' the loop.
                    For i = 1 To colUsersList.Count
                        objUserEntry = objEntry.Children.Find(colUsersList.Item(i))
                        objGroup.Invoke("Add", New Object() {objUserEntry.Path})
                    Next i
                End If
                objGroup.CommitChanges()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception

            Err.Raise(Err.Number)
        End Try
    End Function

    Public Function DeleteGroupUser(ByVal ServerName As String, ByVal GroupName As String, ByVal colUserList As Collection) As Boolean
        Try
            DeleteGroupUser = False

            Dim objServerEntry As DirectoryEntry
            Dim objGroupEntry As DirectoryEntry
            Dim i As Integer
            Dim objUserEntry As DirectoryEntry


            objServerEntry = New DirectoryEntry(ServerName)
            objGroupEntry = objServerEntry.Children.Find(GroupName, "group")

            ' A missing group does not reach this check, because Find raises and the Catch raises
            ' the error again.
            If objGroupEntry.Name <> "" Then
                If Not IsNothing(colUserList) Then
                    For i = 1 To colUserList.Count
                        ' Each iteration overwrites the result, so only the last user counts. For
                        ' the list a, b where only a is a member, a is removed but the result is
                        ' False.
                        If FindUser(ServerName, colUserList.Item(i), , GroupName) = True Then
                            objUserEntry = objServerEntry.Children.Find(colUserList.Item(i))

                            objGroupEntry.Invoke("Remove", New Object() {objUserEntry.Path})
                            DeleteGroupUser = True
                        Else
                            DeleteGroupUser = False
                        End If
                    Next i
                End If
            End If
        Catch ex As Exception
            Err.Raise(Err.Number)
        End Try
    End Function

    ''' <summary>
    ''' With GroupName, lists the names of the group's members. Without it, searches the whole
    ''' subtree for objects of class user and collects every value of their name property.
    ''' </summary>
    Public Function UsersList(ByVal ServerName As String, Optional ByVal GroupName As String = "") As Collection
        Try
            Dim Root As DirectoryEntry = New DirectoryEntry(ServerName)
            Dim colUsers As New Collection
            If Not GroupName = "" Then
                Dim objGroup As DirectoryEntry = Root.Children.Find(groupName) 'for group based
                Dim objUser As Object
                If objGroup.Name = "" Then
                    ' Exit Function here returns Nothing, not an empty collection.
                    Exit Function
                End If
                'Applying dynamic cast since GroupMember is an Object
                Dim Groupmembers = objGroup.Invoke("members")
                'Iterates on the members(each being an object type)
                For Each objUser In Groupmembers
                    Dim user As DirectoryEntry = New DirectoryEntry(objUser)
                    colUsers.Add(user.Name)
                Next

                UsersList = colUsers
            Else


                'without groupName filter 
                Root.RefreshCache()
                Dim objAdsSearcher As DirectorySearcher = New DirectorySearcher(Root)
                objAdsSearcher.Filter = ("(&(objectClass=user))")
                objAdsSearcher.SearchScope = System.DirectoryServices.SearchScope.Subtree
                Dim colResults As SearchResultCollection = objAdsSearcher.FindAll()

                Dim colProperties As PropertyCollection
                Dim objResult As SearchResult
                Dim objUserSearchEntry As DirectoryEntry

                If colResults.Count <> 0 Then
                    For Each objResult In colResults
                        objUserSearchEntry = objResult.GetDirectoryEntry()
                        colProperties = objUserSearchEntry.Properties
                        ' The name property may hold several values, and each one is added as its
                        ' own item.
                        For Each objValue In colProperties.Item("name")
                            colUsers.Add(objValue.ToString)
                        Next
                    Next
                End If
                ' The search results are disposed before returning; only the collected strings are
                ' kept.
                colResults.Dispose()
                UsersList = colUsers

            End If
        Catch ex As Exception
            Err.Raise(Err.Number)
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing rather than an empty collection when the subtree search finds no groups,
    ''' because GroupsList is only assigned inside the If.
    ''' </summary>
    Public Function GroupsList(ByVal ServerName As String) As Collection
        Try
            Dim colgroups As New Collection
            Dim objGroupSearch As DirectoryEntry = New DirectoryEntry(ServerName)

            objGroupSearch.RefreshCache()
            Dim objGpSearcher As DirectorySearcher = New DirectorySearcher(objGroupSearch)
            objGpSearcher.Filter = ("(&(objectClass=group))")
            objGpSearcher.SearchScope = System.DirectoryServices.SearchScope.Subtree
            Dim colResults As SearchResultCollection = objGpSearcher.FindAll()

            Dim objResult As SearchResult
            Dim objGroupEntry As DirectoryEntry
            If colResults.Count <> 0 Then
                For Each objResult In colResults
                    objGroupEntry = objResult.GetDirectoryEntry()
                    colgroups.Add(objGroupEntry.Name)
                Next
                GroupsList = colgroups
            End If
            colResults.Dispose()
        Catch ex As Exception
            Err.Raise(Err.Number)
        End Try
    End Function

    ''' <summary>
    ''' Returns a collection whose first item is the fullname value and whose second is the
    ''' Description value. The two caught error numbers give Nothing instead, and other errors are
    ''' raised again.
    ''' </summary>
    Public Function getUserDetails(ByVal ServerName As String, ByVal UserName As String) As Collection
        Try
            Dim Root As DirectoryEntry = New DirectoryEntry(ServerName)
            Dim objUser As DirectoryEntry = Root.Children.Find(UserName, "user")
            Dim colProperties As New Collection


            'If not fullname in user properties thn goes err
            colProperties.Add(objUser.Invoke("get", New Object() {"fullname"}))
            colProperties.Add(objUser.Invoke("get", New Object() {"Description"}))

            getUserDetails = colProperties
        Catch ex As Exception
            If Err.Number = -2147023570 Then
                getUserDetails = Nothing
            ElseIf Err.Number = -2147022675 Then
                getUserDetails = Nothing
            Else
                Err.Raise(Err.Number)
            End If
        End Try

    End Function


End Class
End Namespace
