Partial Public Class clsRegistrtaion

#Region "Schedule"
    ''' <summary>
    ''' Rebuilds dtSche as the day's time slots: sche_id (the row's number) and sche_time_slot
    ''' ("HH:mm"), one row every piPeriod minutes from pdtStart to pdtEnd inclusive.
    ''' </summary>
    Private Sub generateSchedule(ByVal pdtStart As Date, ByVal pdtEnd As Date, ByVal piPeriod As Integer)
        fillTimeSlot(dtSche, pdtStart, pdtEnd, piPeriod)
    End Sub

    ''' <summary>The same time slots for dtRoom, the print table by room.</summary>
    Private Sub generateRoomSchedule(ByVal pdtStart As Date, ByVal pdtEnd As Date, ByVal piPeriod As Integer)
        fillTimeSlot(dtRoom, pdtStart, pdtEnd, piPeriod)
    End Sub

    ''' <summary>The same time slots for dtRoom_CMP, the print table by practitioner with room.</summary>
    Private Sub generateRoom_CMPSchedule(ByVal pdtStart As Date, ByVal pdtEnd As Date, ByVal piPeriod As Integer)
        fillTimeSlot(dtRoom_CMP, pdtStart, pdtEnd, piPeriod)
    End Sub

    Private Sub fillTimeSlot(ByVal pdt As DataTable, ByVal pdtStart As Date, ByVal pdtEnd As Date, ByVal piPeriod As Integer)
        Dim tsSlot As TimeSpan = pdtStart.TimeOfDay

        pdt.Reset()
        pdt.Columns.Add("sche_id", GetType(Integer))
        pdt.Columns.Add("sche_time_slot")
        Do While tsSlot <= pdtEnd.TimeOfDay
            pdt.Rows.Add(pdt.Rows.Count, Date.MinValue.Add(tsSlot).ToString("HH:mm"))
            tsSlot = tsSlot.Add(TimeSpan.FromMinutes(piPeriod))
        Loop
    End Sub

    ''' <summary>
    ''' Keeps in pdb's practitioner list only those that a schedule of dbCMPSche places at
    ''' psLocationID on pdtReg (cmpSchedule_all = '1' covers every date). With no schedules loaded
    ''' (outside room mode) there is nothing to narrow by and the list stays whole.
    ''' </summary>
    Private Sub setCMPSchedule(ByVal psLocationID As String, ByVal pdb As DLL_Connection.clsDB, ByVal pdtReg As Date)
        Dim arrStaff As New ArrayList

        If dbCMPSche Is Nothing Then Exit Sub

        For Each dr As DataRow In dbCMPSche.DataTable.Select("cmpSchedule_location_id = " & psLocationID & " AND (('" & pdtReg.ToString("yyyy/MM/dd") & "' >= cmpSchedule_start_time AND '" & pdtReg.ToString("yyyy/MM/dd") & "' <= cmpSchedule_end_time) OR cmpSchedule_all = '1')")
            arrStaff.Add(dr("staff_id").ToString.Trim)
        Next
        For Each dr As DataRow In pdb.DataTable.Select()
            If Not arrStaff.Contains(dr("staff_id").ToString.Trim) Then dr.Delete()
        Next
        pdb.DataTable.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Marks the time slots that no duty shift of pdrSche covers (a shift covers its start up to
    ''' its end) as rest on both grids: row ErrorText "REST", in grey.
    ''' </summary>
    Private Sub setRestTimeTable(ByVal pdrSche As DataRow)
        Dim bDuty As Boolean

        For Each grd As DataGridView In New DataGridView() {grdTimeTable, grdRoom}
            For Each rw As DataGridViewRow In grd.Rows
                bDuty = False
                For Each sShift As String In New String() {"am", "pm", "night"}
                    If pdrSche("schedule_" & sShift & "_duty").ToString.Trim = "1" AndAlso
                        rw.HeaderCell.Value >= CDate(pdrSche("schedule_" & sShift & "_start_time")).ToString("HH:mm") AndAlso
                        rw.HeaderCell.Value < CDate(pdrSche("schedule_" & sShift & "_end_time")).ToString("HH:mm") Then
                        bDuty = True
                    End If
                Next
                If Not bDuty Then
                    rw.ErrorText = "REST"
                    rw.DefaultCellStyle.BackColor = Color.Gray
                End If
            Next
        Next
    End Sub
#End Region

#Region "TimeTable"
    ''' <summary>
    ''' Paints one registration into its practitioner's column (DataPropertyName = staff_id), in
    ''' each slot from the one holding its start time up to the one before its end time (at least
    ''' the first): the patient's name, the reg_id in the cell's ErrorText and the colour of its
    ''' status. Where a slot's cell is taken, the booking goes into the first free row headed " "
    ''' under that slot, or into a new one.
    ''' </summary>
    Private Sub addToTimeTable(ByVal pdrReg As DataRow)
        Dim iCol As Integer = -1
        Dim iFree As Integer
        Dim sStart As String = CDate(pdrReg("reg_start_time")).ToString("HH:mm")
        Dim sEnd As String = CDate(pdrReg("reg_end_time")).ToString("HH:mm")
        Dim sFirst As String = Nothing
        Dim sSlot As String
        Dim sName As String
        Dim oColor As Color

        Try
            For iCount As Integer = 0 To grdTimeTable.ColumnCount - 1
                If grdTimeTable.Columns(iCount).DataPropertyName = pdrReg("staff_id").ToString Then
                    iCol = iCount
                    Exit For
                End If
            Next
            For Each rw As DataGridViewRow In grdTimeTable.Rows
                If rw.HeaderCell.Value <> " " AndAlso rw.HeaderCell.Value <= sStart Then sFirst = rw.HeaderCell.Value
            Next
            ' A practitioner with no column, or a start before the first slot, is not painted.
            If iCol = -1 OrElse sFirst Is Nothing Then Exit Sub

            If msLang = "en" Then
                sName = IIf(pdrReg("pat_eng_name").ToString.Trim <> "", pdrReg("pat_eng_name"), pdrReg("pat_chi_name"))
            Else
                sName = IIf(pdrReg("pat_chi_name").ToString.Trim <> "", pdrReg("pat_chi_name"), pdrReg("pat_eng_name"))
            End If

            Select Case CInt(pdrReg("regStatus_id"))
                Case 1 : oColor = lblCallColor.BackColor
                Case 2 : oColor = lblWaitColor.BackColor
                Case 3 : oColor = lblPayColor.BackColor
                Case 4 : oColor = lblDispenseColor.BackColor
                Case 5 : oColor = lblGetMedColor.BackColor
                Case 6 : oColor = lblFinishColor.BackColor
                Case 10 : oColor = lblCancelColor.BackColor
                Case Else : oColor = Color.White
            End Select

            ' Rows are inserted while walking, so the count is read on every pass.
            Dim iRow As Integer = 0
            Do While iRow < grdTimeTable.RowCount
                sSlot = grdTimeTable.Rows(iRow).HeaderCell.Value
                If sSlot <> " " AndAlso sSlot >= sFirst AndAlso (sSlot < sEnd OrElse sSlot = sFirst) Then
                    iFree = iRow
                    Do While grdTimeTable.Item(iCol, iFree).Value IsNot Nothing
                        iFree += 1
                        If grdTimeTable.Rows(iFree).HeaderCell.Value <> " " Then
                            grdTimeTable.Rows.Insert(iFree, 1)
                            grdTimeTable.Rows(iFree).HeaderCell.Value = " "
                        End If
                    Loop
                    With grdTimeTable.Item(iCol, iFree)
                        .Value = sName
                        .ErrorText = pdrReg("reg_id").ToString
                        .Style.BackColor = oColor
                    End With
                End If
                iRow += 1
            Loop
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub
#End Region
End Class
