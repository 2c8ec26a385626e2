' Stand-in for the Redemption library: a folder's table filter and its restrictions, evaluated as
' MAPI evaluates them.

Imports System.Globalization

Public Class MAPITable
    Public ReadOnly Property Filter As TableFilter

    Friend Sub New(items As RDOItems)
        _Filter = New TableFilter(items)
    End Sub
End Class

Public Class TableFilter
    Private ReadOnly _items As RDOItems
    Private _root As Restriction

    Friend Sub New(items As RDOItems)
        _items = items
    End Sub

    ''' <summary>Sets and returns the root restriction.</summary>
    Public Function SetKind(Kind As RestrictionKind) As Restriction
        _root = New Restriction(Kind)
        Return _root
    End Function

    ''' <summary>From now on the items hold only those that match the root restriction.</summary>
    Public Sub Restrict()
        _items.Restriction = _root
    End Sub
End Class

''' <summary>
''' One node of a restriction: AND, OR and NOT over their children, or a test of one property:
''' CONTENT (ulFuzzyLevel), PROPERTY (relop) or EXIST.
''' </summary>
Public Class Restriction
    Private ReadOnly _children As New List(Of Restriction)
    Private ReadOnly Kind As RestrictionKind
    Public Property ulPropTag As Integer
    Public Property lpProp As Object
    Public Property ulFuzzyLevel As ContentFuzzyLevel
    Public Property relop As PropsRelop

    Friend Sub New(restrictionKind As RestrictionKind)
        Kind = restrictionKind
    End Sub

    ''' <summary>Adds a child to an AND or OR restriction.</summary>
    Public Function Add(Kind As RestrictionKind) As Restriction
        Dim child As New Restriction(Kind)
        _children.Add(child)
        Return child
    End Function

    ''' <summary>Sets the restriction that a NOT restriction negates.</summary>
    Public Function SetKind(Kind As RestrictionKind) As Restriction
        _children.Clear()
        Return Add(Kind)
    End Function

    Friend Function Matches(item As RDOMail) As Boolean
        Select Case Kind
            Case RestrictionKind.RES_AND
                Return _children.All(Function(c) c.Matches(item))
            Case RestrictionKind.RES_OR
                Return _children.Any(Function(c) c.Matches(item))
            Case RestrictionKind.RES_NOT
                Return Not _children.All(Function(c) c.Matches(item))
        End Select
        Dim value As Object = item.Fields(ulPropTag)
        If value Is Nothing Then Return False
        Select Case Kind
            Case RestrictionKind.RES_EXIST
                Return True
            Case RestrictionKind.RES_CONTENT
                Return MatchesContent(TryCast(value, String))
            Case RestrictionKind.RES_PROPERTY
                Return MatchesRelop(value)
        End Select
        Return False
    End Function

    Private Function MatchesContent(value As String) As Boolean
        Dim wanted As String = TryCast(lpProp, String)
        If value Is Nothing Or wanted Is Nothing Then Return False
        If (ulFuzzyLevel And ContentFuzzyLevel.FL_IGNORENONSPACE) <> 0 Then
            value = WithoutMarks(value)
            wanted = WithoutMarks(wanted)
        End If
        Dim comparison As StringComparison = If((ulFuzzyLevel And ContentFuzzyLevel.FL_IGNORECASE) <> 0, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        ' Only the low word picks the match kind, and only IGNORECASE and IGNORENONSPACE are read
        ' from the high word. So FL_LOOSE has no effect here, unlike MAPI, where it asks for as
        ' loose a match as the provider allows.
        Select Case ulFuzzyLevel And &HFFFF
            Case ContentFuzzyLevel.FL_SUBSTRING
                Return value.IndexOf(wanted, comparison) >= 0
            Case ContentFuzzyLevel.FL_PREFIX
                Return value.StartsWith(wanted, comparison)
            Case Else
                Return String.Equals(value, wanted, comparison)
        End Select
    End Function

    Private Shared Function WithoutMarks(text As String) As String
        Return New String(text.Normalize(System.Text.NormalizationForm.FormD).Where(Function(c) CharUnicodeInfo.GetUnicodeCategory(c) <> UnicodeCategory.NonSpacingMark).ToArray())
    End Function

    Private Function MatchesRelop(value As Object) As Boolean
        Dim order As Integer
        If TypeOf value Is String And TypeOf lpProp Is String Then
            order = String.Compare(CStr(value), CStr(lpProp), StringComparison.OrdinalIgnoreCase)
        ElseIf TypeOf value Is Date And TypeOf lpProp Is Date Then
            order = Date.Compare(CDate(value), CDate(lpProp))
        ElseIf IsNumeric(value) And IsNumeric(lpProp) And Not TypeOf value Is String And Not TypeOf lpProp Is String Then
            order = CDec(value).CompareTo(CDec(lpProp))
        Else
            Return False
        End If
        Select Case relop
            Case PropsRelop.RELOP_LT : Return order < 0
            Case PropsRelop.RELOP_LE : Return order <= 0
            Case PropsRelop.RELOP_GT : Return order > 0
            Case PropsRelop.RELOP_GE : Return order >= 0
            Case PropsRelop.RELOP_EQ : Return order = 0
            ' Every other relop, RELOP_RE included, is read as not-equal here, while MAPI treats
            ' RELOP_RE as a regular-expression match.
            Case Else : Return order <> 0
        End Select
    End Function
End Class
