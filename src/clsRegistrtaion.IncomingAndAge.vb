Option Strict Off
Imports DLL_Error_Log

Partial Public Class clsRegistrtaion
    ''' <summary>
    ''' Function to fetch the details of the registration for the next appointment.
    ''' </summary>
    ''' <param name="psPatId"></param>
    ''' <param name="psDate"></param>
    ''' <returns>System.Data.DataTable</returns>
    Public Function fetchIncomingReg(ByVal psPatId As String, ByVal psDate As String) As System.Data.DataTable
        Try
            Dim dbConn As New DLL_Connection.clsDB(clsSQL.fetchIncomingReg(psPatId, psDate))
            Return dbConn.DataTable
        Catch ex As Exception
            EL.errLog(ex, "")
            ' The error is logged and Nothing is returned, so callers must check for Nothing.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Gets the practitioner's schedule rows at the location that cover the date
    ''' </summary>
    ''' <param name="psStaffId"></param>
    ''' <param name="psLocationId"></param>
    ''' <param name="psDate"></param>
    Public Function fetchSpecificCmpSchedule(ByVal psStaffId As String, ByVal psLocationId As String, ByVal psDate As String) As DataTable
        Try
            Dim dbConn As New DLL_Connection.clsDB(clsSQL.fetchSpecificCmpSchedule(psStaffId, psLocationId, psDate))
            Return dbConn.DataTable
        Catch ex As Exception
            ' The error is logged and Nothing is returned, so callers must check for Nothing.
            EL.errLog(ex, "")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Function to calculate the age.
    ''' </summary>
    ''' <param name="pdtDate"></param>
    ''' <returns>integer array: age in years, status (0 ok, 1 too old, 2 future date, -1 error)</returns>
    Public Function countAge(ByVal pdtDate As DateTime) As Integer()
        Dim iAge As Integer()
        iAge = New Integer(2) {}
        Try
            ' A birth year more than 150 calendar years back returns status 1 with age 0.
            If pdtDate.Year >= Now.Year - 150 Then
                If pdtDate.Month > Now.Month Then
                    ' DateDiff with a year interval counts only calendar year changes, so one is
                    ' taken off when this year's birthday is still ahead. Someone born in a later
                    ' month than the current one gets the year difference minus one.
                    iAge(0) = DateDiff(DateInterval.Year, pdtDate, Now) - 1
                ElseIf pdtDate.Month = Now.Month And pdtDate.Day > Now.Day Then
                    iAge(0) = DateDiff(DateInterval.Year, pdtDate, Now) - 1
                Else
                    iAge(0) = DateDiff(DateInterval.Year, pdtDate, Now)
                End If
                ' A negative age means the birth date is in the future: status 2 is returned with
                ' that negative age left in place.
                If iAge(0) < 0 Then
                    iAge(1) = 2
                    Return iAge
                End If
            Else
                iAge(1) = 1
                Return iAge
            End If
            Return iAge
        Catch ex As System.Exception
            ' On any exception the age is 0 and the status is -1.
            EL.errLog(ex, "")
            iAge(0) = 0
            iAge(1) = -1
            Return iAge
        End Try
    End Function
End Class
