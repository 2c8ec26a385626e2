' Stand-in for the Redemption library: folders of the in-memory mailbox, their subfolders and their items.

Public Class RDOFolder
    Private ReadOnly _store As RDOStore
    ''' <summary>The saved state of each item, in the order the items came into the folder.</summary>
    Friend ReadOnly Messages As New List(Of RDOMail)
    Friend ReadOnly SubFolders As New List(Of RDOFolder)

    Public Property Name As String
    Public ReadOnly Property EntryID As String = RDOStore.NewEntryID()
    Public Property DefaultItemType As rdoItemType
    Public ReadOnly Property Parent As RDOFolder

    Friend Sub New(folderName As String, itemType As rdoItemType, parentFolder As RDOFolder, store As RDOStore)
        Name = folderName
        DefaultItemType = itemType
        _Parent = parentFolder
        _store = store
    End Sub

    Public ReadOnly Property StoreID As String
        Get
            Return _store.EntryID
        End Get
    End Property

    Public ReadOnly Property Items As RDOItems
        Get
            Return New RDOItems(Me)
        End Get
    End Property

    Public ReadOnly Property Folders As RDOFolders
        Get
            Return New RDOFolders(Me, _store)
        End Get
    End Property

    ''' <summary>Copies this folder, its items and its subfolders into Destination, all with new EntryIDs.</summary>
    Public Function CopyTo(Destination As RDOFolder) As RDOFolder
        Dim copy As New RDOFolder(Name, DefaultItemType, Destination, _store)
        For Each message As RDOMail In Messages
            copy.Messages.Add(message.Clone(copy, RDOStore.NewEntryID()))
        Next
        For Each subFolder As RDOFolder In SubFolders.ToList()
            subFolder.CopyTo(copy)
        Next
        Destination.SubFolders.Add(copy)
        Return copy
    End Function

    Public Sub MoveTo(Destination As RDOFolder)
        _Parent.SubFolders.Remove(Me)
        Destination.SubFolders.Add(Me)
        _Parent = Destination
    End Sub

    Friend Function Find(folderID As String) As RDOFolder
        If EntryID = folderID Then Return Me
        For Each subFolder As RDOFolder In SubFolders.ToList()
            Dim found As RDOFolder = subFolder.Find(folderID)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    Friend Function IndexOf(itemID As String) As Integer
        Return Messages.FindIndex(Function(m) m.EntryID = itemID)
    End Function

    Friend Function Store As RDOStore
        Return _store
    End Function
End Class

Public Class RDOFolders
    Private ReadOnly _folder As RDOFolder
    Private ReadOnly _store As RDOStore

    Friend Sub New(folder As RDOFolder, store As RDOStore)
        _folder = folder
        _store = store
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _folder.SubFolders.Count
        End Get
    End Property

    ''' <summary>The subfolder at this 1-based index, or with this name (ignoring case), or Nothing.</summary>
    Public Function Item(Index As Object) As RDOFolder
        If Not TypeOf Index Is String Then Return _folder.SubFolders(CInt(Index) - 1)
        Return _folder.SubFolders.Find(Function(f) StrComp(f.Name, CStr(Index), CompareMethod.Text) = 0)
    End Function

    ''' <summary>Type is an rdoDefaultFolders value; it gives the new folder's DefaultItemType.</summary>
    Public Function Add(Name As String, Optional Type As Object = Nothing) As RDOFolder
        If Item(Name) IsNot Nothing Then Throw New Runtime.InteropServices.COMException("A folder named " & Name & " already exists")
        Dim itemType As rdoItemType = rdoItemType.olMailItem
        If Type IsNot Nothing Then
            Select Case CType(Type, rdoDefaultFolders)
                Case rdoDefaultFolders.olFolderCalendar : itemType = rdoItemType.olAppointmentItem
                Case rdoDefaultFolders.olFolderContacts : itemType = rdoItemType.olContactItem
                Case rdoDefaultFolders.olFolderJournal : itemType = rdoItemType.olJournalItem
                Case rdoDefaultFolders.olFolderNotes : itemType = rdoItemType.olNoteItem
                Case rdoDefaultFolders.olFolderTasks : itemType = rdoItemType.olTaskItem
            End Select
        End If
        Dim folder As New RDOFolder(Name, itemType, _folder, _store)
        _folder.SubFolders.Add(folder)
        Return folder
    End Function
End Class

''' <summary>
''' The items of a folder. After MAPITable.Filter.Restrict, this object holds only the items that
''' match the filter.
''' </summary>
Public Class RDOItems
    Implements IEnumerable

    Private ReadOnly _folder As RDOFolder
    Private _table As MAPITable
    Friend Restriction As Restriction

    Friend Sub New(folder As RDOFolder)
        _folder = folder
    End Sub

    Public ReadOnly Property MAPITable As MAPITable
        Get
            If _table Is Nothing Then _table = New MAPITable(Me)
            Return _table
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return Saved().Count
        End Get
    End Property

    ''' <summary>1-based, in the order the items came into the folder.</summary>
    Public Function Item(Index As Integer) As RDOMail
        Return Saved()(Index - 1).Clone(_folder, Nothing)
    End Function

    ''' <summary>A new item of the type that fits the message class; it enters the folder when saved.</summary>
    Public Function Add(Optional MessageClass As String = "IPM.Note") As RDOMail
        Return RDOMail.Create(MessageClass, _folder)
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Saved().Select(Function(m) m.Clone(_folder, Nothing)).ToList().GetEnumerator()
    End Function

    Private Function Saved() As List(Of RDOMail)
        Return _folder.Messages.Where(Function(m) Restriction Is Nothing OrElse Restriction.Matches(m)).ToList()
    End Function
End Class
