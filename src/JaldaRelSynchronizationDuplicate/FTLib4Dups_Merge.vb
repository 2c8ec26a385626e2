' Merges duplicate mail items held as Redemption RDOMail objects. ProceedDuplicates is the entry
' point: it first checks whether the received item is identical to the found items, then runs the
' handling chosen by the user and passes back the Short code that handler returns. MergeCategories
' copies into the base item each category from the old item that the base item lacks.
Partial Friend Class FTLib4Dups

    Private Function MergeCategories(ByVal oOldItem As Redemption.RDOMail, ByVal oBaseItem As Redemption.RDOMail) As Boolean
        'v.4.1.4.
        'Unite Categories
        'used by
        '  MergeItems()-only
        Dim aCategories() As String
        Dim bModified As Boolean
        Dim i As Short
        Dim sListSep As String

        Try

            ' Categories are one string joined by this separator. With ";" and base "A;B", old
            ' "B;C": ";A;B;" contains ";B;", so only C is appended, giving "A;B;C".
            sListSep = FTHelper.GetListSep
            ' A nonzero length counts as True, so an empty old list leaves the base unchanged and
            ' bModified False.
            If Len(oOldItem.Categories) Then
                aCategories = Split(oOldItem.Categories, sListSep)
                ' A list of one entry skips the loop and goes to the ElseIf, where i still holds
                ' its default 0, so aCategories(0) is used.
                If UBound(aCategories) > 0 Then
                    For i = 0 To UBound(aCategories) Step 1
                        ' A category counts as present only as a whole entry of the base list.
                        If InStr(sListSep & oBaseItem.Categories & sListSep, sListSep & aCategories(i) & sListSep) = 0 Then
                            ' IIf keeps a separator from leading the list when the base has no
                            ' categories.
                            oBaseItem.Categories = IIf(Len(oBaseItem.Categories), oBaseItem.Categories & sListSep, "") & aCategories(i)
                            bModified = True
                        End If
                    Next i
                ElseIf InStr(sListSep & oBaseItem.Categories & sListSep, sListSep & aCategories(i) & sListSep) = 0 Then
                    oBaseItem.Categories = IIf(Len(oBaseItem.Categories), oBaseItem.Categories & sListSep, "") & aCategories(i)
                    bModified = True
                End If
            End If

            If bModified Then
                LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged Categories")
            End If

            ' True means no exception was raised, not that categories changed.
            Return True

        Catch ex As System.Exception
            FTErrorLogger.Log(ex)
            Return False
        End Try

    End Function

    Public Function ProceedDuplicates(ReceivedItem As Redemption.RDOMail, foundItemsList As List(Of Redemption.RDOMail), Optional UserSelection As FTDuplicatesManager.eUsrSelection = FTDuplicatesManager.eUsrSelection.usrMergeItems, Optional sIdentificator As String = "") As Short

        Try
            ' Identical items keep the existing item and return INF_IDENTICAL, whatever
            ' UserSelection says.
            If (IsIdenticalItems(ReceivedItem, foundItemsList) = True) Then
                '20220827 - correction for thunderbird ?
                LeaveItem(ReceivedItem, foundItemsList, True, sIdentificator)
                Return INF_IDENTICAL
            End If

            Select Case UserSelection
                Case FTDuplicatesManager.eUsrSelection.usrMergeItems
                    Return Merge(ReceivedItem, foundItemsList, sIdentificator)
                Case FTDuplicatesManager.eUsrSelection.usrLeaveExistingItem
                    Return LeaveItem(ReceivedItem, foundItemsList, True, sIdentificator)
                Case FTDuplicatesManager.eUsrSelection.usrLeaveReceivedItem
                    Return LeaveItem(ReceivedItem, foundItemsList, False, sIdentificator)
                Case FTDuplicatesManager.eUsrSelection.usrKeepBothItems
                    ' Nothing is touched; the enum value itself is returned as the Short result.
                    Return UserSelection
                Case FTDuplicatesManager.eUsrSelection.usrCustomRule

                Case FTDuplicatesManager.eUsrSelection.usrLeaveOlderItem
                    ' True keeps the older item and False keeps the newer one.
                    Return LeaveItemByDate(ReceivedItem, foundItemsList, True, sIdentificator)
                Case FTDuplicatesManager.eUsrSelection.usrLeaveNewerItem
                    Return LeaveItemByDate(ReceivedItem, foundItemsList, False, sIdentificator)
            End Select

        Catch ex As System.Exception
            FTErrorLogger.Log(ex)
        End Try

    End Function

End Class
