' The mailbox, FTDuplicatesManager's shared fields and the registry belong to the whole process:
' tests/xunit.runner.json turns parallelization off.

''' <summary>Fills the stand-in mailbox and logs on as a host would; each test gets its own names.</summary>
Friend Module TestMailbox
    Friend ReadOnly Session As RDOSession = OpenSession()
    Friend ReadOnly LogDir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "DuplicatesTests", Guid.NewGuid().ToString())).FullName & IO.Path.DirectorySeparatorChar

    Private Function OpenSession() As RDOSession
        Dim rdo As New RDOSession()
        rdo.Logon()
        Return rdo
    End Function

    Friend Function TopFolder() As RDOFolder
        Return Session.GetDefaultFolder(rdoDefaultFolders.olFolderInbox).Parent
    End Function

    Friend Function NewFolder() As RDOFolder
        Return TopFolder().Folders.Add("Folder " & Guid.NewGuid().ToString())
    End Function

    Friend Function AddItem(folder As RDOFolder, messageClass As String, fill As Action(Of Object)) As RDOMail
        Dim item As RDOMail = folder.Items.Add(messageClass)
        fill(item)
        item.Save()
        Return item
    End Function

    Friend Function EntryIDs(folder As RDOFolder) As String()
        Return (From item As RDOMail In folder.Items Select item.EntryID).ToArray()
    End Function

    ''' <summary>A manager logged on under its own application name and Duplicate Issues folder.</summary>
    Friend Function LoggedOn(Optional saveDebugInfo As Boolean = False, Optional appName As String = Nothing) As FTDuplicatesManager
        If appName Is Nothing Then appName = NewAppName()
        Dim manager As New FTDuplicatesManager()
        manager.LogOn(appName, LogDir, Nothing, saveDebugInfo, New FTLocalization With {
            .BackupFolderName = "Backups", .ConflictsFolderName = "Conflicts", .DuplicateIssuesName = "Duplicate Issues " & appName})
        Return manager
    End Function

    Friend Function NewAppName() As String
        Return "Tests" & Guid.NewGuid().ToString("N")
    End Function

    Friend Sub SetRegistry(appName As String, valueName As String, value As String)
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\braveBex\" & appName & "\default").SetValue(valueName, value)
    End Sub

    ''' <summary>FindDuplicates of the received item in its own folder: the result and what it handed back.</summary>
    Friend Function Find(manager As FTDuplicatesManager, received As RDOMail, ByRef found As Array) As Short
        found = Nothing
        Return manager.FindDuplicates(received, found)
    End Function

    ''' <summary>Sets each named property to the value after it.</summary>
    Friend Function Props(ParamArray namesAndValues As Object()) As Action(Of Object)
        Return Sub(item)
                   For i As Integer = 0 To namesAndValues.Length - 1 Step 2
                       CallByName(item, CStr(namesAndValues(i)), CallType.Let, namesAndValues(i + 1))
                   Next
               End Sub
    End Function

    Friend Function Both(first As Action(Of Object), second As Action(Of Object)) As Action(Of Object)
        Return Sub(item)
                   first(item)
                   second(item)
               End Sub
    End Function

    ''' <summary>Adds the existing item, then the received one, to a new folder (or the one given): {received, existing}.</summary>
    Friend Function NewPair(messageClass As String, received As Action(Of Object), existing As Action(Of Object), Optional folder As RDOFolder = Nothing) As RDOMail()
        If folder Is Nothing Then folder = NewFolder()
        Dim existingItem As RDOMail = AddItem(folder, messageClass, existing)
        Return {AddItem(folder, messageClass, received), existingItem}
    End Function

    ''' <summary>The result and which of the pair are still in their folder, e.g. "5:received+existing".</summary>
    Friend Function Outcome(result As Short, pair As RDOMail()) As String
        Dim names As String() = {"received", "existing"}
        Return result & ":" & String.Join("+", From i In {0, 1} Where EntryIDs(pair(i).Parent).Contains(pair(i).EntryID) Select names(i))
    End Function

    ''' <summary>The item as it is saved now.</summary>
    Friend Function Reopen(item As RDOMail) As Object
        Return (From saved As RDOMail In item.Parent.Items Where saved.EntryID = item.EntryID).Single()
    End Function

    ''' <summary>Whether FindDuplicates of the received item hands back the existing one.</summary>
    Friend Function FindsTwin(messageClass As String, received As Action(Of Object), existing As Action(Of Object), Optional folder As RDOFolder = Nothing) As Boolean
        Dim pair As RDOMail() = NewPair(messageClass, received, existing, folder)
        Dim found As Array = Nothing
        Using manager As FTDuplicatesManager = LoggedOn()
            Dim result As Short = Find(manager, pair(0), found)
            Assert.Equal(result = 1, found IsNot Nothing)
            Return result = 1 AndAlso CType(found.GetValue(0), RDOMail).EntryID = pair(1).EntryID
        End Using
    End Function
End Module
