' Carries the three folder names (conflicts, backups, duplicate issues) that the manager's LogOn
' receives together, settable from COM clients.
Imports System.Runtime.InteropServices

''' <summary>
''' AutoDual makes COM interop generate a dual class interface, so COM clients can reach these
''' properties both by late binding and through the vtable.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class FTLocalization
    Public Property ConflictsFolderName As String
    Public Property BackupFolderName As String
    Public Property DuplicateIssuesName As String
End Class
