' Reads the list separator of the calling thread's locale through the ANSI GetLocaleInfo API,
' falling back to a semicolon when the result is empty.
Imports System.Collections.Generic

Friend Class FTHelper

    Private Const LOCALE_SLIST As Short = 12

    ''' NOTE: Get locale list separator used to build and presorted FFs
    Public Shared Function GetListSep() As String

        Dim lSize As Integer
        Try
            Dim sSep As String = ""
            Dim lc As Short = CShort(GetThreadLocale())
            ' Called with a zero buffer size, GetLocaleInfo returns the length it needs, counting
            ' the terminating null; that length sizes the second call.
            Dim lLen As Short = CShort(GetLocaleInfo(lc, LOCALE_SLIST, sSep, lSize))

            If lLen Then
                lSize = lLen
                sSep = Space(lSize)
                lLen = CShort(GetLocaleInfo(lc, LOCALE_SLIST, sSep, lSize))
            End If
            ' This drops the terminating null: for a comma separator the size is 2, the buffer
            ' holds two characters, and Left keeps one.
            sSep = Left(sSep, lSize - 1)

            If Len(sSep) Then
                Return sSep
            Else
                Return ";" ' Default
            End If
        Catch ex As Exception
            ' The fallback is set before logging, but when SaveDebugInfo is False, Log rethrows,
            ' so the caller gets the exception instead.
            GetListSep = ";"
            FTErrorLogger.Log(ex)
        End Try
    End Function

    Private Declare Function GetThreadLocale Lib "KERNEL32" () As Integer

    Private Declare Function GetLocaleInfo Lib "KERNEL32" Alias "GetLocaleInfoA" (ByVal Locale As Integer, _
                                      ByVal LCType As Integer, _
                                      ByVal lpLCData As String, _
                                      ByVal cchData As Integer) As Integer

End Class
