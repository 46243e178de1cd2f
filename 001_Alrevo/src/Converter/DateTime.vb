Namespace Alrevo.Converter
Public Class DateTimeCalc

    Public Shared Function Combine(Divedate As System.DateTime, Entrytime As System.DateTime) As System.DateTime
        ' Takes the calendar day from Divedate and the time of day, in whole seconds, from
        ' Entrytime. Milliseconds are dropped and Kind is Unspecified.
        Return New System.DateTime(Divedate.Year, Divedate.Month, Divedate.Day, Entrytime.Hour, Entrytime.Minute, Entrytime.Second)
    End Function

    ''' <summary>
    ''' Get a Exit-Time based on a given Entrytime 
    ''' </summary>
    ''' <param name="Divedate">The Date of the Dive</param>
    ''' <param name="Entrytime">The Time stamp over the divedate at the entry time</param>
    ''' <param name="Divetime">The Divetime in Minutes</param>
    ''' <returns>Return the Datetime of end of the Dive</returns>
    Public Shared Function GetExitTime(Divedate As System.DateTime, Entrytime As System.DateTime, Divetime As Double) As System.DateTime
        Return GetExitTime(Combine(Divedate, Entrytime), Divetime)
    End Function

    Public Shared Function GetExitTime(Divedate As System.DateTime, Entrytime As System.DateTime, Divetime As System.TimeSpan) As System.DateTime
        ' TotalMinutes carries seconds as fractions, so 90 seconds pass on as 1.5.
        Return GetExitTime(Combine(Divedate, Entrytime), Divetime.TotalMinutes)
    End Function

    ''' <summary>
    ''' Fractional minutes are kept, so 45.5 adds 45 min 30 s. An entry at 23:30 with 45 minutes
    ''' exits at 00:15 the next day.
    ''' </summary>
    Public Shared Function GetExitTime(EntryDateTime As System.DateTime, Divetime As Double) As System.DateTime
        Return EntryDateTime.AddMinutes(Divetime)
    End Function

    Public Shared Function GetExitTime(EntryDateTime As System.DateTime, Divetime As System.TimeSpan) As System.DateTime
        Return GetExitTime(EntryDateTime, Divetime.TotalMinutes)
    End Function

End Class
End Namespace
