' Decides whether two contacts may be merged, logs those decisions to a text file, and backs up
' items and folders before a merge changes them. Backup counts single-item copies per source
' folder, keyed by the folder's EntryID in _mergedItems. Once that count reaches the
' SafeMergeLimit registry value, it copies the whole folder through BackupFolder and CopyOLFolder,
' and makes no more single copies for that folder. Both backup paths get their target from
' GetBackupConflictFolder, which finds or creates a "Duplicate Issues" folder beside the Inbox
' with a Backups or Conflicts subfolder, and stores their EntryIDs in the registry for reuse.
' Exceptions are logged through FTErrorLogger and swallowed, so callers see False, Nothing or no
' effect.
Imports System.IO
Partial Friend Class FTLib4Dups

    ''' <summary>
    ''' EntryIDs of the last item pair that LogMerge wrote a header block for.
    ''' </summary>
    Private sBaseID As String
    Private sTmpID As String

    ''' <summary>
    ''' The company-name arguments are ByRef, so the values chosen below reach the caller.
    ''' Returns False on Nothing input, on any refusing rule and on any exception.
    ''' </summary>
    Private Function CheckContactsForMerge(oItem1 As Redemption.RDOContactItem, oItem2 As Redemption.RDOContactItem, ByRef sItem1CompanyName As String, ByRef sItem2CompanyName As String) As Boolean
        ' Assigning the function name sets the default result, so every Exit Function below
        ' returns False.
        CheckContactsForMerge = False

        Try

            If (oItem1 Is Nothing) Or (oItem2 Is Nothing) Then Exit Function

            ' Len used as a condition is True for any nonzero length, so a name made only of
            ' spaces counts as blank and falls through to Companies. If both are blank, the ByRef
            ' argument keeps whatever value the caller passed in.
            If Len(Replace(oItem1.CompanyName, " ", "")) Then
                sItem1CompanyName = oItem1.CompanyName
            ElseIf Len(Replace(oItem1.Companies, " ", "")) Then
                sItem1CompanyName = oItem1.Companies
            End If

            If Len(Replace(oItem2.CompanyName, " ", "")) Then
                sItem2CompanyName = oItem2.CompanyName
            ElseIf Len(Replace(oItem2.Companies, " ", "")) Then
                sItem2CompanyName = oItem2.Companies
            End If

            ' Two contacts with full first and last names merge at once, so the company and email
            ' rules below run only when at least one name part is blank.
            If (Not Len(Replace(oItem1.FirstName, " ", "")) = 0) And (Not Len(Replace(oItem1.LastName, " ", "")) = 0) And _
                (Not Len(Replace(oItem2.FirstName, " ", "")) = 0) And (Not Len(Replace(oItem2.LastName, " ", "")) = 0) Then 'sofar items still mergeable.
                Return True
            End If

            'Merge rule 1 Do not merge if one parameter missing FirstName or LastName
            If ((Len(Replace(oItem1.FirstName, " ", "")) = 0) And (Not Len(Replace(oItem1.LastName, " ", "")) = 0)) _
                Or (Not Len(Replace(oItem1.FirstName, " ", "")) = 0) And Len(Replace(oItem1.LastName, " ", "")) = 0 _
                Or (Len(Replace(oItem2.FirstName, " ", "")) = 0) And (Not Len(Replace(oItem2.LastName, " ", "")) = 0) _
                Or (Not Len(Replace(oItem2.FirstName, " ", "")) = 0) And Len(Replace(oItem2.LastName, " ", "")) = 0 Then
                ' The condition fires when exactly one of FirstName and LastName is blank on
                ' either item. For example, FirstName "Ann" with LastName " " on item 1 stops the
                ' merge. Items with both parts blank pass on to the company rule.
                LogMerge(oItem1, oItem2, FTDuplicatesManager.DebugMode, "Merge rule applied. Do not merge if one parameter missing FirstName or LastName")
                Exit Function
            End If

            'Merge rule 2.
            If Not (Len(Replace(sItem1CompanyName, " ", "")) = 0) And Not (Len(Replace(sItem2CompanyName, " ", "")) = 0) Then
                ' Names are compared with spaces removed and case ignored (CompareMethod.Text), so
                ' "Acme Corp" and "ACMECORP" match and the contacts merge.
                If StrComp(Replace(sItem1CompanyName, " ", ""), Replace(sItem2CompanyName, " ", ""), CompareMethod.Text) = 0 Then
                    Return True
                Else
                    LogMerge(oItem1, oItem2, FTDuplicatesManager.DebugMode, "Merge rule applied. Do not merge if CompanyName is different and no FirstName or LastName")
                    Return False
                End If
            ElseIf Not (Len(Replace(sItem1CompanyName, " ", "")) = 0) Or Not (Len(Replace(sItem2CompanyName, " ", "")) = 0) Then
                ' Only one side has a company name, and that is treated as a mismatch.
                LogMerge(oItem1, oItem2, FTDuplicatesManager.DebugMode, "Merge rule applied. Do not merge if CompanyName is different and no FirstName or LastName")
                Exit Function
            End If

            ' Reached only when both company names are blank. Either item without any address
            ' stops the merge.
            If Len(Replace(oItem1.Email1Address, " ", "")) = 0 And Len(Replace(oItem1.Email2Address, " ", "")) = 0 _
            And Len(Replace(oItem1.Email3Address, " ", "")) = 0 Or Len(Replace(oItem2.Email1Address, " ", "")) = 0 _
            And Len(Replace(oItem2.Email2Address, " ", "")) = 0 And Len(Replace(oItem2.Email3Address, " ", "")) = 0 Then
                ' And binds tighter than Or, so this reads as all three of item 1's addresses
                ' blank, or all three of item 2's. The addresses are never compared with each
                ' other, so one non-blank address on each side is enough to return True.
                LogMerge(oItem1, oItem2, FTDuplicatesManager.DebugMode, "Merge rule applied. Do not merge if emails are different and no FirstName or LastName or CompanyName")
                Exit Function
            End If

            Return True


        Catch ex As Exception
            ' The result stays False here, so any property read that throws blocks the merge.
            FTErrorLogger.Log(ex)
        End Try
    End Function
    ''' <summary>
    ''' The items are typed Object, so Subject and EntryID are resolved late-bound at run time.
    ''' Nothing is written unless bLog is True, and the callers above pass DebugMode.
    ''' </summary>
    Private Sub LogMerge(oBaseItem As Object, oItem As Object, bLog As Boolean, sMessage As String)
        Try
            If (oBaseItem Is Nothing) Or (oItem Is Nothing) Or Not bLog Then Exit Sub

            ' With append set to True, each call adds to the log file and creates it if absent.
            ' Using closes the file again after every message.
            Using sw As StreamWriter = New StreamWriter(FTDuplicatesManager.PersonalDir & "Lib4Dups.log", True)
                ' A header is written only when both EntryIDs differ from the remembered pair. If
                ' just one of them changes, the message goes under the previous header.
                If (oBaseItem.EntryID <> sBaseID) And (oItem.EntryID <> sTmpID) Then
                    sw.WriteLine("=======================================================")
                    sw.WriteLine(Now.ToString)
                    sw.WriteLine("Base item = " & oBaseItem.Subject & " ID = " & oBaseItem.EntryID)
                    sw.WriteLine("Temp item = " & oItem.Subject & " ID = " & oItem.EntryID)
                    sw.WriteLine("-------------------------------------------------------")
                    ' Remembering the pair keeps repeated rule messages for the same two items
                    ' under one header.
                    sBaseID = oBaseItem.EntryID
                    sTmpID = oItem.EntryID
                End If

                ' An empty message still lets a new pair's header be written, but adds no line of
                ' its own.
                If Len(sMessage) Then
                    sw.WriteLine(sMessage)
                End If
            End Using
        Catch ex As System.Exception
            FTErrorLogger.Log(ex)
        End Try
    End Sub
    Private Sub Backup(Item As Redemption.RDOMail)
        Try
            Dim oFolderEntry As FTFolder = Nothing
            Dim oBackupFolder As Redemption.RDOFolder = Nothing
            Dim MergeFolder As Redemption.RDOFolder = Nothing
            Dim oCopy As Redemption.RDOMail = Nothing

            If Item Is Nothing Then Exit Sub
            ' The item's parent folder is the unit that is counted and, at the limit, backed up as
            ' a whole.
            MergeFolder = Item.Parent

            ' BackupDuringMerge defaults to "1". Any other value turns off both the item copies
            ' and the counting.
            If Not FTDuplicatesManager.Registry.GetValue(FTDuplicatesManager.RegistryPathDefault, "BackupDuringMerge", "1") = "1" Then Exit Sub

            ' On the first call the dictionary is created and oFolderEntry stays Nothing, so a new
            ' entry is built below.
            If IsNothing(_mergedItems) Then
                _mergedItems = New Dictionary(Of String, FTFolder)
            ElseIf _mergedItems.ContainsKey(MergeFolder.EntryID) Then
                oFolderEntry = _mergedItems.Item(MergeFolder.EntryID)
            End If
            '|some trick to make sure I got items from the same folders, not deleted and didn't changed.
            If oFolderEntry Is Nothing Then
                oFolderEntry = New FTFolder

                oFolderEntry.EntryID = MergeFolder.EntryID
                oFolderEntry.StoreID = MergeFolder.StoreID
            Else
                If oFolderEntry.Backed Then Exit Sub
                ' The entry is removed because Dictionary.Add throws on an existing key, and both
                ' paths below add it back. If SafeMergeLimit is not numeric, Convert.ToInt32
                ' throws after the removal, so that folder's count restarts on the next call.
                _mergedItems.Remove(MergeFolder.EntryID)
                ' With the default limit of 15, calls 1 to 15 for one folder copy single items and
                ' raise MergeCount to 15. Call 16 finds 15, marks the folder Backed and copies the
                ' whole folder, and later calls exit at the Backed check.
                If oFolderEntry.MergeCount = Convert.ToInt32(FTDuplicatesManager.Registry.GetValue(FTDuplicatesManager.RegistryPathDefault, "SafeMergeLimit", "15")) Then
                    oFolderEntry.Backed = True
                    _mergedItems.Add(oFolderEntry.EntryID, oFolderEntry)
                    BackupFolder(MergeFolder)
                    Exit Sub
                End If
            End If
            ' The count rises before the backup folder is fetched, so a call that then finds no
            ' backup folder still counts toward the limit.
            oFolderEntry.MergeCount = oFolderEntry.MergeCount + 1
            _mergedItems.Add(oFolderEntry.EntryID, oFolderEntry)
            'End of trick
            oBackupFolder = GetBackupConflictFolder()
            If oBackupFolder Is Nothing Then Exit Sub

            Item.CopyTo(oBackupFolder)

            Try
                ' The copy is taken to be the item with the highest index. If that lookup throws,
                ' oCopy stays Nothing and the copy keeps its read state.
                oCopy = oBackupFolder.Items.Item(oBackupFolder.Items.Count)
            Catch
            End Try
            If Not oCopy Is Nothing Then
                ' The copy is marked unread and saved so it shows as unread in the backup folder.
                oCopy.UnRead = True
                oCopy.Save()
            End If


            MergeFolder = Nothing
            oBackupFolder = Nothing
            oFolderEntry = Nothing
        Catch ex As System.Exception
            FTErrorLogger.Log(ex)
        End Try
    End Sub
    Public Function GetBackupConflictFolder(Optional ByVal bBackupFolder As Boolean = True, Optional bDoNotCreate As Boolean = False) As Redemption.RDOFolder
        Try
            Dim sDupFolderId As String = ""
            Dim oDupFolder As Redemption.RDOFolder = Nothing
            Dim oTargetFolder As Redemption.RDOFolder = Nothing
            Dim sFolderID As String = ""
            Dim sFolderName As String = ""

            ' Each folder is looked up in this order: the EntryID stored in the registry, opened
            ' in the default store; then by localized name under the Inbox's parent; then created
            ' there.
            sFolderID = FTDuplicatesManager.Registry.GetValue(FTDuplicatesManager.RegistryPathDefault, "DuplicateIssues", "")
            Try
                ' A stale or invalid stored ID throws here, and the empty catch lets the name
                ' lookup run instead.
                If Len(sFolderID) Then oDupFolder = FTDuplicatesManager.RDOSession.GetFolderFromID(sFolderID, FTDuplicatesManager.RDOSession.Stores.DefaultStore.EntryID)
            Catch
            End Try

            Try
                If oDupFolder Is Nothing Then
                    oDupFolder = FTDuplicatesManager.RDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox).Parent.Folders.Item(FTDuplicatesManager.GetLocalizedText("CLib4Dups", "DuplicateIssues"))
                End If
            Catch

            End Try

            Try
                If Not oDupFolder Is Nothing Then
                    ' A Duplicate Issues folder found directly in Deleted Items is dropped. Its ID
                    ' is kept so that a target subfolder found inside it is rejected below.
                    If oDupFolder.Parent.EntryID = FTDuplicatesManager.RDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDeletedItems).EntryID Then
                        sDupFolderId = oDupFolder.EntryID
                        oDupFolder = Nothing
                    End If
                End If
            Catch
            End Try

            Try
                ' When bDoNotCreate is True, nothing is created and neither "Can't get and create"
                ' throw fires.
                If oDupFolder Is Nothing And Not bDoNotCreate Then
                    oDupFolder = FTDuplicatesManager.RDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox).Parent.Folders.Add(FTDuplicatesManager.GetLocalizedText("CLib4Dups", "DuplicateIssues"))
                End If
            Catch

            End Try

            If oDupFolder Is Nothing And Not bDoNotCreate Then
                Throw New Exception("Can't get and create 'Duplicate Issues' folder")
            End If

            ' bBackupFolder picks both the localized subfolder name and the registry key that
            ' holds its EntryID.
            If bBackupFolder Then
                sFolderName = FTDuplicatesManager.GetLocalizedText("CLib4Dups", "BackupsFolder")
                sFolderID = FTDuplicatesManager.Registry.GetValue(FTDuplicatesManager.RegistryPathDefault, "BackupsFolder", "")
            Else
                sFolderName = FTDuplicatesManager.GetLocalizedText("CLib4Dups", "ConflictsFolder")
                sFolderID = FTDuplicatesManager.Registry.GetValue(FTDuplicatesManager.RegistryPathDefault, "ConflictsFolder", "")
            End If

            Try
                If Len(sFolderID) Then oTargetFolder = FTDuplicatesManager.RDOSession.GetFolderFromID(sFolderID, FTDuplicatesManager.RDOSession.Stores.DefaultStore.EntryID)
            Catch
            End Try

            Try
                If oTargetFolder Is Nothing Then
                    oTargetFolder = oDupFolder.Folders.Item(sFolderName)
                End If
            Catch
            End Try

            If Not oTargetFolder Is Nothing Then
                ' A target is rejected if it sits directly in Deleted Items or inside the
                ' Duplicate Issues folder that was dropped above.
                If oTargetFolder.Parent.EntryID = FTDuplicatesManager.RDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDeletedItems).EntryID Then
                    oTargetFolder = Nothing
                ElseIf oTargetFolder.Parent.EntryID = sDupFolderId Then
                    oTargetFolder = Nothing
                End If
            End If

            Try
                If oTargetFolder Is Nothing And Not bDoNotCreate Then
                    oTargetFolder = oDupFolder.Folders.Add(sFolderName)
                End If
            Catch
            End Try

            If (oTargetFolder Is Nothing) And Not bDoNotCreate Then
                Throw New Exception("Can't get and create '" & IIf(bBackupFolder, "Backups", "Conflicts") & "' folder")
            End If

            ' With bDoNotCreate, a folder that was not found is Nothing here, so reading its
            ' EntryID throws and the catch returns Nothing. The registry is therefore written only
            ' when both folders exist.
            FTDuplicatesManager.Registry.SetValue(FTDuplicatesManager.RegistryPathDefault, "DuplicateIssues", oDupFolder.EntryID, Microsoft.Win32.RegistryValueKind.String)
            If bBackupFolder Then
                FTDuplicatesManager.Registry.SetValue(FTDuplicatesManager.RegistryPathDefault, "BackupsFolder", oTargetFolder.EntryID, Microsoft.Win32.RegistryValueKind.String)
            Else
                FTDuplicatesManager.Registry.SetValue(FTDuplicatesManager.RegistryPathDefault, "ConflictsFolder", oTargetFolder.EntryID, Microsoft.Win32.RegistryValueKind.String)
            End If

            Return oTargetFolder
        Catch ex As Exception
            FTErrorLogger.Log(ex)
            Return Nothing
        End Try
    End Function
    Private Sub BackupFolder(oFolder As Redemption.RDOFolder)
        Try
            Dim oBackupFolder As Redemption.RDOFolder = Nothing
            Dim BckOldFolder As Redemption.RDOFolder = Nothing
            Dim ExistingFolder As Redemption.RDOFolder = Nothing
            Dim dNow As DateTime
            Dim sDateString As String = ""

            If (oFolder Is Nothing) Then Exit Sub

            oBackupFolder = GetBackupConflictFolder()
            If oBackupFolder Is Nothing Then Exit Sub

            dNow = Now

            ' "tt" gives the culture's AM/PM designator. Where it is empty, the 24-hour form is
            ' used. At 3:05 PM the suffix ends "_3_5_PM" in the 12-hour form, or "_15_05" in the
            ' 24-hour form.
            If Len(dNow.ToString("tt")) Then
                sDateString = dNow.ToString("yyyy_MM_dd_h_m_tt")
            Else
                sDateString = dNow.ToString("yyyy_MM_dd_HH_mm")
            End If

            Dim sName As String = oFolder.Name
            ' Looks for an earlier backup of a folder with the same name directly in the Backups
            ' folder.
            BckOldFolder = oBackupFolder.Folders.Item(sName)

            If Not BckOldFolder Is Nothing Then
                Try
                    ' UpdFolder's EntryID and StoreID reopen that folder. If that fails,
                    ' ExistingFolder stays Nothing.
                    ExistingFolder = FTDuplicatesManager.RDOSession.GetFolderFromID(FTDuplicatesManager.UpdFolder.EntryID, FTDuplicatesManager.UpdFolder.StoreID)
                Catch
                End Try

                If Not ExistingFolder Is Nothing Then
                    ' This call points oFolder at the copy inside ExistingFolder, so the rename
                    ' and move below act on that copy. If ExistingFolder could not be opened, the
                    ' merged folder is left as it is. If ExistingFolder already holds a folder of
                    ' the same name, oFolder becomes Nothing and the rename throws into the catch.
                    CopyOLFolder(oFolder, ExistingFolder)

                    oFolder.Name = sName & "_" & sDateString

                    oFolder.MoveTo(oBackupFolder)
                End If
            Else
                ' On the first backup of this name, the copy goes straight under Backups.
                ' CopyOLFolder repoints oFolder at the copy, so the timestamp rename applies to
                ' the copy and not to the source folder.
                CopyOLFolder(oFolder, oBackupFolder)
                oFolder.Name = sName & "_" & sDateString
            End If
        Catch ex As Exception
            FTErrorLogger.Log(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Maps a folder's default item type to the default-folder constant that CopyOLFolder passes to
    ''' Folders.Add as the new folder's type. On Nothing or an exception it returns 0, the Integer
    ''' default.
    ''' </summary>
    Private Function GetFolderType(oFolder As Redemption.RDOFolder) As Integer
        Try
            If (oFolder Is Nothing) Then Exit Function

            Select Case oFolder.DefaultItemType
                Case Redemption.rdoItemType.olAppointmentItem
                    Return Redemption.rdoDefaultFolders.olFolderCalendar
                Case Redemption.rdoItemType.olContactItem, Redemption.rdoItemType.olDistributionListItem
                    Return Redemption.rdoDefaultFolders.olFolderContacts
                Case Redemption.rdoItemType.olJournalItem
                    Return Redemption.rdoDefaultFolders.olFolderJournal
                Case Redemption.rdoItemType.olMailItem
                    Return Redemption.rdoDefaultFolders.olFolderInbox
                Case Redemption.rdoItemType.olNoteItem
                    Return Redemption.rdoDefaultFolders.olFolderNotes
                Case Redemption.rdoItemType.olPostItem
                    Return Redemption.rdoDefaultFolders.olFolderInbox
                Case Redemption.rdoItemType.olTaskItem
                    Return Redemption.rdoDefaultFolders.olFolderTasks
                Case Else
                    Return Redemption.rdoDefaultFolders.olFolderInbox
            End Select

        Catch ex As System.Exception
            FTErrorLogger.Log(ex)
        End Try
    End Function
    ''' <summary>
    ''' oFolder is ByRef. On return it points at the copy, or is Nothing if the destination already
    ''' had a folder of that name or the folder could not be found by name after copying.
    ''' </summary>
    Private Sub CopyOLFolder(ByRef oFolder As Redemption.RDOFolder, oDestinationFolder As Redemption.RDOFolder)
        Dim iItemCount As Short
        Dim i As Short
        Dim sFolderName As String
        Dim oUserFolder As Redemption.RDOFolder = Nothing
        Dim oItem As Redemption.RDOMail = Nothing
        Dim oNewFolder As Redemption.RDOFolder = Nothing

        Try
            If (oFolder Is Nothing) Or (oDestinationFolder Is Nothing) Then Exit Sub

            sFolderName = oFolder.Name
            Try
                oUserFolder = oDestinationFolder.Folders.Item(sFolderName)
            Catch : End Try
            If Not oUserFolder Is Nothing Then
                oFolder = Nothing
                Exit Sub
            End If

            ' A folder with no subfolders is copied whole with CopyTo and then found again by
            ' name. A folder with subfolders gets a new empty folder that receives only its own
            ' items, so its subfolders are not copied.
            If oFolder.Folders.Count = 0 Then
                oFolder.CopyTo(oDestinationFolder)
                oFolder = Nothing
                oFolder = oDestinationFolder.Folders.Item(sFolderName)
            Else
                oNewFolder = oDestinationFolder.Folders.Add(sFolderName, GetFolderType(oFolder))
                iItemCount = oFolder.Items.Count
                ' iItemCount and i are Short, so a folder with more than 32767 items overflows and
                ' the catch ends the copy part way.
                For i = 1 To iItemCount
                    ' Items is indexed from 1 to Count, so the loop visits each item once.
                    oItem = oFolder.Items.Item(i)

                    oItem.CopyTo(oNewFolder)
                Next
                ' oFolder is repointed at the new folder, so the caller's rename acts on the copy.
                oFolder = oNewFolder
            End If
        Catch ex As System.Exception
            FTErrorLogger.Log(ex)
        End Try
    End Sub

End Class
