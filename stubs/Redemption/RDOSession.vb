' Stand-in for the Redemption library: a session over one in-memory mailbox that the whole process shares.

Public Class RDOSession
    Private _store As RDOStore

    ''' <summary>Opens the process-wide default mailbox, made on the first Logon.</summary>
    Public Sub Logon()
        _store = RDOStore.Mailbox
    End Sub

    Public ReadOnly Property Stores As RDOStores
        Get
            Return New RDOStores(Store)
        End Get
    End Property

    Public Function GetDefaultFolder(FolderType As rdoDefaultFolders) As RDOFolder
        Return Store.DefaultFolders(FolderType)
    End Function

    Public Function GetFolderFromID(EntryIDFolder As String, Optional EntryIDStore As String = "") As RDOFolder
        Dim found As RDOFolder = Nothing
        If Len(EntryIDStore) = 0 OrElse EntryIDStore = Store.EntryID Then found = Store.Root.Find(EntryIDFolder)
        If found Is Nothing Then Throw New Runtime.InteropServices.COMException("Folder not found: " & EntryIDFolder)
        Return found
    End Function

    Private ReadOnly Property Store As RDOStore
        Get
            If _store Is Nothing Then Throw New InvalidOperationException("Not logged on")
            Return _store
        End Get
    End Property
End Class

Public Class RDOStores
    Private ReadOnly _default As RDOStore

    Friend Sub New(store As RDOStore)
        _default = store
    End Sub

    Public ReadOnly Property DefaultStore As RDOStore
        Get
            Return _default
        End Get
    End Property
End Class

''' <summary>The mailbox: a top folder with the default folders under it, and the map of named properties.</summary>
Public Class RDOStore
    Private Shared _mailbox As RDOStore
    Private ReadOnly _namedIds As New Dictionary(Of String, Integer)
    Friend ReadOnly Root As RDOFolder
    Friend ReadOnly DefaultFolders As New Dictionary(Of rdoDefaultFolders, RDOFolder)
    Public ReadOnly Property EntryID As String = NewEntryID()

    Private Sub New()
        Root = New RDOFolder("Top of Personal Folders", rdoItemType.olMailItem, Nothing, Me)
        AddDefault(rdoDefaultFolders.olFolderDeletedItems, "Deleted Items")
        AddDefault(rdoDefaultFolders.olFolderSentMail, "Sent Items")
        AddDefault(rdoDefaultFolders.olFolderInbox, "Inbox")
        AddDefault(rdoDefaultFolders.olFolderCalendar, "Calendar")
        AddDefault(rdoDefaultFolders.olFolderContacts, "Contacts")
        AddDefault(rdoDefaultFolders.olFolderJournal, "Journal")
        AddDefault(rdoDefaultFolders.olFolderNotes, "Notes")
        AddDefault(rdoDefaultFolders.olFolderTasks, "Tasks")
    End Sub

    Private Sub AddDefault(kind As rdoDefaultFolders, name As String)
        DefaultFolders(kind) = Root.Folders.Add(name, kind)
    End Sub

    Friend Shared ReadOnly Property Mailbox As RDOStore
        Get
            If _mailbox Is Nothing Then _mailbox = New RDOStore()
            Return _mailbox
        End Get
    End Property

    Friend Shared Function NewEntryID() As String
        Return Guid.NewGuid().ToString("N").ToUpperInvariant()
    End Function

    ''' <summary>
    ''' The tag of a named property, with a zero type: one id per property set and name (or
    ''' numeric id) in this mailbox, from &amp;H8000 up, in the high word.
    ''' </summary>
    Friend Function NamedTag(PropSet As String, ID As Object) As Integer
        Dim key As String = UCase(PropSet) & If(TypeOf ID Is String, "|name:" & ID, "|id:" & (CInt(ID) And &HFFFF))
        If Not _namedIds.ContainsKey(key) Then _namedIds(key) = &H8000 + _namedIds.Count
        Return _namedIds(key) << 16
    End Function
End Class
