''' <summary>One test a job of FTDuplicatesManager, as a host calls it.</summary>
Public Class DuplicatesManagerTests

    ''' <summary>
    ''' Both twins carry these two names, and the received one also gets a mobile number, which the
    ''' merge tests then look for on the existing twin.
    ''' </summary>
    Private Shared ReadOnly JohnSmith As Action(Of Object) = Props("FirstName", "John", "LastName", "Smith")

    ''' <summary>A received John Smith with a mobile number, and his twin without it: {received, existing}.</summary>
    Private Shared Function JohnSmithTwins() As RDOMail()
        ' Index 0 is the item handed to the manager, and index 1 is the twin it is expected to
        ' find and merge into.
        Return NewPair("IPM.Contact", Both(JohnSmith, Props("MobileTelephoneNumber", "555-0199")), JohnSmith)
    End Function

    <Fact>
    Public Sub LogOn_IsRefusedWithoutLocalizationAndOpensTheSession()
        Dim manager As New FTDuplicatesManager()
        ' A Nothing localization is refused with this message, and the same manager then logs on
        ' normally below, so the refusal leaves it usable.
        Dim refused As Exception = Assert.ThrowsAny(Of Exception)(Sub() manager.LogOn(NewAppName(), LogDir, Nothing, True, Nothing))
        Assert.Equal("LogOn() Params not set", refused.Message)

        Dim appName As String = NewAppName()
        Dim hidden As RDOFolder = NewFolder()
        manager.LogOn(appName, LogDir, hidden, False, New FTLocalization With {.BackupFolderName = "B", .ConflictsFolderName = "C", .DuplicateIssuesName = "D"})
        Assert.Equal(appName, FTDuplicatesManager.Title)
        Assert.Equal("Software\braveBex\" & appName & "\default", FTDuplicatesManager.RegistryPathDefault)
        Assert.Same(hidden, FTDuplicatesManager.UpdFolder)
        ' A contact alone in a new folder has no twin, so ManageDuplicates returns 0.
        Assert.Equal(0S, manager.ManageDuplicates(AddItem(NewFolder(), "IPM.Contact", JohnSmith)))
    End Sub

    <Fact>
    Public Sub FindDuplicates_HandsBackTheTwinInTheItemsFolderOrTheFolderNamed()
        Dim pair As RDOMail() = JohnSmithTwins()
        Dim elsewhere As RDOMail = AddItem(NewFolder(), "IPM.Contact", JohnSmith)
        Using manager As FTDuplicatesManager = LoggedOn()
            Dim found As Array = Nothing
            ' With no folder given, the search runs in the received item's own folder and finds
            ' exactly the existing twin.
            Assert.Equal(1S, Find(manager, pair(0), found))
            Assert.Equal(pair(1).EntryID, CType(found.GetValue(0), RDOMail).EntryID)
            Assert.Equal(1, found.Length)

            found = Nothing
            ' Naming another folder by entry ID and store ID moves the search there, so its lone
            ' John Smith is found instead of the twin.
            Assert.Equal(1S, manager.FindDuplicates(pair(0), found, elsewhere.Parent.EntryID, elsewhere.Parent.StoreID))
            Assert.Equal(elsewhere.EntryID, CType(found.GetValue(0), RDOMail).EntryID)
        End Using
    End Sub

    <Fact>
    Public Sub ProceedDuplicates_MergesTheReceivedContactIntoItsTwin()
        Dim pair As RDOMail() = JohnSmithTwins()
        Using manager As FTDuplicatesManager = LoggedOn()
            Dim found As Array = Nothing
            Find(manager, pair(0), found)
            ' The merge must report "2:existing". The check after the Using block reopens the twin
            ' from the store, so the merge must have saved it.
            Assert.Equal("2:existing", Outcome(manager.ProceedDuplicates(pair(0), CType(found, Object()), FTDuplicatesManager.eUsrSelection.usrMergeItems, "contact-1"), pair))
        End Using
        Assert.Equal("555-0199", Reopen(pair(1)).MobileTelephoneNumber)
    End Sub

    <Fact>
    Public Sub ManageDuplicates_FindsAndMergesInOneCall()
        Dim pair As RDOMail() = JohnSmithTwins()
        Using manager As FTDuplicatesManager = LoggedOn()
            Assert.Equal("2:existing", Outcome(manager.ManageDuplicates(pair(0), "", "", FTDuplicatesManager.eUsrSelection.usrMergeItems, "contact-2"), pair))
            Assert.Equal("555-0199", Reopen(pair(1)).MobileTelephoneNumber)

            ' A fresh pair is needed because the first existing twin already holds the number.
            ' With a folder named, the three-argument call still merges, into the copy elsewhere
            ' rather than the twin beside the received item.
            pair = JohnSmithTwins()
            Dim elsewhere As RDOMail = AddItem(NewFolder(), "IPM.Contact", JohnSmith)
            Assert.Equal(2S, manager.ManageDuplicates(pair(0), elsewhere.Parent.EntryID, elsewhere.Parent.StoreID))
            Assert.Equal("555-0199", Reopen(elsewhere).MobileTelephoneNumber)
        End Using
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub Merge_UnitesCategoriesWithTheLocaleListSeparator(saveDebugInfo As Boolean)
        ' Received "A,B" is merged into existing "B". The expected "B,A" keeps the existing order
        ' and appends only the missing category, assuming a comma list separator.
        Dim pair As RDOMail() = NewPair("IPM.Contact", Both(JohnSmith, Props("Categories", "A,B")), Both(JohnSmith, Props("Categories", "B")))
        ' Removing the error log first lets the last assert show that neither debug setting made
        ' this merge log an error.
        IO.File.Delete(LogDir & "Lib4Dups.err")
        Using manager As FTDuplicatesManager = LoggedOn(saveDebugInfo)
            Assert.Equal("2:existing", Outcome(manager.Merge(pair(0), pair(1)), pair))
        End Using
        Assert.Equal("B,A", Reopen(pair(1)).Categories)
        Assert.False(IO.File.Exists(LogDir & "Lib4Dups.err"))
    End Sub

    <Fact>
    Public Sub GetBackupConfiltFolder_CreatesThenFindsTheFoldersUnderTheInboxParent()
        Using manager As FTDuplicatesManager = LoggedOn()
            Dim backups As RDOFolder = Nothing, again As RDOFolder = Nothing, conflicts As RDOFolder = Nothing
            manager.GetBackupConfiltFolder(backups)
            ' A second call must hand back the same folder rather than create another, and False
            ' asks for the conflicts folder instead.
            manager.GetBackupConfiltFolder(again)
            manager.GetBackupConfiltFolder(conflicts, False)
            Assert.Equal("Backups", backups.Name)
            Assert.Equal(backups.EntryID, again.EntryID)
            Assert.Equal("Conflicts", conflicts.Name)
            Assert.Equal(backups.Parent.EntryID, conflicts.Parent.EntryID)
            Assert.Equal(FTDuplicatesManager.GetLocalizedText("", "DuplicateIssues"), backups.Parent.Name)
            ' Both folders share a Duplicate Issues parent, which sits directly under the
            ' mailbox's top folder.
            Assert.Equal(TopFolder().EntryID, backups.Parent.Parent.EntryID)
        End Using
    End Sub

    <Fact>
    Public Sub GetLocalizedText_GivesTheNamesPassedToLogOn()
        Dim appName As String = NewAppName()
        Using LoggedOn(False, appName)
            Assert.Equal("Backups", FTDuplicatesManager.GetLocalizedText("", "BackupsFolder"))
            Assert.Equal("Conflicts", FTDuplicatesManager.GetLocalizedText("", "ConflictsFolder"))
            Assert.Equal("Duplicate Issues " & appName, FTDuplicatesManager.GetLocalizedText("", "DuplicateIssues"))
            ' A key with no localized text gives the placeholder "<----->".
            Assert.Equal("<----->", FTDuplicatesManager.GetLocalizedText("", "Inbox"))
        End Using
    End Sub

    <Fact>
    Public Sub Dispose_ReturnsAndClearsTheSharedLocalization()
        Dim manager As FTDuplicatesManager = LoggedOn(True)
        manager.Dispose()
        ' After Dispose even a known key gives the placeholder, so the localization lives in
        ' shared state that Dispose clears.
        Assert.Equal("<----->", FTDuplicatesManager.GetLocalizedText("", "BackupsFolder"))
    End Sub

    <Fact>
    Public Sub CallsBeforeLogOn_Return100WhenLoggingAndThrowOtherwise()
        Dim item As RDOMail = AddItem(NewFolder(), "IPM.Contact", JohnSmith)
        Dim found As Array = Nothing, backups As RDOFolder = Nothing
        ' notLoggedOn never logs on itself. Whether its calls return -100 or throw follows the
        ' flag given to the other manager's logon, so that setting is shared across instances.
        Using LoggedOn(True)
            Dim notLoggedOn As New FTDuplicatesManager()
            Assert.Equal(-100S, notLoggedOn.FindDuplicates(item, found))
            Assert.Equal(-100S, notLoggedOn.ProceedDuplicates(item, {item}))
            Assert.Equal(-100S, notLoggedOn.Merge(item, item))
            Assert.Equal(-100S, notLoggedOn.ManageDuplicates(item))
            notLoggedOn.GetBackupConfiltFolder(backups)
            ' In this mode the folder call fails quietly, leaving backups Nothing.
            Assert.Null(backups)
        End Using
        Using LoggedOn(False)
            Dim notLoggedOn As New FTDuplicatesManager()
            Assert.Equal("Please logon first", Assert.ThrowsAny(Of Exception)(Sub() notLoggedOn.FindDuplicates(item, found)).Message)
            Assert.ThrowsAny(Of Exception)(Sub() notLoggedOn.ProceedDuplicates(item, {item}))
            Assert.ThrowsAny(Of Exception)(Sub() notLoggedOn.Merge(item, item))
            Assert.ThrowsAny(Of Exception)(Sub() notLoggedOn.GetBackupConfiltFolder(backups))
            ' ManageDuplicates returns -100 here too, even though the other calls throw.
            Assert.Equal(-100S, notLoggedOn.ManageDuplicates(item))
        End Using
    End Sub
End Class
