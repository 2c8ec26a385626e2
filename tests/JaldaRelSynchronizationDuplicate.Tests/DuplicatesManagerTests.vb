''' <summary>One test a job of FTDuplicatesManager, as a host calls it.</summary>
Public Class DuplicatesManagerTests

    Private Shared Function NewContact(folder As RDOFolder, mobile As String) As RDOContactItem
        Return AddItem(folder, "IPM.Contact", Sub(c)
                                                  c.FirstName = "John"
                                                  c.LastName = "Smith"
                                                  c.MobileTelephoneNumber = mobile
                                              End Sub)
    End Function

    <Fact>
    Public Sub LogOn_IsRefusedWithoutLocalizationAndOpensTheSession()
        Dim manager As New FTDuplicatesManager()
        Dim refused As Exception = Assert.ThrowsAny(Of Exception)(Sub() manager.LogOn(NewAppName(), LogDir, Nothing, True, Nothing))
        Assert.Equal("LogOn() Params not set", refused.Message)

        Dim appName As String = NewAppName()
        Dim hidden As RDOFolder = NewFolder()
        manager.LogOn(appName, LogDir, hidden, False, New FTLocalization With {.BackupFolderName = "B", .ConflictsFolderName = "C", .DuplicateIssuesName = "D"})
        Assert.Equal(appName, FTDuplicatesManager.Title)
        Assert.Equal("Software\braveBex\" & appName & "\default", FTDuplicatesManager.RegistryPathDefault)
        Assert.Same(hidden, FTDuplicatesManager.UpdFolder)
        Assert.Equal(0S, manager.ManageDuplicates(NewContact(NewFolder(), "")))
    End Sub

    <Fact>
    Public Sub FindDuplicates_HandsBackTheTwinInTheItemsFolderOrTheFolderNamed()
        Dim folder As RDOFolder = NewFolder()
        Dim existing As RDOMail = NewContact(folder, "")
        Dim received As RDOMail = NewContact(folder, "555-0199")
        Dim elsewhere As RDOMail = NewContact(NewFolder(), "")
        Using manager As FTDuplicatesManager = LoggedOn()
            Dim found As Array = Nothing
            Assert.Equal(1S, Find(manager, received, found))
            Assert.Equal(existing.EntryID, CType(found.GetValue(0), RDOMail).EntryID)
            Assert.Equal(1, found.Length)

            found = Nothing
            Assert.Equal(1S, manager.FindDuplicates(received, found, elsewhere.Parent.EntryID, elsewhere.Parent.StoreID))
            Assert.Equal(elsewhere.EntryID, CType(found.GetValue(0), RDOMail).EntryID)
        End Using
    End Sub

    <Fact>
    Public Sub ProceedDuplicates_MergesTheReceivedContactIntoItsTwin()
        Dim folder As RDOFolder = NewFolder()
        Dim existing As RDOMail = NewContact(folder, "")
        Dim received As RDOMail = NewContact(folder, "555-0199")
        Using manager As FTDuplicatesManager = LoggedOn()
            Dim found As Array = Nothing
            Find(manager, received, found)
            Assert.Equal(2S, manager.ProceedDuplicates(received, CType(found, Object()), FTDuplicatesManager.eUsrSelection.usrMergeItems, "contact-1"))
        End Using
        Assert.Equal({existing.EntryID}, EntryIDs(folder))
        Assert.Equal("555-0199", CType(folder.Items.Item(1), RDOContactItem).MobileTelephoneNumber)
    End Sub

    <Fact>
    Public Sub ManageDuplicates_FindsAndMergesInOneCall()
        Dim folder As RDOFolder = NewFolder()
        Dim existing As RDOMail = NewContact(folder, "")
        Dim received As RDOMail = NewContact(folder, "555-0199")
        Using manager As FTDuplicatesManager = LoggedOn()
            Assert.Equal(2S, manager.ManageDuplicates(received, "", "", FTDuplicatesManager.eUsrSelection.usrMergeItems, "contact-2"))
        End Using
        Assert.Equal({existing.EntryID}, EntryIDs(folder))
        Assert.Equal("555-0199", CType(folder.Items.Item(1), RDOContactItem).MobileTelephoneNumber)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub Merge_UnitesCategoriesWithTheLocaleListSeparator(saveDebugInfo As Boolean)
        Dim folder As RDOFolder = NewFolder()
        Dim existing As RDOMail = AddItem(folder, "IPM.Contact", Sub(c)
                                                                    c.FirstName = "Ann"
                                                                    c.LastName = "Lee"
                                                                    c.Categories = "B"
                                                                End Sub)
        Dim received As RDOMail = AddItem(folder, "IPM.Contact", Sub(c)
                                                                    c.FirstName = "Ann"
                                                                    c.LastName = "Lee"
                                                                    c.Categories = "A,B"
                                                                End Sub)
        IO.File.Delete(LogDir & "Lib4Dups.err")
        Using manager As FTDuplicatesManager = LoggedOn(saveDebugInfo)
            Assert.Equal(2S, manager.Merge(received, existing))
        End Using
        Assert.Equal("B,A", folder.Items.Item(1).Categories)
        Assert.False(IO.File.Exists(LogDir & "Lib4Dups.err"))
    End Sub

    <Fact>
    Public Sub GetBackupConfiltFolder_CreatesThenFindsTheFoldersUnderTheInboxParent()
        Using manager As FTDuplicatesManager = LoggedOn()
            Dim backups As RDOFolder = Nothing, again As RDOFolder = Nothing, conflicts As RDOFolder = Nothing
            manager.GetBackupConfiltFolder(backups)
            manager.GetBackupConfiltFolder(again)
            manager.GetBackupConfiltFolder(conflicts, False)
            Assert.Equal("Backups", backups.Name)
            Assert.Equal(backups.EntryID, again.EntryID)
            Assert.Equal("Conflicts", conflicts.Name)
            Assert.Equal(backups.Parent.EntryID, conflicts.Parent.EntryID)
            Assert.Equal(FTDuplicatesManager.GetLocalizedText("", "DuplicateIssues"), backups.Parent.Name)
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
            Assert.Equal("<----->", FTDuplicatesManager.GetLocalizedText("", "Inbox"))
        End Using
    End Sub

    <Fact>
    Public Sub Dispose_ReturnsAndClearsTheSharedLocalization()
        Dim manager As FTDuplicatesManager = LoggedOn(True)
        manager.Dispose()
        Assert.Equal("<----->", FTDuplicatesManager.GetLocalizedText("", "BackupsFolder"))
    End Sub

    <Fact>
    Public Sub CallsBeforeLogOn_Return100WhenLoggingAndThrowOtherwise()
        Dim item As RDOMail = NewContact(NewFolder(), "")
        Dim found As Array = Nothing, backups As RDOFolder = Nothing
        Using LoggedOn(True)
            Dim notLoggedOn As New FTDuplicatesManager()
            Assert.Equal(-100S, notLoggedOn.FindDuplicates(item, found))
            Assert.Equal(-100S, notLoggedOn.ProceedDuplicates(item, {item}))
            Assert.Equal(-100S, notLoggedOn.Merge(item, item))
            Assert.Equal(-100S, notLoggedOn.ManageDuplicates(item))
            notLoggedOn.GetBackupConfiltFolder(backups)
            Assert.Null(backups)
        End Using
        Using LoggedOn(False)
            Dim notLoggedOn As New FTDuplicatesManager()
            Assert.Equal("Please logon first", Assert.ThrowsAny(Of Exception)(Sub() notLoggedOn.FindDuplicates(item, found)).Message)
            Assert.ThrowsAny(Of Exception)(Sub() notLoggedOn.ProceedDuplicates(item, {item}))
            Assert.ThrowsAny(Of Exception)(Sub() notLoggedOn.Merge(item, item))
            Assert.ThrowsAny(Of Exception)(Sub() notLoggedOn.GetBackupConfiltFolder(backups))
            Assert.Equal(-100S, notLoggedOn.ManageDuplicates(item))
        End Using
    End Sub
End Class
