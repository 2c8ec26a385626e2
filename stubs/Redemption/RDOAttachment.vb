' Stand-in for the Redemption library: an item's attachments, which travel with the item.

Public Class RDOAttachment
    Public Property FileName As String
    Public Property Position As Integer

    Friend Function Clone() As RDOAttachment
        Return CType(MemberwiseClone(), RDOAttachment)
    End Function
End Class

Public Class RDOAttachments
    Implements IEnumerable

    Private ReadOnly _list As List(Of RDOAttachment)

    Friend Sub New(list As List(Of RDOAttachment))
        _list = list
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _list.Count
        End Get
    End Property

    Public Function Item(Index As Integer) As RDOAttachment
        Return _list(Index - 1)
    End Function

    ''' <summary>Source is an RDOAttachment to copy or the path of a file.</summary>
    Public Function Add(Source As Object) As RDOAttachment
        Dim attachment As RDOAttachment
        If TypeOf Source Is RDOAttachment Then
            attachment = CType(Source, RDOAttachment).Clone()
        Else
            ' Only the file name is kept; the file is never read, unlike Redemption, which loads
            ' its contents.
            attachment = New RDOAttachment With {.FileName = IO.Path.GetFileName(CStr(Source))}
        End If
        _list.Add(attachment)
        Return attachment
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _list.ToList().GetEnumerator()
    End Function
End Class
