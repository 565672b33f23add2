' Fills the registration screen's grids and drop-down lists from in-memory data tables, and looks
' up registration rows by reg_id. refreshRoomTable paints each active registration that has a room
' into the room grid. It matches the column by room id and the row by its "HH:mm" header text, and
' takes the colour from the CMP's position in dbCMP.DataView. refreshCMPSchedule greys each staff
' column's rest periods in grdTimeTable and, outside timetable mode, lets removeRestCMP drop a
' column whose rest covers its whole duty day. Every method catches exceptions and either logs
' them through EL.errLog or returns a fallback, so a failure can leave a grid partly updated.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Windows.Forms

Imports DLL_Connection
Imports DLL_CMA
Imports DLL_ImportExport
Imports DLL_Error_Log
Imports System.Collections

Partial Public Class clsRegistrtaion


    ''' <summary>
    ''' calculate start/end index of each sectionm and add start/end time to rows and columns
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub refreshRoomTable()
        Dim sStartTime As String = ""
        Dim sEndTime As String = ""
        ' These indexes are reset for each registration. iRowStartIndex actually holds the CMP's
        ' position in dbCMP.DataView, which is used as the colour index, and iRowEndIndex walks
        ' the grid rows being painted.
        Dim iRowStartIndex As Integer = -1
        Dim iCol As Integer = -1
        Dim iRowEndIndex As Integer = -1
        ' The scroll position is saved before clearing so it can be restored after painting, and
        ' the view does not jump on every refresh.
        Dim iScrollBar As Integer = 0
        Dim iRow As Integer = 0
        Try
            If grdRoom Is Nothing Then Exit Sub

            With grdRoom
                If .FirstDisplayedScrollingRowIndex >= 0 Then iScrollBar = .FirstDisplayedScrollingRowIndex
                For Each rw As DataGridViewRow In .Rows
                    For Each cell As DataGridViewCell In rw.Cells
                        ' Only cells that hold a value are reset. Painting always sets Value
                        ' together with the colour and ErrorText, so this reaches every cell
                        ' painted by an earlier refresh.
                        If Not cell.Value Is Nothing Then
                            cell.Value = Nothing
                            cell.ErrorText = ""
                            cell.Style.BackColor = Color.White
                        End If
                    Next
                Next
            End With

            ' The grid is cleared before this check, so missing registration data leaves an empty
            ' grid rather than stale entries.
            If dbReg Is Nothing OrElse dbReg.DataTable Is Nothing Then Exit Sub

            For Each dr As DataRow In dbReg.DataTable.Rows
                ' A row is painted only if its room_id is neither blank nor "0", regStatus_id is
                ' not 10 and reg_status is 1. The value 0 is the blank room that refreshRoom
                ' inserts at the top of the room list.
                If dr("room_id").ToString.Trim <> "" And dr("room_id").ToString.Trim <> "0" And dr("regStatus_id") <> 10 And dr("reg_status") = 1 Then
                    iRowStartIndex = -1
                    iCol = -1
                    iRowEndIndex = -1

                    ' The times are formatted as "HH:mm" so they can be compared as text with the
                    ' row headers, e.g. a stored 2:30 PM becomes "14:30".
                    sStartTime = CDate(dr("reg_start_time").ToString.Trim).ToString("HH:mm")
                    sEndTime = CDate(dr("reg_end_time").ToString.Trim).ToString("HH:mm")

                    ' The CMP's position in dbCMP.DataView is the index into arrCMPColor, so that
                    ' array must follow the view's current order.
                    For iRow = 0 To dbCMP.DataView.Count - 1
                        If dbCMP.DataView(iRow)("staff_cmp_code") = dr("reg_cmp_code") Then
                            iRowStartIndex = iRow
                            Exit For
                        End If
                    Next

                    For iRow = 0 To grdRoom.ColumnCount - 1
                        If grdRoom.Columns(iRow).DataPropertyName = dr("room_id") Then
                            iCol = iRow
                            Exit For
                        End If
                    Next

                    ' The first row whose header equals the start time is where painting begins;
                    ' if no header matches, the registration is not shown.
                    For iRow = 0 To grdRoom.RowCount - 1
                        If grdRoom.Rows(iRow).HeaderCell.Value = sStartTime Then
                            iRowEndIndex = iRow
                            Exit For
                        End If
                    Next

                    With grdRoom
                        If iRowStartIndex <> -1 And iCol <> -1 And iRowEndIndex <> -1 Then
                            If iCol <= .ColumnCount - 1 And iRowEndIndex <= .RowCount - 1 Then
                                ' Because the test sits at the bottom of the loop, the start row
                                ' is always painted and the row whose header equals the end time
                                ' is not. Example: start 10:00, end 10:30, rows 10:00/10:15/10:30
                                ' paints 10:00 and 10:15. If the end time never appears, painting
                                ' stops at the last row.
                                Do
                                    .Item(iCol, iRowEndIndex).Style.BackColor = arrCMPColor(iRowStartIndex)

                                    ' English puts the English name first only for "en"; every
                                    ' other language shows the Chinese name first. In both cases
                                    ' the other name is used when the preferred one is blank.
                                    Select Case msLang
                                        Case "tc"
                                            .Item(iCol, iRowEndIndex).Value = IIf(dr("pat_chi_name").ToString.Trim <> "", dr("pat_chi_name"), dr("pat_eng_name"))
                                        Case "sc"
                                            .Item(iCol, iRowEndIndex).Value = IIf(dr("pat_chi_name").ToString.Trim <> "", dr("pat_chi_name"), dr("pat_eng_name"))
                                        Case "en"
                                            .Item(iCol, iRowEndIndex).Value = IIf(dr("pat_eng_name").ToString.Trim <> "", dr("pat_eng_name"), dr("pat_chi_name"))
                                        Case Else
                                            .Item(iCol, iRowEndIndex).Value = IIf(dr("pat_chi_name").ToString.Trim <> "", dr("pat_chi_name"), dr("pat_eng_name"))
                                    End Select
                                    ' The reg_id is kept on the painted cell, so each painted slot
                                    ' carries its registration.
                                    .Item(iCol, iRowEndIndex).ErrorText = dr("reg_id")

                                    If iRowEndIndex + 1 >= .Rows.Count Then Exit Do
                                    iRowEndIndex += 1

                                Loop Until .Rows(iRowEndIndex).HeaderCell.Value = sEndTime
                                ' The saved scroll position is restored after each registration
                                ' that gets painted.
                                .FirstDisplayedScrollingRowIndex = iScrollBar
                            End If
                        End If
                    End With

                End If
            Next
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    'Track and get specific time cmp is on duty
    ''' <summary>
    ''' write registrated CMPs in CMP grid
    ''' </summary>
    ''' <param name="pdt"></param>
    ''' <remarks></remarks>
    Public Sub refreshCMPSchedule(ByVal pdt As DateTime, ByVal psLocationID As String)
        Dim sDay As String = ""
        Dim sRest() As String = Nothing
        Dim sStart As String = ""
        Dim sEnd As String = ""
        Dim bRest As Boolean = False
        ' The mode is read once per refresh. Only when it is False can removeRestCMP delete a
        ' CMP's column.
        Dim bTimetableMode As Boolean = GetTTBMode()

        Try
            With dbCMPSche.DataView
                ' The column is searched by staff_id name for every CMP. Because of this, a column
                ' removed for an earlier CMP cannot shift the index used for a later one.
                For iRow As Integer = 0 To dbCMP.DataView.Count - 1
                    Dim iCol As Integer = -1
                    For i As Integer = 0 To grdTimeTable.ColumnCount - 1
                        If dbCMP.DataView.Item(iRow)("staff_id").ToString.Trim.Equals(grdTimeTable.Columns.Item(i).Name) Then
                            iCol = i
                            Exit For
                        End If
                    Next

                    If iCol = -1 Then Continue For

                    ' The filter keeps this staff member's schedules at the location whose
                    ' start/end range contains the date, in yyyy/MM/dd form, or that are flagged
                    ' cmpSchedule_all = '1'. psLocationID is inserted without quotes, so it must
                    ' be numeric text.
                    .RowFilter = "staff_id = '" & dbCMP.DataView.Item(iRow)("staff_id").ToString.Trim & "' AND cmpSchedule_location_id = " & psLocationID & " AND (('" & pdt.ToString("yyyy/MM/dd") & "' >= cmpSchedule_start_time  AND '" & pdt.ToString("yyyy/MM/dd") & "' <= cmpSchedule_end_time) OR cmpSchedule_all = '1') "

                    If .Count > 0 Then
                        ' The weekday picks which day column of the schedule holds that day's rest
                        ' text.
                        Select Case pdt.DayOfWeek
                            Case DayOfWeek.Sunday
                                sDay = "cmpSchedule_sun"
                            Case DayOfWeek.Monday
                                sDay = "cmpSchedule_mon"
                            Case DayOfWeek.Tuesday
                                sDay = "cmpSchedule_tue"
                            Case DayOfWeek.Wednesday
                                sDay = "cmpSchedule_wed"
                            Case DayOfWeek.Thursday
                                sDay = "cmpSchedule_thu"
                            Case DayOfWeek.Friday
                                sDay = "cmpSchedule_fri"
                            Case DayOfWeek.Saturday
                                sDay = "cmpSchedule_sat"
                        End Select

                        'Add rest time
                        If .Item(.Count - 1)(sDay).ToString.Trim <> "" Then
                            ' When several schedules match, only the last filtered row is used.
                            ' Its text is split into "HH:mm-HH:mm" pairs on ";", e.g.
                            ' "12:00-13:00;18:00-19:00" gives two pairs.
                            sRest = Split(.Item(.Count - 1)(sDay).ToString.Trim, ";")
                            ' When the column has been removed there is nothing left to grey, so
                            ' this CMP is skipped.
                            If bTimetableMode = False Then If removeRestCMP(pdt, sRest, iCol) = True Then Continue For
                            For i As Integer = 0 To sRest.Length - 1
                                sStart = Split(sRest(i), "-")(0)
                                sEnd = Split(sRest(i), "-")(1)
                                ' bRest acts as a switch. It turns on at the header equal to the
                                ' pair's start and off at the header equal to its end, so the end
                                ' row itself stays uncoloured. Example: "12:00-13:00" with
                                ' 15-minute rows greys 12:00, 12:15, 12:30 and 12:45. If the end
                                ' header is missing, greying runs to the bottom.
                                For j As Integer = 0 To grdTimeTable.RowCount - 1
                                    If bRest = False AndAlso grdTimeTable.Rows(j).HeaderCell.Value = sStart Then
                                        bRest = True
                                        grdTimeTable.Item(iCol, j).Style.BackColor = Color.Gray
                                        grdTimeTable.Item(iCol, j).ErrorText = "CMPREST"
                                    ElseIf bRest = True AndAlso grdTimeTable.Rows(j).HeaderCell.Value <> sEnd Then
                                        grdTimeTable.Item(iCol, j).Style.BackColor = Color.Gray
                                        grdTimeTable.Item(iCol, j).ErrorText = "CMPREST"
                                    ElseIf grdTimeTable.Rows(j).HeaderCell.Value = sEnd Then
                                        bRest = False
                                    End If
                                Next
                                ' The switch is reset so an unmatched end time in one pair cannot
                                ' carry into the next pair.
                                bRest = False
                            Next
                            Array.Clear(sRest, 0, sRest.Length)
                        End If
                    End If
                Next
            End With

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True after removing the column when the rest periods cover the day's duty sessions,
    ''' using the first row of dvSchedule for that date. It returns False otherwise, and the caller
    ''' then paints the rest periods normally.
    ''' </summary>
    Public Function removeRestCMP(ByVal pdt As DateTime, ByVal sRest() As String, ByVal columnIndex As Integer) As Boolean
        Dim bAM As Boolean = False
        Dim bPM As Boolean = False
        Dim bNight As Boolean = False
        Try
            Dim dtSchedule As DataTable = dvSchedule(pdt, "").Table
            Dim AM As Boolean = Convert.ToBoolean(dtSchedule.Rows(0)("schedule_am_duty"))
            Dim PM As Boolean = Convert.ToBoolean(dtSchedule.Rows(0)("schedule_pm_duty"))
            Dim Night As Boolean = Convert.ToBoolean(dtSchedule.Rows(0)("schedule_night_duty"))
            ' Removal is considered only when the first pair starts at the grid's first row header
            ' and the last pair ends at its last row header.
            If Split(sRest(0), "-")(0) = grdTimeTable.Rows(0).HeaderCell.Value And Split(sRest(sRest.Length - 1), "-")(1) = grdTimeTable.Rows(grdTimeTable.Rows.Count - 1).HeaderCell.Value Then
                With dtSchedule.Rows(0)
                    ' Each duty session is matched against the rest pair in the same position: AM
                    ' with the first pair, PM with the second, night with the third. A session
                    ' counts as covered only when its start and end times equal that pair exactly.
                    If AM AndAlso sRest.Length > 0 AndAlso CDate(.Item("schedule_am_start_time")).ToString("HH:mm") = Split(sRest(0), "-")(0) AndAlso CDate(.Item("schedule_am_end_time")).ToString("HH:mm") = Split(sRest(0), "-")(1) Then bAM = True
                    If PM AndAlso sRest.Length > 1 AndAlso CDate(.Item("schedule_pm_start_time")).ToString("HH:mm") = Split(sRest(1), "-")(0) AndAlso CDate(.Item("schedule_pm_end_time")).ToString("HH:mm") = Split(sRest(1), "-")(1) Then bPM = True
                    If Night AndAlso sRest.Length > 2 AndAlso CDate(.Item("schedule_night_start_time")).ToString("HH:mm") = Split(sRest(2), "-")(0) AndAlso CDate(.Item("schedule_night_end_time")).ToString("HH:mm") = Split(sRest(2), "-")(1) Then bNight = True

                    ' When the covered flags equal the duty flags, every session on duty is fully
                    ' rested and the column goes.
                    If bAM = AM AndAlso bPM = PM AndAlso bNight = Night Then
                        grdTimeTable.Columns.RemoveAt(columnIndex)
                        Return True
                    Else
                        ' Otherwise the last pair must start at the AM start time and end at the
                        ' end of the night, PM or AM session, tried in that order, and that
                        ' session must be on duty. Example: AM 09:00-13:00, PM 14:00-18:00, rest
                        ' "09:00-18:00" matches the PM end, so the column is removed.
                        Select Case sRest.Length
                            Case 1
                                If CDate(.Item("schedule_am_start_time")).ToString("HH:mm") = Split(sRest(0), "-")(0) Then
                                    If Night AndAlso CDate(.Item("schedule_night_end_time")).ToString("HH:mm") = Split(sRest(0), "-")(1) Then
                                        grdTimeTable.Columns.RemoveAt(columnIndex)
                                        Return True
                                    ElseIf PM AndAlso CDate(.Item("schedule_pm_end_time")).ToString("HH:mm") = Split(sRest(0), "-")(1) Then
                                        grdTimeTable.Columns.RemoveAt(columnIndex)
                                        Return True
                                    ElseIf AM AndAlso CDate(.Item("schedule_am_end_time")).ToString("HH:mm") = Split(sRest(0), "-")(1) Then
                                        grdTimeTable.Columns.RemoveAt(columnIndex)
                                        Return True
                                    End If
                                End If
                            Case 2
                                If CDate(.Item("schedule_am_start_time")).ToString("HH:mm") = Split(sRest(1), "-")(0) Then
                                    If Night AndAlso CDate(.Item("schedule_night_end_time")).ToString("HH:mm") = Split(sRest(1), "-")(1) Then
                                        grdTimeTable.Columns.RemoveAt(columnIndex)
                                        Return True
                                    ElseIf PM AndAlso CDate(.Item("schedule_pm_end_time")).ToString("HH:mm") = Split(sRest(1), "-")(1) Then
                                        grdTimeTable.Columns.RemoveAt(columnIndex)
                                        Return True
                                    ElseIf AM AndAlso CDate(.Item("schedule_am_end_time")).ToString("HH:mm") = Split(sRest(1), "-")(1) Then
                                        grdTimeTable.Columns.RemoveAt(columnIndex)
                                        Return True
                                    End If
                                End If
                            Case 3
                                If CDate(.Item("schedule_am_start_time")).ToString("HH:mm") = Split(sRest(2), "-")(0) Then
                                    If Night AndAlso CDate(.Item("schedule_night_end_time")).ToString("HH:mm") = Split(sRest(2), "-")(1) Then
                                        grdTimeTable.Columns.RemoveAt(columnIndex)
                                        Return True
                                    ElseIf PM AndAlso CDate(.Item("schedule_pm_end_time")).ToString("HH:mm") = Split(sRest(2), "-")(1) Then
                                        grdTimeTable.Columns.RemoveAt(columnIndex)
                                        Return True
                                    ElseIf AM AndAlso CDate(.Item("schedule_am_end_time")).ToString("HH:mm") = Split(sRest(2), "-")(1) Then
                                        grdTimeTable.Columns.RemoveAt(columnIndex)
                                        Return True
                                    End If
                                End If
                        End Select
                    End If
                End With
            End If
            Return False
        Catch ex As Exception
            ' Any exception, such as no schedule row or a pair without "-", returns False, so the
            ' caller keeps the column.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Index 0 is a localized "All" entry and is selected first. Staff names follow in
    ''' dbCMP.DataView order, so list index i+1 matches view row i. The name column is "staff_name_"
    ''' plus msLang, so msLang must name an existing column suffix.
    ''' </summary>
    Public Sub refreshCMP(ByVal pcmbCMP As ComboBox)
        Dim iRow As Integer = 0
        Try
            pcmbCMP.Items.Clear()
            Select Case msLang
                Case "tc"
                    pcmbCMP.Items.Add("全部")
                Case "sc"
                    pcmbCMP.Items.Add("全部")
                Case "en"
                    pcmbCMP.Items.Add("All")
                Case Else
                    pcmbCMP.Items.Add("全部")
            End Select
            pcmbCMP.SelectedIndex = 0
            For iRow = 0 To dbCMP.DataView.Count - 1
                pcmbCMP.Items.Add(dbCMP.DataView.Item(iRow)("staff_name_" & msLang))
            Next
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' The DataSource is detached before the table changes and reattached after the display and
    ''' value members are set. Each call inserts another row with room_id 0 and an empty name at the
    ''' top of dbRoom.DataTable.
    ''' </summary>
    Public Sub refreshRoom(ByVal pcmb As ComboBox)
        Dim drNew As DataRow

        Try
            pcmb.DataSource = Nothing

            With dbRoom.DataTable
                drNew = .NewRow
                drNew("room_id") = 0
                drNew("room_name") = ""

                .Rows.InsertAt(drNew, 0)
            End With

            pcmb.DisplayMember = "room_name"
            pcmb.ValueMember = "room_id"
            pcmb.DataSource = dbRoom.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Refresh CMP departure time table (Medication)
    ''' </summary>
    ''' <param name="pcmbFrom"></param>
    ''' <param name="pcmbTo"></param>
    ''' <remarks></remarks>
    Public Sub refreshSchedule(ByVal pcmbFrom As ComboBox, ByVal pcmbTo As ComboBox)
        ' The From list holds every slot except the last and the To list every slot except the
        ' first, so both lists have the same length. Example: slots 09:00, 09:30, 10:00 give From
        ' 09:00/09:30 and To 09:30/10:00.
        Dim i As Integer = 0
        Try
            'First ComboBox
            pcmbFrom.Items.Clear()
            For i = 0 To dtSche.Rows.Count - 2
                pcmbFrom.Items.Add(dtSche.Rows(i)("sche_time_slot"))
            Next
            ' With a single slot both lists stay empty and nothing is selected.
            If dtSche.Rows.Count > 1 Then pcmbFrom.SelectedIndex = 0

            'Second ComboBox
            pcmbTo.Items.Clear()
            For i = 1 To dtSche.Rows.Count - 1
                pcmbTo.Items.Add(dtSche.Rows(i)("sche_time_slot"))
            Next
            If dtSche.Rows.Count > 1 Then pcmbTo.SelectedIndex = 0
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' get patient information by registration id
    ''' </summary>
    ''' <param name="psRegID">registration id</param>
    ''' <remarks></remarks>
    Public Function refreshPatInfo(ByVal psRegID As String) As DataRow
        ' The reg_id is matched as quoted text. When nothing matches, a new row with the table's
        ' columns is returned without being added to the table. Only an exception returns Nothing.
        Dim drDetail As DataRow() = Nothing
        Try

            drDetail = dbReg.DataTable.Select("reg_id = '" & psRegID & "'")
            If drDetail.Length > 0 Then
                Return drDetail(0)
            Else
                Return dbReg.DataTable.NewRow
            End If

        Catch ex As Exception
            EL.errLog(ex, "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Select specific record from database
    ''' </summary>
    ''' <param name="psRegID">Registration ID</param>
    ''' <remarks></remarks>
    Public Sub setEditPatient(ByVal psRegID As String)
        ' The first matching row becomes drEditPat. When nothing matches, a localized not-found
        ' message appears and drEditPat keeps its previous value.
        Dim dr As DataRow() = Nothing

        Try
            dr = dbReg.DataTable.Select("reg_id = '" & psRegID & "'")
            If dr.Length > 0 Then
                drEditPat = dr(0)
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("找不到病人資料", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("找不到病人资料", MsgBoxStyle.Critical, "错误")
                    Case "en"
                        MsgBox("Patient information cannot be found", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("找不到病人資料", MsgBoxStyle.Critical, "錯誤")
                End Select
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Exit Sub
        End Try


    End Sub

End Class
