' Writes exceptions and informational messages into the directory given by
' FTDuplicatesManager.PersonalDir, appending to Lib4Dups.err and Lib4Dups.log. SaveDebugInfo,
' which LogOn sets, decides whether Log records an exception or rethrows it. Neither writer lets
' its own failures escape; they go to the console instead.
Imports System.Text
Imports System.IO

Friend Class FTErrorLogger
    Private Shared _saveDebugInfo As Boolean

    Public Shared Property SaveDebugInfo() As Boolean
        Get
            Return FTErrorLogger._saveDebugInfo
        End Get
        Set(ByVal value As Boolean)
            FTErrorLogger._saveDebugInfo = value
        End Set
    End Property

    ''' <summary>
    ''' With SaveDebugInfo False nothing is written, and the exception propagates out of the
    ''' caller's catch block.
    ''' </summary>
    Public Shared Sub Log(ByVal ex As Exception)
        If SaveDebugInfo = True Then
            LogError(ex)
        Else
            Throw ex
        End If
    End Sub

    Private Shared Sub LogError(ByVal ex As Exception)
        Try
            Dim _path As New StringBuilder(FTDuplicatesManager.PersonalDir)

            ' If the directory is missing, logging is silently skipped; the directory is not
            ' created.
            If New System.IO.DirectoryInfo(_path.ToString()).Exists Then
                ' The file name is appended with no separator, so PersonalDir must end with one:
                ' C:\Logs\ gives C:\Logs\Lib4Dups.err.
                _path.Append("Lib4Dups.err")
                Using Log As New System.IO.StreamWriter(_path.ToString(), True)
                    Log.WriteLine(ex.Message + Environment.NewLine + ex.StackTrace)
                End Using
            End If
        Catch ex2 As Exception
            Console.WriteLine(ex2.Message + Environment.NewLine + ex2.StackTrace)
        End Try
    End Sub

    Public Shared Sub LogInfo(ByVal Message As String)
        Try
            Dim _path As New StringBuilder(FTDuplicatesManager.PersonalDir)

            If New System.IO.DirectoryInfo(_path.ToString()).Exists Then
                _path.Append("Lib4Dups.log")
                Using Log As New System.IO.StreamWriter(_path.ToString(), True)
                    Log.WriteLine(Message)
                End Using
            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message + Environment.NewLine + ex.StackTrace)
        End Try
    End Sub
End Class
