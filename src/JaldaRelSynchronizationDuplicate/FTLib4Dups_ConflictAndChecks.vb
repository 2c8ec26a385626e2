' Handles a received item that clashes with existing items, and compares items to decide whether
' they match. Conflict first deletes older copies in the backup conflicts folder that carry the
' same identifier. It then moves the received item into that folder and stamps it with named
' string properties: the identifier and the EntryID of each original. CheckAttachments and
' CheckRecurrence compare attachment file names and recurrence patterns, and MergeAttachments
' copies the missing attachments onto a base item. Exceptions are logged through FTErrorLogger and
' turned into a failure result.
Imports Redemption

Partial Friend Class FTLib4Dups

#Region "Methods"

    Private Function Conflict(ReceivedItem As RDOMail, foundItemsList As List(Of RDOMail), Optional sIdentificator As String = "") As Short
        Dim oFolder As RDOFolder, oItems As RDOItems, oItemsFilter As TableFilter, oRestriction As Object, oRestrictionList As Object, iCount As Integer, oItem As RDOMail, oUtil As MAPIUtils, PropID As Integer

        Try
            oFolder = Nothing
            ' Or evaluates both sides, so foundItemsList must not be Nothing. An empty list
            ' returns ERR_UNKNOWN. Paths that leave the Try without a Return, such as a missing
            ' folder or an exception, end with the Short default of 0.
            If ReceivedItem Is Nothing Or foundItemsList.Count = 0 Then Return ERR_UNKNOWN

            oFolder = GetBackupConflictFolder(False, False)
            If oFolder Is Nothing Then Exit Try
            ' The GUID is the MAPI public strings property set. Adding 30 (0x1E, PT_STRING8) puts
            ' the ANSI string type into the low word of the named-property tag.
            PropID = ReceivedItem.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}", "Lib4Dups_Identification") + 30

            oItems = oFolder.Items
            oItemsFilter = oItems.MAPITable.Filter
            ' An AND restriction with a single content test, ignoring case, on the identification
            ' property, so the view keeps only conflict copies whose identifier equals
            ' sIdentificator.
            oRestrictionList = oItemsFilter.SetKind(RestrictionKind.RES_AND)
            oRestriction = oRestrictionList.add(RestrictionKind.RES_CONTENT)
            oRestriction.ulFuzzyLevel = ContentFuzzyLevel.FL_IGNORECASE
            oRestriction.ulPropTag = PropID
            oRestriction.lpProp = sIdentificator

            ' After Restrict, oItems.Count and Item(i) refer to the filtered rows only, so the
            ' loop below deletes just the matching older copies.
            oItemsFilter.Restrict()

            ' straight deletion, from the last item back, so that no item is skipped
            For iItem As Integer = oItems.Count To 1 Step -1
                ' A failed delete is swallowed so that the remaining matches are still attempted.
                Try
                    oItem = oItems.Item(iItem)
                    oItem.Delete()
                Catch
                End Try
            Next

            ' Move returns the item in its new folder, so the reference is replaced and later
            ' property writes land on the moved copy.
            ReceivedItem = ReceivedItem.Move(oFolder)
            LogMerge(ReceivedItem, ReceivedItem, FTDuplicatesManager.DebugMode, "Item moved to Conflicts folder")

            oUtil = New MAPIUtilsClass
            ReceivedItem.UnRead = True
            ' Writing the identifier onto the moved copy lets a later Conflict call with the same
            ' identifier find it through the restriction above and delete it.
            oUtil.HrSetOneProp(ReceivedItem.MAPIOBJECT, PropID, sIdentificator, True)

            For Each Item As RDOMail In foundItemsList
                LogMerge(ReceivedItem, ReceivedItem, FTDuplicatesManager.DebugMode, "Original ID = " & Item.EntryID)
                ' The counter numbers the link properties from 1. With two originals, the received
                ' item gets Lib4Dups_LinkToOriginal_1 and Lib4Dups_LinkToOriginal_2, each holding
                ' one EntryID.
                iCount = iCount + 1
                PropID = ReceivedItem.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}", "Lib4Dups_LinkToOriginal_" & iCount) + 30
                oUtil.HrSetOneProp(ReceivedItem.MAPIOBJECT, PropID, Item.EntryID, True)
            Next
            ' The COM wrappers are released explicitly. oUtil.Cleanup runs before its own release.
            ' These releases are skipped when an exception jumps to the Catch.
            If System.Runtime.InteropServices.Marshal.IsComObject(oFolder) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oFolder)
            If System.Runtime.InteropServices.Marshal.IsComObject(oItemsFilter) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oItemsFilter)
            If System.Runtime.InteropServices.Marshal.IsComObject(oItems) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oItems)
            oUtil.Cleanup()
            If System.Runtime.InteropServices.Marshal.IsComObject(oUtil) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUtil)
            If System.Runtime.InteropServices.Marshal.IsComObject(oRestrictionList) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oRestrictionList)
            If System.Runtime.InteropServices.Marshal.IsComObject(oRestriction) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oRestriction)
            Return INF_CONFLICT
        Catch ex As Exception
            FTErrorLogger.Log(ex)
        End Try
    End Function

    ''' <summary>
    ''' True only when both items have equal attachment counts and every received attachment's file
    ''' name matches some attachment name in oItem, ignoring case. Names are not counted, so {a.txt,
    ''' a.txt} against {a.txt, b.txt} still returns True.
    ''' </summary>
    Private Function CheckAttachments(oReceivedItem As RDOMail, oItem As RDOMail) As Boolean
        Dim bFound As Boolean = False

        Try
            ' Exit Try leaves the function without a Return, so the result is the default False.
            If oReceivedItem Is Nothing Or oItem Is Nothing Then Exit Try

            If oReceivedItem.Attachments.Count <> oItem.Attachments.Count Then Exit Try

            ' Counts are already equal here, so zero on one side means neither item has
            ' attachments.
            If oReceivedItem.Attachments.Count = 0 Then Return True

            For Each FirstAttachment As RDOAttachment In oReceivedItem.Attachments
                For Each SecondAttachment As RDOAttachment In oItem.Attachments
                    ' CompareMethod.Text makes the file-name comparison case-insensitive.
                    If StrComp(FirstAttachment.FileName, SecondAttachment.FileName, CompareMethod.Text) <> 0 Then
                        bFound = False
                    Else
                        bFound = True
                        Exit For
                    End If
                Next
                If bFound = False Then Exit Try
            Next
            Return True
        Catch ex As Exception
            FTErrorLogger.Log(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds to oBaseItem each received attachment whose file name, ignoring case, is not already
    ''' there. Returns False on Nothing input or on an exception. bMerge is not read.
    ''' </summary>
    Private Function MergeAttachments(oReceivedItem As RDOMail, oBaseItem As RDOMail, Optional ByVal bMerge As Boolean = False) As Boolean
        Dim bFound As Boolean = False
        Try
            If oReceivedItem Is Nothing Or oBaseItem Is Nothing Then Exit Try
            ' With no received attachments there is nothing to add, and this counts as success.
            If oReceivedItem.Attachments.Count = 0 Then Return True

            For Each FirstAttachment As RDOAttachment In oReceivedItem.Attachments
                For Each SecondAttachment As RDOAttachment In oBaseItem.Attachments
                    If StrComp(FirstAttachment.FileName, SecondAttachment.FileName, CompareMethod.Text) <> 0 Then
                        bFound = False
                    Else
                        bFound = True
                        Exit For
                    End If
                Next
                ' The inner loop runs over the base collection as it grows, so a name added here
                ' matches later received attachments with the same name. Received {x, x} adds x
                ' once.
                If bFound = False Then
                    LogMerge(oBaseItem, oReceivedItem, FTDuplicatesManager.DebugMode, "Add attachment = " & FirstAttachment.FileName)
                    oBaseItem.Attachments.Add(FirstAttachment)
                    ' The new attachment is the last one in the collection, and its Position is
                    ' set to the body's character count, which places it at the end of the body.
                    oBaseItem.Attachments.Item(oBaseItem.Attachments.Count).Position = Len(oBaseItem.Body)

                End If
            Next
            Return True
        Catch ex As Exception
            FTErrorLogger.Log(ex)
            Return False
        End Try
    End Function

    Private Function CheckRecurrence(ReceivedItem As RDOMail, ExistingItem As RDOMail) As Boolean
        Dim oReceivedPattern As RDORecurrencePattern, oExistingPattern As RDORecurrencePattern, iRecurrence, iRecurrence2 As rdoRecurrenceType

        Try
            ' Or evaluates both operands, but both are plain Nothing tests.
            If ReceivedItem Is Nothing Or ExistingItem Is Nothing Then Return False
            ' Only the exact classes IPM.Appointment and IPM.Task are compared. Any other class,
            ' including derived class strings, returns False.
            Select Case ReceivedItem.MessageClass
                Case "IPM.Appointment"
                    Dim oReceivedAppRec As RDOAppointmentItem = CType(ReceivedItem, RDOAppointmentItem)
                    Dim oExistingAppRec As RDOAppointmentItem = CType(ExistingItem, RDOAppointmentItem)
                    oReceivedPattern = oReceivedAppRec.GetRecurrencePattern
                    oExistingPattern = oExistingAppRec.GetRecurrencePattern
                    Try
                        ' -1 marks a pattern whose RecurrenceType could not be read. Both markers
                        ' are set before the reads so a failed read leaves the marker in place.
                        iRecurrence = -1
                        iRecurrence2 = -1
                        iRecurrence = oReceivedPattern.RecurrenceType
                    Catch ex As Exception
                    End Try
                    Try
                        iRecurrence2 = oExistingPattern.RecurrenceType
                    Catch ex As Exception
                    End Try
                Case "IPM.Task"
                    Dim oReceivedTaskRec As RDOTaskItem = CType(ReceivedItem, RDOTaskItem)
                    Dim oExistingTaskRec As RDOTaskItem = CType(ExistingItem, RDOTaskItem)
                    oReceivedPattern = oReceivedTaskRec.GetRecurrencePattern
                    oExistingPattern = oExistingTaskRec.GetRecurrencePattern
                    Try
                        iRecurrence = -1
                        iRecurrence2 = -1
                        iRecurrence = oReceivedPattern.RecurrenceType
                    Catch ex As Exception
                    End Try
                    Try
                        iRecurrence2 = oExistingPattern.RecurrenceType
                    Catch ex As Exception
                    End Try
                Case Else
                    Return False
            End Select

            'compare recurrence types
            If iRecurrence = -1 Or iRecurrence2 = -1 Then
                ' If either type is unreadable, the items match only when both are unreadable, and
                ' then the pattern fields are not compared.
                If iRecurrence <> iRecurrence2 Then
                    Return False
                Else
                    Return True
                End If
            Else
                If oReceivedPattern.RecurrenceType <> oExistingPattern.RecurrenceType Then
                    Return False
                End If
            End If

            'compare recurrence patterns properties
            If oReceivedPattern.DayOfMonth <> oExistingPattern.DayOfMonth Or
               oReceivedPattern.DayOfWeekMask <> oExistingPattern.DayOfWeekMask Or
               StrComp(oReceivedPattern.Description, oExistingPattern.Description, CompareMethod.Text) <> 0 Or
               oReceivedPattern.Duration <> oExistingPattern.Duration Or
               oReceivedPattern.EndTime <> oExistingPattern.EndTime Or
               oReceivedPattern.Exceptions.Count <> oExistingPattern.Exceptions.Count Or
               oReceivedPattern.Instance <> oExistingPattern.Instance Or
               oReceivedPattern.Interval <> oExistingPattern.Interval Or
               oReceivedPattern.MonthOfYear <> oExistingPattern.MonthOfYear Or
               oReceivedPattern.NoEndDate <> oExistingPattern.NoEndDate Or
               oReceivedPattern.Occurrences <> oExistingPattern.Occurrences Or
               oReceivedPattern.PatternEndDate <> oExistingPattern.PatternEndDate Or
               oReceivedPattern.PatternStartDate <> oExistingPattern.PatternStartDate Or
               oReceivedPattern.Regenerate <> oExistingPattern.Regenerate Or
               oReceivedPattern.StartTime <> oExistingPattern.StartTime Then
                ' Any differing field means no match. Exceptions are compared by count alone, and
                ' Description ignores case. When all fields are equal, Exit Try falls through to
                ' Return True.
                Return False
            Else
                Exit Try
            End If
        Catch ex As Exception
            FTErrorLogger.Log(ex)
            Return False
        End Try
        Return True
    End Function

#End Region

End Class
