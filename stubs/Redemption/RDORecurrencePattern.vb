' Stand-in for the Redemption library: the recurrence pattern kept with an appointment or a task.

Public Class RDORecurrencePattern
    Public Property RecurrenceType As rdoRecurrenceType
    Public Property DayOfMonth As Integer
    Public Property DayOfWeekMask As Integer
    Public Property Description As String = ""
    Public Property Duration As Integer
    Public Property EndTime As Date
    ''' <summary>
    ''' A plain list of dates here, while Redemption gives an RDOExceptions collection.
    ''' </summary>
    Public Property Exceptions As New List(Of Date)
    Public Property Instance As Integer
    Public Property Interval As Integer
    Public Property MonthOfYear As Integer
    Public Property NoEndDate As Boolean
    Public Property Occurrences As Integer
    Public Property PatternEndDate As Date
    Public Property PatternStartDate As Date
    Public Property Regenerate As Boolean
    Public Property StartTime As Date

    Friend Function Clone() As RDORecurrencePattern
        Dim copy As RDORecurrencePattern = CType(MemberwiseClone(), RDORecurrencePattern)
        copy.Exceptions = New List(Of Date)(Exceptions)
        Return copy
    End Function
End Class
