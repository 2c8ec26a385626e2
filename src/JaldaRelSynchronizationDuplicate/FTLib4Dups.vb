' Finds mail items in an Outlook folder that match a received item, using a Redemption MAPI table
' filter, and passes any matches on for handling. ManageDuplicates calls FindDuplicates, which
' fills a list supplied by the caller. It calls ProceedDuplicates only when that list is
' non-empty, and otherwise returns FindDuplicates' status code. The folder is either looked up by
' ID through the shared FTDuplicatesManager.RDOSession or taken as the item's parent. GetFilter
' receives the table filter before Restrict is applied.
Imports Redemption
Imports System.Runtime.InteropServices

Partial Friend Class FTLib4Dups

    ''' <summary>
    ''' These are the status codes returned as Short. FindDuplicates returns INF_IDENTICAL (1) once
    ''' at least one other matching item is collected, and INF_NODUPLICATES (0) otherwise.
    ''' </summary>
    Private Const INF_NODUPLICATES As Short = 0
    Private Const INF_IDENTICAL As Short = 1
    Private Const INF_CONFLICT As Short = 9

    Private Const ERR_NOFOLDER As Short = -1
    Private Const ERR_UNKNOWN As Short = -100

    Dim _mergedItems As Dictionary(Of String, FTFolder)

    Public Function ManageDuplicates(ByVal ReceivedItem As RDOMail, Optional ByVal folderID As String = "", Optional ByVal StoreID As String = "", Optional ByVal UserSelection As FTDuplicatesManager.eUsrSelection = FTDuplicatesManager.eUsrSelection.usrMergeItems, Optional ByVal sID As String = "") As Integer
        Try
            Dim duplicates As New List(Of Redemption.RDOMail)
            ' The duplicates list is filled in place through the ByRef parameter, and Res is
            ' returned only when that list stays empty.
            Dim Res As Integer = FindDuplicates(ReceivedItem, duplicates, folderID, StoreID, UserSelection, sID)
            If duplicates.Count > 0 Then
                Return ProceedDuplicates(ReceivedItem, duplicates, UserSelection, sID)
            Else
                Return Res
            End If
        Catch ex As Exception
            FTErrorLogger.Log(ex)
        End Try
        ' This line is reached only after an exception has been logged, so a failure reports 0,
        ' the same as finding no duplicates.
        Return 0
    End Function

    Public Function FindDuplicates(ByVal ReceivedItem As RDOMail, ByRef foundItemsList As List(Of Redemption.RDOMail), Optional ByVal folderID As String = "", Optional ByVal StoreID As String = "", Optional ByVal UserSelection As FTDuplicatesManager.eUsrSelection = FTDuplicatesManager.eUsrSelection.usrMergeItems, Optional ByVal sID As String = "") As Short
        Try
            Dim Res As Integer = INF_NODUPLICATES
            Dim f As Redemption.RDOFolder = Nothing
            If Not (ReceivedItem Is Nothing) Then
                FTErrorLogger.LogInfo("Received item subject = " & ReceivedItem.Subject)
                If Len(folderID) Then
                    ' A folder ID given without a store ID is resolved against the session's
                    ' default store.
                    If Len(StoreID) = 0 Then StoreID = FTDuplicatesManager.RDOSession.Stores.DefaultStore.EntryID
                    f = FTDuplicatesManager.RDOSession.GetFolderFromID(folderID, StoreID)
                Else
                    f = ReceivedItem.Parent
                End If
                FTErrorLogger.LogInfo("Folder name = " & f.Name)
                Dim rItems As Redemption.RDOItems = f.Items
                Dim itemTable As Redemption.MAPITable = rItems.MAPITable
                Dim tf As Redemption.TableFilter = itemTable.Filter
                GetFilter(ReceivedItem, tf)
                If tf Is Nothing Then
                    FTErrorLogger.LogInfo("Filter is nothing")
                    Return INF_NODUPLICATES
                End If
                ' Restrict applies the filter to the folder's table, so rItems.Count and the loop
                ' below see only the matching items.
                tf.Restrict()
                FTErrorLogger.LogInfo("Subject = " & ReceivedItem.Subject & " " & f.Name & " count = " & rItems.Count)
                If rItems.Count = 0 Then Return INF_NODUPLICATES
                For Each item As Redemption.RDOMail In rItems
                    ' Comparing EntryIDs keeps the received item itself out of the list when it
                    ' sits in the searched folder.
                    If item.EntryID <> ReceivedItem.EntryID Then
                        foundItemsList.Add(item)
                        FTErrorLogger.LogInfo("Added item to list subject = " & item.Subject)
                    End If
                Next
                If foundItemsList.Count > 0 Then
                    Res = INF_IDENTICAL
                End If
                ' The COM references obtained above are released explicitly once the list has been
                ' built.
                If Marshal.IsComObject(tf) Then Marshal.ReleaseComObject(tf)
                If Marshal.IsComObject(rItems) Then Marshal.ReleaseComObject(rItems)
                If Marshal.IsComObject(f) Then Marshal.ReleaseComObject(f)
                If Marshal.IsComObject(itemTable) Then Marshal.ReleaseComObject(itemTable)
                Return CShort(Res)
            End If
        Catch ex As Exception
            FTErrorLogger.Log(ex)
        End Try
        ' A Nothing item or an exception also yields INF_NODUPLICATES.
        Return INF_NODUPLICATES
    End Function
End Class
