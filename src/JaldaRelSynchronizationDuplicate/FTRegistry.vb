' Reads and writes Windows registry keys and values under one hive, which is chosen per instance
' by selectedRegistryLocation and set through Init. Each method resolves the key path against that
' hive, does one operation and closes the handle it opened. Errors never propagate. KeyExists
' reports False, GetValue returns the caller's default, and the other methods pass the exception
' to FTErrorLogger.Log and return. Calls made before Init use CurrentUser.
Imports Microsoft.Win32

Friend Class FTRegistry
    Public Enum RegistryLocation
        CurrentUser = 1
        LocalMachine = 2
        ClassesRoot = 3
    End Enum
    ''' <summary>
    ''' Defaults to CurrentUser. In the If chains, any value other than CurrentUser or ClassesRoot
    ''' goes to LocalMachine. In GetValue, an unlisted enum value leaves regKey Nothing, so the
    ''' default is returned.
    ''' </summary>
    Dim selectedRegistryLocation As RegistryLocation = RegistryLocation.CurrentUser

    Sub New()

    End Sub

    ''' <summary>
    ''' Only switches the hive. Keys already created or read under the previous hive are not
    ''' touched.
    ''' </summary>
    Overloads Sub Init(ByVal location As RegistryLocation)
        selectedRegistryLocation = location
    End Sub


    Public Function KeyExists( _
       ByVal key As String) As Boolean ' 1 - klucz istnieje; 0 - klucz nie istnieje

        ' A failure while opening, such as a denied read, also yields False and is not logged, so
        ' it looks the same as a missing key.
        Try

            If selectedRegistryLocation = RegistryLocation.CurrentUser Then
                Dim regKey As RegistryKey = Registry.CurrentUser.OpenSubKey(key)
                If regKey Is Nothing Then Return False Else regKey.Close() : Return True
            ElseIf selectedRegistryLocation = RegistryLocation.ClassesRoot Then
                Dim regKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(key)
                If regKey Is Nothing Then Return False Else regKey.Close() : Return True
            Else
                Dim regKey As RegistryKey = Registry.LocalMachine.OpenSubKey(key)
                If regKey Is Nothing Then Return False Else regKey.Close() : Return True
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Sub DeleteKey(ByVal key As String)

        Try
            If selectedRegistryLocation = RegistryLocation.CurrentUser Then
                ' DeleteSubKey throws if the key is missing or still has subkeys. Either case is
                ' only logged, so the caller cannot tell whether the delete happened.
                Registry.CurrentUser.DeleteSubKey(key)
            ElseIf selectedRegistryLocation = RegistryLocation.ClassesRoot Then
                Registry.ClassesRoot.DeleteSubKey(key)
            Else
                Registry.LocalMachine.DeleteSubKey(key)
            End If

        Catch ex As Exception
            FTErrorLogger.Log(ex)
        End Try

    End Sub

    Public Sub CreateKey(ByVal key As String)
        Try
            If selectedRegistryLocation = RegistryLocation.CurrentUser Then
                ' CreateSubKey creates any missing intermediate keys or opens an existing one. The
                ' handle is closed at once because only the key's existence is wanted.
                Registry.CurrentUser.CreateSubKey(key).Close()
            ElseIf selectedRegistryLocation = RegistryLocation.ClassesRoot Then
                Registry.ClassesRoot.CreateSubKey(key).Close()
            Else
                Registry.LocalMachine.CreateSubKey(key).Close()
            End If

        Catch ex As Exception
            FTErrorLogger.Log(ex)
        End Try

    End Sub

    Public Overloads Sub SetValue(ByVal key As String, ByVal valueName As String, ByVal valueObject As Object, Optional ByVal valueKind As RegistryValueKind = RegistryValueKind.String)

        Try
            Dim regKey As RegistryKey = Nothing
            ' A Nothing value returns before any key is opened, so no key gets created for it.
            If valueObject Is Nothing Then Exit Sub

            If selectedRegistryLocation = RegistryLocation.CurrentUser Then
                ' The key is opened writable. If it is absent, CreateSubKey creates it and returns
                ' a writable handle, so regKey is set in both cases.
                regKey = Registry.CurrentUser.OpenSubKey(key, True)
                If regKey Is Nothing Then regKey = Registry.CurrentUser.CreateSubKey(key)
            ElseIf selectedRegistryLocation = RegistryLocation.ClassesRoot Then
                regKey = Registry.ClassesRoot.OpenSubKey(key, True)
                If regKey Is Nothing Then regKey = Registry.ClassesRoot.CreateSubKey(key)
            Else
                regKey = Registry.LocalMachine.OpenSubKey(key, True)
                If regKey Is Nothing Then regKey = Registry.LocalMachine.CreateSubKey(key)
            End If

            regKey.SetValue(valueName, valueObject, valueKind)
            regKey.Close()

        Catch ex As Exception
            FTErrorLogger.Log(ex)
        End Try

    End Sub

    Public Sub DeleteValue(ByVal key As String, ByVal valueName As String)

        Try
            Dim regKey As RegistryKey

            If selectedRegistryLocation = RegistryLocation.CurrentUser Then
                regKey = Registry.CurrentUser.OpenSubKey(key, True)
            ElseIf selectedRegistryLocation = RegistryLocation.ClassesRoot Then
                regKey = Registry.ClassesRoot.OpenSubKey(key, True)
            Else
                regKey = Registry.LocalMachine.OpenSubKey(key, True)
            End If

            If regKey Is Nothing Then Exit Sub '' nie istnieje takowy klucz
            ' Checking first makes deleting an absent value a silent no-op, because DeleteValue
            ' would otherwise throw for it.
            If regKey.GetValue(valueName) Is Nothing Then regKey.Close() : Exit Sub

            regKey.DeleteValue(valueName)
            regKey.Close()

        Catch ex As Exception
            FTErrorLogger.Log(ex)
        End Try

    End Sub

    Public Overloads Function GetValue(ByVal key As String, ByVal valueName As String, Optional ByVal defaultValue As String = "") As String

        Try
            Dim regKey As RegistryKey = Nothing
            Select Case selectedRegistryLocation
                Case RegistryLocation.CurrentUser
                    regKey = Registry.CurrentUser.OpenSubKey(key)
                Case RegistryLocation.LocalMachine
                    regKey = Registry.LocalMachine.OpenSubKey(key)
                Case RegistryLocation.ClassesRoot
                    regKey = Registry.ClassesRoot.OpenSubKey(key)
            End Select

            If regKey Is Nothing Then Return defaultValue

            ' A missing key, a missing value or any exception all give defaultValue. A stored
            ' DWORD of 5 comes back as "5" through ToString.
            Dim valueAsObject As Object = regKey.GetValue(valueName)
            regKey.Close()
            If valueAsObject Is Nothing Then Return defaultValue

            Return valueAsObject.ToString

        Catch ex As Exception
            FTErrorLogger.Log(ex)
            Return defaultValue
        End Try

    End Function

End Class
