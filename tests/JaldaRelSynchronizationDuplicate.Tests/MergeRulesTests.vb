''' <summary>How Merge joins a received item into its twin, sets it aside as a conflict, and backs up first.</summary>
Public Class MergeRulesTests
    ''' <summary>
    ''' Namespace GUID passed to GetIDsFromNames to read the named properties that Merge writes on
    ''' conflict copies.
    ''' </summary>
    Private Const PublicStrings As String = "{00020329-0000-0000-C000-000000000046}"

    ''' <summary>
    ''' Given a manager, merges the received pair(0) into the existing pair(1) and reports the
    ''' result and which items survive. Without one, it logs on a fresh manager, recurses once with
    ''' it and disposes it afterwards.
    ''' </summary>
    Private Shared Function Merge(pair As RDOMail(), Optional manager As FTDuplicatesManager = Nothing, Optional identificator As String = "merge") As String
        If manager IsNot Nothing Then Return Outcome(manager.Merge(pair(0), pair(1), identificator), pair)
        Using loggedOnManager As FTDuplicatesManager = LoggedOn()
            Return Merge(pair, loggedOnManager, identificator)
        End Using
    End Function

    <Fact>
    Public Sub CheckContactsForMerge_NeedsBothNamesElseTheSameCompanyElseAnAddress()
        ' Both names agree, so differing companies do not block the merge: it returns 2 and the
        ' received item is gone. The existing company Acme is kept rather than overwritten.
        Dim pair As RDOMail() = NewPair("IPM.Contact", Props("FirstName", "John", "LastName", "Smith", "CompanyName", "Initech"), Props("FirstName", "John", "LastName", "Smith", "CompanyName", "Acme"))
        Assert.Equal("2:existing", Merge(pair))
        Assert.Equal("Acme", Reopen(pair(1)).CompanyName)
        ' When the existing contact has no company, the merge fills it from the received one.
        pair = NewPair("IPM.Contact", Props("FirstName", "Dora", "LastName", "Eck", "CompanyName", "Eck GmbH"), Props("FirstName", "Dora", "LastName", "Eck"))
        Assert.Equal("2:existing", Merge(pair))
        Assert.Equal("Eck GmbH", Reopen(pair(1)).CompanyName)
        ' A last name on only one side is not enough: the result is 0 and both items stay.
        Assert.Equal("0:received+existing", Merge(NewPair("IPM.Contact", Props("FirstName", "John"), Props("FirstName", "John", "LastName", "Smith"))))
        ' Received CompanyName "ACME " matches existing Companies "Acme" once case and the
        ' trailing space are ignored.
        Assert.Equal("2:existing", Merge(NewPair("IPM.Contact", Props("CompanyName", "ACME "), Props("Companies", "Acme"))))
        Assert.Equal("0:received+existing", Merge(NewPair("IPM.Contact", Props("CompanyName", "Acme"), Props("CompanyName", "Initech"))))
        ' A company present on the received side only does not qualify either.
        Assert.Equal("0:received+existing", Merge(NewPair("IPM.Contact", Props("CompanyName", "Acme"), Props("JobTitle", "CEO"))))
        ' The same address in different slots qualifies. A phone on one side and an address on the
        ' other does not, in either direction.
        Assert.Equal("2:existing", Merge(NewPair("IPM.Contact", Props("Email1Address", "ann@example.com"), Props("Email2Address", "ann@example.com"))))
        Assert.Equal("0:received+existing", Merge(NewPair("IPM.Contact", Props("HomeTelephoneNumber", "555-0100"), Props("Email1Address", "ann@example.com"))))
        Assert.Equal("0:received+existing", Merge(NewPair("IPM.Contact", Props("Email1Address", "ann@example.com"), Props("HomeTelephoneNumber", "555-0100"))))
    End Sub

    <Fact>
    Public Sub MergePhones_FillsTheFirstFreeSlotOfEachChainAndConflictsWhenNoneIsFree()
        Dim names As Action(Of Object) = Props("FirstName", "Ann", "LastName", "Lee")
        Dim pair As RDOMail() = NewPair("IPM.Contact", Both(names, Props("MobileTelephoneNumber", "222-2222", "PrimaryTelephoneNumber", "333-3333", "HomeFaxNumber", "444-4444", "CarTelephoneNumber", "(555) 111-1111")),
                                        Both(names, Props("MobileTelephoneNumber", "111-1111", "HomeFaxNumber", "999-9999", "CarTelephoneNumber", "555-1111111")))
        ' Received Mobile 222-2222 finds Mobile taken by 111-1111 and moves to the free Primary.
        ' Received Primary 333-3333 then finds Primary taken and lands in Business. Fax 444-4444
        ' passes HomeFax (999-9999) and goes to OtherFax. Car (555) 111-1111 equals 555-1111111 by
        ' digits, so nothing is added and Other stays empty.
        Assert.Equal("2:existing", Merge(pair))
        Dim kept As Object = Reopen(pair(1))
        Assert.Equal({"111-1111", "222-2222", "333-3333", "999-9999", "444-4444", "555-1111111", ""},
                     {kept.MobileTelephoneNumber, kept.PrimaryTelephoneNumber, kept.BusinessTelephoneNumber, kept.HomeFaxNumber, kept.OtherFaxNumber, kept.CarTelephoneNumber, kept.OtherTelephoneNumber})

        ' Assistant 222-2222 meets an existing Assistant and Other that are both filled, so the
        ' result is 9. The received item leaves the folder and the existing 111-1111 is untouched.
        pair = NewPair("IPM.Contact", Both(names, Props("AssistantTelephoneNumber", "222-2222")), Both(names, Props("AssistantTelephoneNumber", "111-1111", "OtherTelephoneNumber", "999-9999")))
        Assert.Equal("9:existing", Merge(pair))
        Assert.Equal("111-1111", Reopen(pair(1)).AssistantTelephoneNumber)

        ' 222-2222 already sits in the existing OtherFax, so no free slot is needed and the merge
        ' succeeds.
        pair = NewPair("IPM.Contact", Both(names, Props("BusinessFaxNumber", "222-2222")), Both(names, Props("BusinessFaxNumber", "111-1111", "OtherFaxNumber", "222-2222")))
        Assert.Equal("2:existing", Merge(pair))
    End Sub

    <Fact>
    Public Sub Merge_PutsNewAddressesInTheFreeSlotsAndConflictsWhenAllAreTaken()
        Dim names As Action(Of Object) = Props("FirstName", "Ann", "LastName", "Lee")
        Dim pair As RDOMail() = NewPair("IPM.Contact", Both(names, Props("Email1Address", "ANN@example.com", "Email2Address", "ann@home.example", "BusinessAddress", "1 Main St", "HomeAddress", "2 High St", "JobTitle", "CEO", "Body", "Met at the fair")),
                                        Both(names, Props("Email1Address", "ann@example.com", "BusinessAddress", "9 Dock Rd", "JobTitle", " ", "Body", vbCrLf)))
        ' Email1 matches ignoring case and keeps the existing lower-case form, the second address
        ' fills the free Email2, and Email3 stays empty. Business 1 Main St meets 9 Dock Rd and
        ' moves to OtherAddress, while Home fills the free HomeAddress. The whitespace-only
        ' JobTitle and Body count as empty and take the received values.
        Assert.Equal("2:existing", Merge(pair))
        Dim kept As Object = Reopen(pair(1))
        Assert.Equal({"ann@example.com", "ann@home.example", "", "9 Dock Rd", "1 Main St", "2 High St", "CEO", "Met at the fair"},
                     {kept.Email1Address, kept.Email2Address, kept.Email3Address, kept.BusinessAddress, kept.OtherAddress, kept.HomeAddress, kept.JobTitle, kept.Body})

        pair = NewPair("IPM.Contact", Both(names, Props("Email1Address", "d@example.com")), Both(names, Props("Email1Address", "a@example.com", "Email2Address", "b@example.com", "Email3Address", "c@example.com")))
        ' All three email slots hold other addresses, so the result is a conflict (9).
        Assert.Equal("9:existing", Merge(pair))
        pair = NewPair("IPM.Contact", Both(names, Props("HomeAddress", "3 Low St")), Both(names, Props("HomeAddress", "2 High St", "OtherAddress", "1 Main St")))
        ' Home and Other addresses are taken. The empty BusinessAddress is not used for a received
        ' home address, so this too is a conflict.
        Assert.Equal("9:existing", Merge(pair))
    End Sub

    <Fact>
    Public Sub Merge_KeepsTheHigherSensitivityAndImportanceAndUnitesBodyCategoriesAndAttachments()
        Dim received As Action(Of Object) = Both(Props("Subject", "Hi", "Body", "Hello", "Sensitivity", 2, "Importance", 2, "Categories", "Blue"), Sub(m) m.Attachments.Add("agenda.txt"))
        ' The received mail carries Sensitivity 2, Importance 2, category Blue and one attachment.
        ' The existing mail has a blank body and categories Red,Blue.
        Dim pair As RDOMail() = NewPair("IPM.Note", received, Props("Subject", "Hi", "Body", " ", "Categories", "Red,Blue"))
        Assert.Equal("2:existing", Merge(pair))
        Dim kept As Object = Reopen(pair(1))
        ' The blank body is replaced, the higher sensitivity and importance are taken, Blue is not
        ' repeated and the attachment is copied. The merged item ends up unread.
        Assert.Equal({"Hello", "2", "2", "Red,Blue", "agenda.txt", "True"}, {kept.Body, CStr(kept.Sensitivity), CStr(kept.Importance), kept.Categories, kept.Attachments.Item(1).FileName, CStr(kept.UnRead)})

        ' Now the existing mail has body Kept, Sensitivity 3 and Importance 0. Its body and higher
        ' sensitivity stay, the received Importance 2 wins, and Blue is appended after Red.
        pair = NewPair("IPM.Note", received, Props("Subject", "Hi", "Body", "Kept", "Sensitivity", 3, "Importance", 0, "Categories", "Red"))
        Assert.Equal("2:existing", Merge(pair))
        kept = Reopen(pair(1))
        Assert.Equal({"Kept", "3", "2", "Red,Blue"}, {kept.Body, CStr(kept.Sensitivity), CStr(kept.Importance), kept.Categories})
    End Sub

    <Theory>
    <InlineData("IPM.Appointment", "2:existing")>
    <InlineData("IPM.Activity", "2:existing")>
    <InlineData("IPM.Post", "2:existing")>
    <InlineData("IPM.Task", "2:existing")>
    <InlineData("IPM.StickyNote", "9:existing")>
    Public Sub Merge_JoinsEachMergeableClassAndSetsTheOthersAside(messageClass As String, expected As String)
        Dim pair As RDOMail() = NewPair(messageClass, Props("Subject", "Plan", "Categories", "Blue", "Importance", 2), Props("Subject", "Plan", "Categories", "Red"))
        ' Appointments, journal entries, posts and tasks are merged and their categories united to
        ' Red,Blue. Sticky notes are set aside as a conflict (9) instead.
        Assert.Equal(expected, Merge(pair))
        If expected.StartsWith("2") Then Assert.Equal("Red,Blue", Reopen(pair(1)).Categories)
    End Sub

    <Fact>
    Public Sub Conflict_MovesTheReceivedItemToConflictsLinkedToTheOriginal_ReplacingAnEarlierCopy()
        ' One manager serves all three merges, so every conflict copy lands in the same Conflicts
        ' folder, where identificators are compared.
        Using manager As FTDuplicatesManager = LoggedOn()
            Dim first As RDOMail() = NewPair("IPM.StickyNote", Props("Subject", "First"), Props("Subject", "Original"))
            Assert.Equal("9:existing", Merge(first, manager, "note-1"))
            Dim conflicts As RDOFolder = Nothing
            ' A second argument of False yields the Conflicts folder; without it, as in the backup
            ' test, the Backups folder comes back.
            manager.GetBackupConfiltFolder(conflicts, False)
            Dim copy As RDOMail = conflicts.Items.Item(1)
            ' The copy keeps the received subject and stores the identificator and the existing
            ' item's EntryID in named properties. It is also unread.
            Assert.Equal({"First", "note-1", first(1).EntryID, "True"},
                         {copy.Subject, copy.Fields(copy.GetIDsFromNames(PublicStrings, "Lib4Dups_Identification") + 30), copy.Fields(copy.GetIDsFromNames(PublicStrings, "Lib4Dups_LinkToOriginal_1") + 30), CStr(copy.UnRead)})

            ' A second conflict under note-1 replaces the copy named First, while note-2 is added
            ' beside it, leaving Second and Other.
            Assert.Equal("9:existing", Merge(NewPair("IPM.StickyNote", Props("Subject", "Second"), Props("Subject", "Original")), manager, "note-1"))
            Assert.Equal("9:existing", Merge(NewPair("IPM.StickyNote", Props("Subject", "Other"), Props("Subject", "Original")), manager, "note-2"))
            Assert.Equal({"Second", "Other"}, (From item As RDOMail In conflicts.Items Select item.Subject).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub Backup_CopiesTheTwinBeforeAMerge_UnlessTurnedOff_AndTheWholeFolderAfterTheSafeLimit()
        Dim contact As Action(Of Object) = Props("FirstName", "Ann", "LastName", "Lee")
        Dim appName As String = NewAppName()
        ' Sets a SafeMergeLimit of 1 under this test's own application name, written before the
        ' manager logs on.
        SetRegistry(appName, "SafeMergeLimit", "1")
        Using manager As FTDuplicatesManager = LoggedOn(False, appName)
            Dim backups As RDOFolder = Nothing
            manager.GetBackupConfiltFolder(backups)
            Dim pair As RDOMail() = NewPair("IPM.Contact", Both(contact, Props("MobileTelephoneNumber", "555-0199")), contact)
            ' The first merge backs up the existing contact as it was before merging. The copy has
            ' the first name but no mobile number yet, and is unread.
            Assert.Equal("2:existing", Merge(pair, manager))
            Dim copy As Object = backups.Items.Item(1)
            Assert.Equal({"Ann", "", "True"}, {copy.FirstName, copy.MobileTelephoneNumber, CStr(copy.UnRead)})

            Dim folder As RDOFolder = pair(1).Parent
            ' A second merge in the same folder goes past the limit, so no further item copy is
            ' made. Instead a subfolder named after the folder plus an underscore appears, holding
            ' 3 items: the contact merged earlier plus this pair, copied before the received item
            ' was removed.
            Assert.Equal("2:existing", Merge(NewPair("IPM.Contact", Both(contact, Props("JobTitle", "CEO")), contact, folder), manager))
            Assert.Equal(1, backups.Items.Count)
            Dim folderCopy As RDOFolder = backups.Folders.Item(1)
            Assert.StartsWith(folder.Name & "_", folderCopy.Name)
            Assert.Equal(3, folderCopy.Items.Count)

            ' A backup of the same name exists, and there is no update folder to copy through, as
            ' for a host that passed no hidden folder to LogOn: the merged folder stays put.
            folder = NewFolder()
            Assert.Equal("2:existing", Merge(NewPair("IPM.Contact", Both(contact, Props("JobTitle", "CEO")), contact, folder), manager))
            ' Creates a backup folder with exactly the merged folder's name.
            backups.Folders.Add(folder.Name)
            ' _updFolder is Shared, so it is set with Nothing as the target object.
            GetType(FTDuplicatesManager).GetField("_updFolder", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
            Assert.Equal("2:existing", Merge(NewPair("IPM.Contact", Both(contact, Props("JobTitle", "CTO")), contact, folder), manager))
            ' The folder is still under the top folder, so it was neither moved nor lost.
            Assert.Equal(TopFolder().EntryID, folder.Parent.EntryID)
        End Using

        appName = NewAppName()
        ' A fresh application name with BackupDuringMerge set to 0, so the merge goes ahead with
        ' no item backed up.
        SetRegistry(appName, "BackupDuringMerge", "0")
        Using manager As FTDuplicatesManager = LoggedOn(False, appName)
            Assert.Equal("2:existing", Merge(NewPair("IPM.Contact", Both(contact, Props("JobTitle", "CEO")), contact), manager))
            Dim backups As RDOFolder = Nothing
            manager.GetBackupConfiltFolder(backups)
            Assert.Equal(0, backups.Items.Count)
        End Using
    End Sub
End Class
