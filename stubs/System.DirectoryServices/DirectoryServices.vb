' Stand-in for the Windows directory (System.DirectoryServices), which does not run on this system.
' It holds only the types and members that RALVOTRO.FRW calls, over one in-memory directory per
' server path (case-insensitive), shared by the process, of users and groups. Errors go out through
' Err.Raise with the numbers the callers check for.
Namespace System.DirectoryServices

    Public Enum SearchScope
        Subtree = 2
    End Enum

    ''' <summary>
    ''' A user or group: its name, class, password, properties and, for a group, its members.
    ''' </summary>
    Friend Class DirectoryObject
        Public Store As DirectoryStore
        Public Name As String
        Public SchemaClass As String
        Public Password As String = ""
        Public ReadOnly Properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Members As New List(Of DirectoryObject)
    End Class

    ''' <summary>
    ''' The objects of one server path, by name.
    ''' </summary>
    Friend Class DirectoryStore
        Public Const NameExists As Integer = -2147022672
        Public Const UserNotFound As Integer = -2147022675
        Public Const GroupNotFound As Integer = -2147022676
        Public Const LogonFailure As Integer = -2147023570

        Private Shared ReadOnly Stores As New ConcurrentDictionary(Of String, DirectoryStore)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Path As String
        Public ReadOnly Objects As New Dictionary(Of String, DirectoryObject)(StringComparer.OrdinalIgnoreCase)

        Private Sub New(ByVal path As String)
            Me.Path = path
        End Sub

        Public Shared Function Open(ByVal path As String) As DirectoryStore
            Return Stores.GetOrAdd(path, Function(p) New DirectoryStore(p))
        End Function

        ''' <summary>
        ''' The object of that name, of that class where one is given; else "group not found" for
        ''' a group and "user not found" otherwise.
        ''' </summary>
        Public Function Find(ByVal name As String, Optional ByVal schemaClass As String = "") As DirectoryObject
            Dim found As DirectoryObject = Nothing
            If Not Objects.TryGetValue(name, found) OrElse (schemaClass <> "" AndAlso LCase(schemaClass) <> found.SchemaClass) Then
                Err.Raise(If(LCase(schemaClass) = "group", GroupNotFound, UserNotFound))
            End If
            Return found
        End Function

        ''' <summary>
        ''' The object that an entry path such as "WinNT://SERVER/name" names.
        ''' </summary>
        Public Function FindByPath(ByVal path As String) As DirectoryObject
            Return Find(Mid(path, InStrRev(path, "/") + 1))
        End Function
    End Class

    Public Class DirectoryEntry
        Friend ReadOnly Store As DirectoryStore
        ' Nothing for the entry of the server path itself.
        Friend ReadOnly Entry As DirectoryObject
        Private ReadOnly strUserName As String
        Private ReadOnly strPassword As String
        ' True for an entry made by Children.Add until its CommitChanges.
        Friend IsNew As Boolean

        Public Sub New(ByVal path As String)
            Store = DirectoryStore.Open(path)
        End Sub

        ''' <summary>
        ''' Bound with a user's name and password, which a search from this entry checks.
        ''' </summary>
        Public Sub New(ByVal path As String, ByVal username As String, ByVal password As String)
            Me.New(path)
            strUserName = username
            strPassword = password
        End Sub

        ''' <summary>
        ''' Wraps an object as returned by Invoke("members").
        ''' </summary>
        Public Sub New(ByVal adsObject As Object)
            Entry = adsObject
            Store = Entry.Store
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return If(Entry Is Nothing, Store.Path, Entry.Name)
            End Get
        End Property

        Public ReadOnly Property Path As String
            Get
                Return If(Entry Is Nothing, Store.Path, Store.Path & "/" & Entry.Name)
            End Get
        End Property

        Public ReadOnly Property Children As DirectoryEntries
            Get
                Return New DirectoryEntries(Store)
            End Get
        End Property

        Public ReadOnly Property Properties As PropertyCollection
            Get
                Return New PropertyCollection(Entry)
            End Get
        End Property

        ''' <summary>
        ''' SetPassword(password), Put(name, value), get(name), members, and a group's Add(path)
        ''' and Remove(path). All but Put and SetPassword on a new entry take effect at once.
        ''' </summary>
        Public Function Invoke(ByVal methodName As String, ByVal ParamArray args() As Object) As Object
            Dim value As Object = Nothing
            Select Case LCase(methodName)
                Case "setpassword"
                    Entry.Password = args(0)
                Case "put"
                    Entry.Properties(args(0)) = args(1)
                Case "get"
                    If Not Entry.Properties.TryGetValue(args(0), value) Then
                        Err.Raise(5, , "The property " & args(0) & " is not set.")
                    End If
                Case "members"
                    value = Entry.Members.ToArray()
                Case "add"
                    Dim member As DirectoryObject = Store.FindByPath(args(0))
                    If Not Entry.Members.Contains(member) Then Entry.Members.Add(member)
                Case "remove"
                    Entry.Members.Remove(Store.FindByPath(args(0)))
                Case Else
                    Err.Raise(438, , "Unknown method " & methodName & ".")
            End Select
            Return value
        End Function

        ''' <summary>
        ''' Saves a new entry into the directory; its name must not be taken.
        ''' </summary>
        Public Sub CommitChanges()
            If IsNew Then
                If Store.Objects.ContainsKey(Entry.Name) Then Err.Raise(DirectoryStore.NameExists)
                Store.Objects.Add(Entry.Name, Entry)
                IsNew = False
            End If
        End Sub

        ''' <summary>
        ''' The store is always current, so there is nothing to reload.
        ''' </summary>
        Public Sub RefreshCache()
        End Sub

        ''' <summary>
        ''' Raises a logon failure where this entry is bound with an unknown user or a wrong
        ''' password.
        ''' </summary>
        Friend Sub CheckLogon()
            If strUserName Is Nothing Then Return
            Dim user As DirectoryObject = Nothing
            If Not Store.Objects.TryGetValue(strUserName, user) OrElse user.SchemaClass <> "user" OrElse user.Password <> strPassword Then
                Err.Raise(DirectoryStore.LogonFailure)
            End If
        End Sub
    End Class

    Public Class DirectoryEntries
        Private ReadOnly Store As DirectoryStore

        Friend Sub New(ByVal store As DirectoryStore)
            Me.Store = store
        End Sub

        ''' <summary>
        ''' A new user or group entry, saved by its CommitChanges.
        ''' </summary>
        Public Function Add(ByVal name As String, ByVal schemaClassName As String) As DirectoryEntry
            If LCase(schemaClassName) <> "user" AndAlso LCase(schemaClassName) <> "group" Then
                Err.Raise(5, , "Unknown class " & schemaClassName & ".")
            End If
            Dim newEntry As New DirectoryObject With {.Store = Store, .Name = name, .SchemaClass = LCase(schemaClassName)}
            newEntry.Properties("name") = name
            Return New DirectoryEntry(newEntry) With {.IsNew = True}
        End Function

        Public Function Find(ByVal name As String, Optional ByVal schemaClassName As String = "") As DirectoryEntry
            Return New DirectoryEntry(Store.Find(name, schemaClassName))
        End Function

        ''' <summary>
        ''' Deletes the entry, and with it its membership of every group.
        ''' </summary>
        Public Sub Remove(ByVal entry As DirectoryEntry)
            Store.Objects.Remove(entry.Entry.Name)
            For Each other As DirectoryObject In Store.Objects.Values
                other.Members.Remove(entry.Entry)
            Next
        End Sub
    End Class

    Public Class PropertyCollection
        Private ReadOnly Entry As DirectoryObject

        Friend Sub New(ByVal entry As DirectoryObject)
            Me.Entry = entry
        End Sub

        ''' <summary>
        ''' The values of a property: none where it is not set.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object()
            Get
                Dim value As Object = Nothing
                Return If(Entry.Properties.TryGetValue(propertyName, value), New Object() {value}, New Object() {})
            End Get
        End Property
    End Class

    Public Class DirectorySearcher
        Private ReadOnly SearchRoot As DirectoryEntry
        Public Property Filter As String
        Public Property SearchScope As SearchScope

        Public Sub New(ByVal searchRoot As DirectoryEntry)
            Me.SearchRoot = searchRoot
        End Sub

        Public Function FindOne() As SearchResult
            Dim results As SearchResultCollection = FindAll()
            Return If(results.Count = 0, Nothing, results(0))
        End Function

        ''' <summary>
        ''' Serves the filters (objectClass=...) and (SAMAccountName=...), the latter with its \XX
        ''' escapes, alone or inside (&amp;...).
        ''' </summary>
        Public Function FindAll() As SearchResultCollection
            SearchRoot.CheckLogon()
            Dim term As Match = Regex.Match(Filter, "\((objectClass|SAMAccountName)=((?:[^()\\]|\\[0-9A-Fa-f]{2})*)\)", RegexOptions.IgnoreCase)
            If Not term.Success Then Err.Raise(5, , "Unsupported filter " & Filter & ".")
            Dim value As String = Regex.Replace(term.Groups(2).Value, "\\([0-9A-Fa-f]{2})", Function(h) ChrW(Convert.ToInt32(h.Groups(1).Value, 16)))
            Dim byClass As Boolean = LCase(term.Groups(1).Value) = "objectclass"
            Dim results As New SearchResultCollection
            For Each candidate As DirectoryObject In SearchRoot.Store.Objects.Values
                If String.Equals(If(byClass, candidate.SchemaClass, candidate.Name), value, StringComparison.OrdinalIgnoreCase) Then
                    results.Add(New SearchResult(candidate))
                End If
            Next
            Return results
        End Function
    End Class

    Public Class SearchResult
        Private ReadOnly Entry As DirectoryObject

        Friend Sub New(ByVal entry As DirectoryObject)
            Me.Entry = entry
        End Sub

        Public Function GetDirectoryEntry() As DirectoryEntry
            Return New DirectoryEntry(Entry)
        End Function
    End Class

    Public Class SearchResultCollection
        Inherits List(Of SearchResult)

        ''' <summary>
        ''' The results hold no handles here, so there is nothing to release.
        ''' </summary>
        Public Sub Dispose()
        End Sub
    End Class

End Namespace
