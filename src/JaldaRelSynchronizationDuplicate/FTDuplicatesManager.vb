' Gives COM callers duplicate handling for RDO mail items, passing each operation on to an
' FTLib4Dups instance. LogOn must run first. It opens the shared RDOSession and stores the
' optional hidden update folder, log directory, title and localization in Shared fields. It then
' initializes the current-user registry helper and, as its last step, creates the per-instance
' FTLib4Dups. The item methods check for that instance, convert COM arrays to and from List(Of
' RDOMail), and turn failures into -100 through FTErrorLogger. Dispose clears the shared
' references and releases the shared COM objects.
Imports System.Runtime.InteropServices
Imports Redemption

''' ForSync duplicates manager.
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class FTDuplicatesManager
    Implements IDisposable

    ''' <summary>
    ''' These fields are Shared but are written by LogOn on an instance, so one LogOn configures
    ''' every instance and also the logger, which reads PersonalDir.
    ''' </summary>
    Private Shared _debugMode As Boolean
    Private Shared _rdoSession As RDOSession
    Private Shared _updFolder As RDOFolder
    Private Shared _personalDir As String
    Private Shared _title As String
    Private Shared _registryPathDefault As String
    Private Shared _registry As FTRegistry
    ''' <summary>
    ''' Per instance, and Nothing until LogOn has finished every earlier step; the public methods
    ''' use this to test whether LogOn has run.
    ''' </summary>
    Private _lib4Dups As FTLib4Dups

    Private Shared _localization As FTLocalization

    Public Shared ReadOnly Property DebugMode() As Boolean
        Get
            Return _debugMode
        End Get
    End Property

    Public Shared ReadOnly Property RDOSession() As RDOSession
        Get
            Return FTDuplicatesManager._rdoSession
        End Get
    End Property

    Public Shared ReadOnly Property UpdFolder() As RDOFolder
        Get
            Return FTDuplicatesManager._updFolder
        End Get
    End Property

    Public Shared ReadOnly Property PersonalDir() As String
        Get
            Return FTDuplicatesManager._personalDir
        End Get
    End Property

    ''' <summary>
    ''' These values are passed unchanged to FTLib4Dups, and COM callers send them as plain
    ''' integers, so the numbers must stay stable.
    ''' </summary>
    Public Enum eUsrSelection
        eIgnore = 1
        usrMergeItems = 2
        usrLeaveExistingItem = 3
        usrLeaveReceivedItem = 4 ' Delete existing item and copy received item
        usrKeepBothItems = 5
        usrCustomRule = 6
        usrLeaveOlderItem = 7
        usrLeaveNewerItem = 8
    End Enum

    Public Shared ReadOnly Property Title() As String
        Get
            Return FTDuplicatesManager._title
        End Get
    End Property

    Public Shared ReadOnly Property RegistryPathDefault() As String
        Get
            Return FTDuplicatesManager._registryPathDefault
        End Get
    End Property

    Friend Shared ReadOnly Property Registry() As FTRegistry
        Get
            Return FTDuplicatesManager._registry
        End Get
    End Property

    Public Sub LogOn(ByVal ApplicationName As String _
                , ByVal LogPath As String _
                , ByVal HiddenFolder As Object _
                , ByVal SaveDebugInfo As Boolean _
                , ByVal Localization As FTLocalization)

        ' This check sits outside the Try, so a missing localization always reaches the caller as
        ' an exception, whatever the SaveDebugInfo setting.
        If Localization Is Nothing Then
            Throw New Exception("LogOn() Params not set")
        End If

        FTDuplicatesManager._localization = Localization

        ' If the session cannot be created or logged on, SaveDebugInfo has not yet been copied to
        ' the logger, so Log uses the earlier setting (False on a first call) and rethrows.
        Try
            FTDuplicatesManager._rdoSession = New RDOSession()
            FTDuplicatesManager._rdoSession.Logon()
            If Not HiddenFolder Is Nothing Then
                ' The hidden folder arrives as Object for COM callers; a value that is not an
                ' RDOFolder makes CType throw into the catch.
                FTDuplicatesManager._updFolder = CType(HiddenFolder, RDOFolder)
            End If
            FTDuplicatesManager._title = ApplicationName
            FTDuplicatesManager._personalDir = LogPath
            FTErrorLogger.SaveDebugInfo = SaveDebugInfo
            _debugMode = SaveDebugInfo

            ' The key is built from Title, so the title must be stored before this line; the path
            ' ends with the application name followed by \default.
            FTDuplicatesManager._registryPathDefault = "Software\braveBex\" + FTDuplicatesManager.Title _
                + "\default"

            FTDuplicatesManager._registry = New FTRegistry()
            FTDuplicatesManager._registry.Init(FTRegistry.RegistryLocation.CurrentUser)
            ' This is created last, so it exists only when the session, settings and registry
            ' steps all succeeded.
            _lib4Dups = New FTLib4Dups()
        Catch ex As Exception
            FTErrorLogger.Log(ex)
        End Try
    End Sub

    ''' NOTE: A wrapper class for Press is created compatibility with old code
    ''' <param name="UsersSelection">User action by default(don't set in SW, for other event sinks use). Backward compatibility</param>
    ''' <param name="sID">itemID - TaskID/ContactId</param>
    ''' <remarks>Wrapper for Success/Less then Success</remarks>
    Public Function ManageDuplicates(ByVal ReceivedItem As RDOMail, Optional ByVal folderID As String = "", Optional ByVal StoreID As String = "", Optional ByVal UsersSelection As FTDuplicatesManager.eUsrSelection = eUsrSelection.usrMergeItems, Optional ByVal sID As String = "") As Short

        Try
            ' Unlike the other wrappers, this one returns -100 directly instead of throwing, so
            ' the not-logged-on case never reaches the logger.
            If _lib4Dups Is Nothing Then
                Return -100
            End If

            ' CShort throws OverflowException if the library result falls outside the Short range;
            ' the catch below handles it.
            Return CShort(_lib4Dups.ManageDuplicates(ReceivedItem, folderID, StoreID, UsersSelection, sID))

        Catch ex As Exception
            ' When SaveDebugInfo is False, Log rethrows, so this -100, like the one in each later
            ' catch, is returned only in debug mode.
            FTErrorLogger.Log(ex)
            Return -100
        End Try

    End Function

    ''' This is a wrapper for Lib4Dups.Merge
    ''' <param name="ReceivedItem">Item to merge to</param>
    ''' <param name="ExistingItem">Item to merge with ReceivedItem</param>
    ''' <param name="sIdentificator">Optional, not used. for DuplicateManagement advanced</param>
    ''' <remarks>Less then success code for UI manipulation</remarks>
    Public Function Merge(ByVal ReceivedItem As RDOMail, ByVal ExistingItem As RDOMail, Optional ByVal sIdentificator As String = "") As Short

        Try
            If _lib4Dups Is Nothing Then
                Throw New Exception("Please, logon first")

            ElseIf ReceivedItem Is Nothing Then
                Throw New Exception("Received item is nothing")

            ElseIf ExistingItem Is Nothing Then
                Throw New Exception("Existing item is nothing")
            End If

            ' The library takes a list of candidates, so the single existing item is wrapped as a
            ' one-element list.
            Dim aItemsOnPC As New List(Of RDOMail)
            aItemsOnPC.Add(ExistingItem)

            Return _lib4Dups.Merge(ReceivedItem, aItemsOnPC, sIdentificator)

        Catch ex As Exception
            FTErrorLogger.Log(ex)
            Return -100
        End Try
    End Function

    ''' NOTE: Wrapper for ProceedDuplicates
    ''' <param name="ReceivedItem">item to proceed</param>
    ''' <param name="aItemsOnPC">array of possible duplicates</param>
    ''' <param name="UserSelection">Strategy to process duplicates</param>
    ''' <param name="sIdentificator">Optional, not used. for DuplicateManagement advanced</param>
    Public Function ProceedDuplicates(ByVal ReceivedItem As RDOMail, <[In](), MarshalAs(UnmanagedType.SafeArray)> ByVal aItemsOnPC As Object(), Optional ByVal UserSelection As FTDuplicatesManager.eUsrSelection = eUsrSelection.usrMergeItems, _
    Optional ByVal sIdentificator As String = "") As Short

        Try
            If _lib4Dups Is Nothing Then
                Throw New Exception("Please, logon first")

            ElseIf ReceivedItem Is Nothing Then
                Throw New Exception("Received item is nothing")

            ElseIf aItemsOnPC Is Nothing Then
                Throw New Exception("Existing item is nothing")
            End If

            ' Nothing entries in the COM array are skipped, and an empty array gives an empty
            ' list; an entry that is not an RDOMail makes CType throw, which ends the call through
            ' the catch.
            Dim aFoundItems As New List(Of RDOMail)
            Dim oItem As Object
            For Each oItem In aItemsOnPC
                If Not oItem Is Nothing Then
                    aFoundItems.Add(CType(oItem, RDOMail))
                End If
            Next

            Return _lib4Dups.ProceedDuplicates(ReceivedItem, aFoundItems, UserSelection, sIdentificator)

        Catch ex As Exception
            FTErrorLogger.Log(ex)
            Return -100
        End Try
    End Function

    ''' Description: duplicates founding routine
    ''' <param name="UserSelection">Not used. Left for compability</param>
    ''' <param name="sIdentificator">identifirs of caller prog (TaskID/ContactID)</param>
    Public Function FindDuplicates(ByVal ReceivedItem As RDOMail, <Out(), MarshalAs(UnmanagedType.SafeArray)> ByRef aFoundRDOItems As Array, Optional ByVal folderID As String = "", Optional ByVal StoreID As String = "", Optional ByVal UserSelection As FTDuplicatesManager.eUsrSelection = eUsrSelection.usrMergeItems, _
    Optional ByVal sIdentificator As String = "") As Short

        Try
            If _lib4Dups Is Nothing Then
                Throw New Exception("Please logon first")

            ElseIf ReceivedItem Is Nothing Then
                Throw New Exception("Received item is nothing")
            End If

            Dim aFoundItems As New List(Of RDOMail)
            Dim res As Short

            res = _lib4Dups.FindDuplicates(ReceivedItem, aFoundItems, folderID, StoreID, UserSelection, sIdentificator)
            ' The out array is assigned only when something was found; with no duplicates this
            ' method leaves it unassigned, and res is returned in both cases.
            If aFoundItems.Count <> 0 Then
                ' The items are copied into an ArrayList so that ToArray yields an Object array
                ' for the SafeArray out parameter.
                Dim aItemsOnPC As New ArrayList
                Dim oMail As RDOMail
                For Each oMail In aFoundItems
                    aItemsOnPC.Add(oMail)
                Next

                'Return the list of found duplicates
                aFoundRDOItems = aItemsOnPC.ToArray()
                Return res
            Else
                'No duplicates found
                Return res
            End If

        Catch ex As Exception
            FTErrorLogger.Log(ex)
            Return -100
        End Try
    End Function

    ''' NOTE: returns backup/conflict folder
    ''' <param name="oFolder">To be created/found</param>
    ''' <param name="bBackupFolder">If backup folder needs to be accessed</param>
    ''' <param name="bDoNotCreate">If result needed if not found then null, else throw error</param>
    ''' <remarks>Success/throw error on less then success</remarks>
    Public Sub GetBackupConfiltFolder(ByRef oFolder As RDOFolder, Optional ByVal bBackupFolder As Boolean = True, Optional ByVal bDoNotCreate As Boolean = False)

        Try
            If _lib4Dups Is Nothing Then
                Throw New Exception("Please, logon first")
            End If

            ' If this throws in debug mode, the exception is only logged and oFolder keeps
            ' whatever the caller passed in.
            oFolder = _lib4Dups.GetBackupConflictFolder(bBackupFolder, bDoNotCreate)

        Catch ex As Exception
            FTErrorLogger.Log(ex)
        End Try
    End Sub

    Public Shared Function GetLocalizedText(ByVal trash As String, ByVal FolderName As String) As String
        Try
            If FTDuplicatesManager._localization Is Nothing Then
                Throw New Exception("Please logon first and pass localization params")
            End If

            ' Only three folder keys are recognized; any other name, or a missing localization in
            ' debug mode, yields the placeholder "<----->".
            Select Case FolderName

                Case "BackupsFolder"

                    Return _localization.BackupFolderName

                Case "ConflictsFolder"

                    Return _localization.ConflictsFolderName

                Case "DuplicateIssues"

                    Return _localization.DuplicateIssuesName

                Case Else

                    Return "<----->"
            End Select

        Catch ex As Exception
            FTErrorLogger.Log(ex)
            Return "<----->"
        End Try
    End Function

#Region " IDisposable Support "
    Private disposedValue As Boolean

    ''' <summary>
    ''' Because the session, folder, registry and localization are Shared, disposing any one
    ''' instance clears or releases them for all instances; disposedValue guards only this instance.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then

                _lib4Dups = Nothing
                _localization = Nothing
                _registry = Nothing
            End If

            ' The COM objects are released even when disposing is False, and only after
            ' Marshal.IsComObject confirms that they are COM objects.
            If Not FTDuplicatesManager._updFolder Is Nothing Then
                If Marshal.IsComObject(FTDuplicatesManager._updFolder) Then Marshal.ReleaseComObject(FTDuplicatesManager._updFolder)
            End If

            If Marshal.IsComObject(FTDuplicatesManager._rdoSession) Then Marshal.ReleaseComObject(FTDuplicatesManager._rdoSession)
        End If

        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
