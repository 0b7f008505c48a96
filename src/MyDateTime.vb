Namespace Global.POSMySQL.GlobalFunctions

    Public Class MyDateTime

        ''' <summary>
        ''' The invariant culture keeps digits, separators and the calendar the same whatever the
        ''' machine's culture.
        ''' </summary>
        Private nfi As System.Globalization.DateTimeFormatInfo = System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat

        'SQL date literal, as SearchMember builds it: { d 'yyyy-MM-dd' }
        Public Function FormatDate(ByVal DayValue As Integer, ByVal MonthValue As Integer, ByVal YearValue As Integer) As String
            Dim TmpDate As DateTime
            Try
                ' Impossible dates such as day 31 of month 2 throw, and the caller gets
                ' "InvalidDate" instead of a literal, so it must check; (20, 5, 1990) gives "{ d
                ' '1990-05-20' }".
                TmpDate = New DateTime(YearValue, MonthValue, DayValue)
            Catch ex As ArgumentOutOfRangeException
                Return "InvalidDate"
            End Try
            Return "{ d '" & TmpDate.ToString("yyyy-MM-dd", nfi) & "' }"
        End Function

        Public Function CurrentDate() As String
            Dim Today As Date = Date.Today
            Return FormatDate(Today.Day, Today.Month, Today.Year)
        End Function

        ''' <summary>
        ''' "DateOnly" gives yyyy-MM-dd; any other FormatType adds the 24-hour time.
        ''' </summary>
        Public Function FormatDateTime(ByVal DateValue As DateTime, ByVal FormatType As String) As String
            If FormatType = "DateOnly" Then
                Return DateValue.ToString("yyyy-MM-dd", nfi)
            End If
            Return DateValue.ToString("yyyy-MM-dd HH:mm:ss", nfi)
        End Function

    End Class

End Namespace
