' Normalizes and formats phone-number strings and settles duplicate mail items by deleting either
' the received copy or a found one. GetNumber reduces a string to at most seven trailing digits,
' and FormatPhoneNumber inserts one separator at a given position. LeaveItemByDate and LeaveItem
' act on the first found item whose handling does not throw, return an eUsrSelection value, and
' hand off to Conflict when every attempt fails. Both return 0 if the received item is Nothing or
' the list is empty.
Partial Friend Class FTLib4Dups
    Private Function GetNumber(sNumber As String, Optional iCount As Short = 0) As String
        On Error GoTo ExitFunction

        Dim i As Short, iNum As Short = -1, sNewNumber As String = ""
        ' The optional iCount argument is ignored and replaced with the input length, which later
        ' decides whether truncation happens.
        iCount = CShort(Len(sNumber))
        For i = 1 To iCount
            ' Errors from converting a character are swallowed so the loop continues over the
            ' whole string.
            On Error Resume Next
            If Convert.ToInt32(Mid(sNumber, i, 1)) < 0 And Convert.ToInt32(Mid(sNumber, i, 1)) > 10 Then
                iNum = -1
            Else
                iNum = CShort(Convert.ToInt32(Mid(sNumber, i, 1)))
                sNewNumber &= iNum
            End If
        Next i
        On Error GoTo ExitFunction

        ' The test uses the input length, not the digit count. "9876543210" has length 10, so its
        ' digits are cut to the last seven, "6543210".
        If iCount > 7 Then
            sNewNumber = Right(sNewNumber, 7)
            iCount = 7
        End If
        Return sNewNumber
' On an error the function falls through here and returns Nothing.
ExitFunction:
    End Function

    Private Function FormatPhoneNumber(sNumber As String, iSep As Short, index As Short) As String
        Try
            Dim sFormatted As String = ""
            ' An index of zero means no separator is wanted, so the input comes back unchanged.
            If Len(sNumber) = 0 Or index = 0 Then
                Return sNumber
            End If
            ' iSep chooses the character inserted before the 1-based position index: 1 is a space,
            ' 2 a dash, 3 a dot and 4 a closing parenthesis. For example, "5551234" with iSep 2
            ' and index 4 gives "555-1234". An index past the end appends the separator.
            Select Case iSep
                Case 1
                    ' " "
                    If index = 1 Then
                        sFormatted = " " & sNumber
                    Else
                        sFormatted = Left(sNumber, index - 1) & " " & Mid(sNumber, index)
                    End If
                Case 2
                    ' "-"
                    If index = 1 Then
                        sFormatted = "-" & sNumber
                    Else
                        sFormatted = Left(sNumber, index - 1) & "-" & Mid(sNumber, index)
                    End If
                Case 3
                    '"."
                    If index = 1 Then
                        sFormatted = "." & sNumber
                    Else
                        sFormatted = Left(sNumber, index - 1) & "." & Mid(sNumber, index)
                    End If
                Case 4
                    ' ")"
                    If index = 1 Then
                        sFormatted = ")" & sNumber
                    Else
                        sFormatted = Left(sNumber, index - 1) & ")" & Mid(sNumber, index)
                    End If
                Case Else
                    sFormatted = sNumber
            End Select
            Return sFormatted
        Catch exception As Exception
            FTErrorLogger.Log(exception)
            Return sNumber
        End Try
    End Function

    Private Function LeaveItemByDate(ReceivedItem As Redemption.RDOMail, foundItemsList As List(Of Redemption.RDOMail), Optional bLeaveOlder As Boolean = False, Optional sIdentificator As String = "") As Short
        Try
            If ReceivedItem Is Nothing Or foundItemsList.Count = 0 Then
                Exit Try
            End If
            ' Only the first item that compares and deletes without throwing is handled. A failure
            ' moves on to the next item.
            For Each cItem As Redemption.RDOMail In foundItemsList
                Try
                    If bLeaveOlder Then
                        ' Keeping the older item deletes the received one when it is newer. On
                        ' equal times the found item is deleted.
                        If ReceivedItem.LastModificationTime > cItem.LastModificationTime Then
                            ReceivedItem.Delete()
                        Else
                            cItem.Delete()
                        End If
                        Return FTDuplicatesManager.eUsrSelection.usrLeaveOlderItem
                    Else
                        ' Keeping the newer item deletes the received one when it is older. On
                        ' equal times the found item is deleted.
                        If ReceivedItem.LastModificationTime < cItem.LastModificationTime Then
                            ReceivedItem.Delete()
                        Else
                            cItem.Delete()
                        End If
                        Return FTDuplicatesManager.eUsrSelection.usrLeaveNewerItem
                    End If
                Catch ex As Exception
                End Try
            Next cItem
            ' Reached only when every found item threw, so the decision is passed to Conflict.
            Return Conflict(ReceivedItem, foundItemsList, sIdentificator)

        Catch exception As Exception
            FTErrorLogger.Log(exception)
        End Try
    End Function

    Private Function LeaveItem(ReceivedItem As Redemption.RDOMail, foundItemsList As List(Of Redemption.RDOMail), Optional bLeaveExisting As Boolean = False, Optional sIdentificator As String = "") As Short
        Try
            If ReceivedItem Is Nothing Or foundItemsList.Count = 0 Then
                Exit Try
            End If
            If bLeaveExisting Then
                For Each cItem As Redemption.RDOMail In foundItemsList
                    Try
                        ReceivedItem.Delete()

                        ' Returns 3 once the received item is deleted; a failed delete moves on,
                        ' and Conflict runs if every delete fails.
                        Return FTDuplicatesManager.eUsrSelection.usrLeaveExistingItem
                    Catch ex As Exception
                    End Try
                Next cItem
            Else
                ' The first found item is deleted. If that delete throws, the outer handler logs
                ' the error and the function returns 0 without calling Conflict.
                For Each cItem As Redemption.RDOMail In foundItemsList
                    cItem.Delete()

                    Return FTDuplicatesManager.eUsrSelection.usrLeaveReceivedItem

                Next cItem
            End If
            Return Conflict(ReceivedItem, foundItemsList, sIdentificator)

        Catch exception As Exception
            FTErrorLogger.Log(exception)
        End Try
    End Function
End Class
