''' <summary>
''' Part of the SQL Server stand-in: turns the T-SQL that this project sends into SQLite, and gives
''' SQLite the T-SQL date functions that the copy job's query uses. Dates are held as text.
''' </summary>
Public Module TSql
    ''' <summary>
    ''' SELECT TOP n becomes a LIMIT, and the bare date part of DATEADD and DATEDIFF a string.
    ''' </summary>
    Public Function ToSqlite(sql As String) As String
        Dim top = RegularExpressions.Regex.Match(sql, "^\s*select\s+top\s+(\d+)\s", RegularExpressions.RegexOptions.IgnoreCase)
        If top.Success Then sql = "SELECT " & sql.Substring(top.Length) & " LIMIT " & top.Groups(1).Value
        Return RegularExpressions.Regex.Replace(sql, "\b(dateadd|datediff)\s*\(\s*(\w+)\s*,", "$1('$2',", RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    Friend Function ToDate(value As Object) As DateTime
        If TypeOf value Is DateTime Then Return CDate(value)
        Return DateTime.Parse(CStr(value), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Length of the date part in ticks; a week is seven days.
    ''' </summary>
    Friend Function PartTicks(part As Object) As Long
        Select Case CStr(part).ToLowerInvariant()
            Case "minute" : Return TimeSpan.TicksPerMinute
            Case "hour" : Return TimeSpan.TicksPerHour
            Case "day" : Return TimeSpan.TicksPerDay
            Case "week" : Return 7 * TimeSpan.TicksPerDay
        End Select
        Throw New NotSupportedException("date part " & CStr(part))
    End Function

    ''' <summary>
    ''' Number of the date part that holds the date, counted from 0001-01-01 (a Monday); weeks
    ''' begin on Sunday as in SQL Server.
    ''' </summary>
    Friend Function PartNumber(part As Object, d As DateTime) As Long
        If PartTicks(part) = 7 * TimeSpan.TicksPerDay Then Return (d.Ticks \ TimeSpan.TicksPerDay + 1) \ 7
        Return d.Ticks \ PartTicks(part)
    End Function
End Module

<SqliteFunction(Name:="GETDATE", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class GetDateFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        Return DateText(DateTime.Now)
    End Function
End Class

<SqliteFunction(Name:="GETUTCDATE", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class GetUtcDateFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        Return DateText(DateTime.UtcNow)
    End Function
End Class

''' <summary>
''' DATEADD(part, number, date)
''' </summary>
<SqliteFunction(Name:="DATEADD", Arguments:=3, FuncType:=FunctionType.Scalar)>
Public Class DateAddFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If IsDBNull(args(2)) Then Return DBNull.Value
        Return DateText(ToDate(args(2)).AddTicks(Convert.ToInt64(args(1)) * PartTicks(args(0))))
    End Function
End Class

''' <summary>
''' DATEDIFF(part, start, end): the part's boundaries crossed from start to end.
''' </summary>
<SqliteFunction(Name:="DATEDIFF", Arguments:=3, FuncType:=FunctionType.Scalar)>
Public Class DateDiffFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If IsDBNull(args(1)) OrElse IsDBNull(args(2)) Then Return DBNull.Value
        Return PartNumber(args(0), ToDate(args(2))) - PartNumber(args(0), ToDate(args(1)))
    End Function
End Class
