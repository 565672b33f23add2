' Builds printable timetables as DataTables kept in class state and places registrations into
' them. generatePrintTimeTable reads the shift settings in dbSche, has a slot generator build the
' time-slot rows, then adds one column per staff member or room and returns dtSche, dtRoom or
' dtRoom_CMP depending on the type. refreshPrintTimeTable reloads dbReg, compares it with the
' previous snapshot in dtReg to take out registrations that are gone, hands every current row to
' addToPrintTimeTable, and then keeps a copy of the reload as the next snapshot.
' addToPrintRoomTimeTable expects dtRoom's room columns, from index 2 on, to be named by room_name
' as type 1 of generatePrintTimeTable adds them. It writes a label into every slot a registration
' spans, inserting blank-slot overflow rows when a cell is taken.
Imports System.Data.SqlClient
Imports DLL_Connection
Imports System.Drawing.Printing
Partial Public Class clsRegistrtaion

    ''' <summary>
    ''' pbType 0 builds the staff timetable in dtSche, 1 the room timetable in dtRoom, and any other
    ''' value the room/staff table dtRoom_CMP; only the day of week of pdt is used.
    ''' </summary>
    Public Function generatePrintTimeTable(Optional ByVal pbType As Integer = 0, Optional ByVal pdt As DateTime = Nothing) As DataTable
        Dim dtStart As DateTime
        Dim dtEnd As DateTime

        Dim iPeriod As Integer = 0
        Dim sRest() As String = Nothing

        Dim sDay As String = ""
        ' For a DateTime, Nothing is its minimum value, so passing that value also selects today.
        If pdt = Nothing Then
            pdt = Date.Now
        End If
        Try
            'Getting appropriate start end time as dtstart,dtend, and period for timetable generation
            Select Case pdt.DayOfWeek
                ' Every DayOfWeek value is covered, so sDay is always set; it names the per-day
                ' column of dbCMPSche, which only type 0 reads.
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
            If pbType = 0 Then

                ' Only row 0's duty flags choose the shifts: start is the first active of am, pm,
                ' night and end is the last active of night, pm, am, so am "1", pm "0", night "1"
                ' gives the am start and the night end. If no flag is "1", dtStart or dtEnd keeps
                ' DateTime's default value, and dtMinSche takes the chosen shift's start from the
                ' last row.
                If dbSche.DataView.Count > 0 Then
                    bScheExist = True
                    With dbSche.DataView
                        If .Item(0).Item("schedule_am_duty").ToString.Trim = "1" Then
                            dtStart = .Item(0).Item("schedule_am_start_time")
                            dtMinSche = .Item(.Count - 1).Item("schedule_am_start_time")
                        ElseIf .Item(0).Item("schedule_pm_duty").ToString.Trim = "1" Then
                            dtStart = .Item(0).Item("schedule_pm_start_time")
                            dtMinSche = .Item(.Count - 1).Item("schedule_pm_start_time")
                        ElseIf .Item(0).Item("schedule_night_duty").ToString.Trim = "1" Then
                            dtStart = .Item(0).Item("schedule_night_start_time")
                            dtMinSche = .Item(.Count - 1).Item("schedule_night_start_time")
                        End If
                        If .Item(0).Item("schedule_night_duty").ToString.Trim = "1" Then
                            dtEnd = .Item(0).Item("schedule_night_end_time")
                        ElseIf .Item(0).Item("schedule_pm_duty").ToString.Trim = "1" Then
                            dtEnd = .Item(0).Item("schedule_pm_end_time")
                        ElseIf .Item(0).Item("schedule_am_duty").ToString.Trim = "1" Then
                            dtEnd = .Item(0).Item("schedule_am_end_time")
                        End If
                        iPeriod = .Item(0).Item("schedule_period")
                    End With

                    ' The loop below reads dtSche's first and last sche_time_slot after this call;
                    ' if it left no rows, that read throws and the Catch returns dtSche as it is.
                    generateSchedule(dtStart, dtEnd, iPeriod)
                    ' Without staff, no columns are added; the message follows msLang, and an
                    ' unknown language gets the tc text.
                    If dbCMP.DataView.Count = 0 Then
                        Select Case msLang
                            Case "tc" : MsgBox("沒有醫師資料", MsgBoxStyle.Critical, "提示")
                            Case "sc" : MsgBox("没有医师资料", MsgBoxStyle.Critical, "提示")
                            Case "en" : MsgBox("No CMP data", MsgBoxStyle.Critical, "Information")
                            Case Else : MsgBox("沒有醫師資料", MsgBoxStyle.Critical, "提示")
                        End Select
                        Return dtSche
                    End If

                    For i As Integer = 0 To dbCMP.DataView.Count - 1
                        Dim Colname As String = dbCMP.DataView(i).Item("staff_name_" + msLang).ToString
                        ' Row i of dbCMPSche is paired with row i of dbCMP by position only, so
                        ' both views must list staff in the same order; the day's value is a
                        ' ";"-separated list of "start-end" ranges.
                        sRest = Split(dbCMPSche.DataView.Item(i).Item(sDay).ToString.Trim, ";")

                        Dim LastRange() As String = Split(sRest(sRest.Length - 1), "-")
                        ' A staff member whose ranges run from the first slot to the last gets no
                        ' column. For example, with slots from "09:00" to "18:00", the value
                        ' "09:00-12:00;14:00-18:00" splits so that the first start is "09:00" and
                        ' the last end is "18:00", and the loop skips to the next staff member.
                        If Split(sRest(0), "-")(0) = dtSche.Rows(0).Item("sche_time_slot").ToString And LastRange(LastRange.Length - 1) = dtSche.Rows(dtSche.Rows.Count - 1).Item("sche_time_slot").ToString Then
                            Continue For
                        End If
                        ' Fallback order: tc tries sc then en, sc tries tc then en, en tries tc
                        ' then sc; any other msLang keeps the empty name.
                        If String.IsNullOrEmpty(Colname) Then
                            Select Case msLang
                                Case "tc" : Colname = IIf(String.IsNullOrEmpty(dbCMP.DataView(i).Item("staff_name_sc").ToString) = True, dbCMP.DataView(i).Item("staff_name_en").ToString, dbCMP.DataView(i).Item("staff_name_sc").ToString)
                                Case "sc" : Colname = IIf(String.IsNullOrEmpty(dbCMP.DataView(i).Item("staff_name_tc").ToString) = True, dbCMP.DataView(i).Item("staff_name_en").ToString, dbCMP.DataView(i).Item("staff_name_tc").ToString)
                                Case "en" : Colname = IIf(String.IsNullOrEmpty(dbCMP.DataView(i).Item("staff_name_tc").ToString) = True, dbCMP.DataView(i).Item("staff_name_sc").ToString, dbCMP.DataView(i).Item("staff_name_tc").ToString)
                            End Select
                        End If
                        ' DataTable gives an empty name a default column name, while a name
                        ' already present throws, which ends the loop in the Catch with only the
                        ' columns added so far.
                        dtSche.Columns.Add(Colname)

                    Next
                    Return dtSche
                Else
                    ' This is the only branch that clears bScheExist, and it does so before the
                    ' message is shown.
                    bScheExist = False
                    Select Case msLang
                        Case "tc" : MsgBox("沒有設定營業時間表, 請先在一般設定中設定營業時間", MsgBoxStyle.Information, "提示")
                        Case "sc" : MsgBox("没有设定营业时间表, 请先在一般设定中设定营业时间", MsgBoxStyle.Information, "提示")
                        Case "en" : MsgBox("Timetable setting is not activated, please activate timetable setting in Settings first", MsgBoxStyle.Information, "Information")
                        Case Else : MsgBox("沒有設定營業時間表, 請先在一般設定中設定營業時間", MsgBoxStyle.Information, "提示")
                    End Select
                    Return dtSche
                End If
            ElseIf pbType = 1 Then
                ' Unlike the other branches, the count of dbSche is not checked; an empty view
                ' makes .Item(0) throw, and the Catch then returns dtSche instead of dtRoom.
                bScheExist = True
                With dbSche.DataView
                    If .Item(0).Item("schedule_am_duty").ToString.Trim = "1" Then
                        dtStart = .Item(0).Item("schedule_am_start_time")
                        dtMinSche = .Item(.Count - 1).Item("schedule_am_start_time")
                    ElseIf .Item(0).Item("schedule_pm_duty").ToString.Trim = "1" Then
                        dtStart = .Item(0).Item("schedule_pm_start_time")
                        dtMinSche = .Item(.Count - 1).Item("schedule_pm_start_time")
                    ElseIf .Item(0).Item("schedule_night_duty").ToString.Trim = "1" Then
                        dtStart = .Item(0).Item("schedule_night_start_time")
                        dtMinSche = .Item(.Count - 1).Item("schedule_night_start_time")
                    End If
                    If .Item(0).Item("schedule_night_duty").ToString.Trim = "1" Then
                        dtEnd = .Item(0).Item("schedule_night_end_time")
                    ElseIf .Item(0).Item("schedule_pm_duty").ToString.Trim = "1" Then
                        dtEnd = .Item(0).Item("schedule_pm_end_time")
                    ElseIf .Item(0).Item("schedule_am_duty").ToString.Trim = "1" Then
                        dtEnd = .Item(0).Item("schedule_am_end_time")
                    End If
                    iPeriod = .Item(0).Item("schedule_period")
                End With

                generateRoomSchedule(dtStart, dtEnd, iPeriod)

                ' Room columns follow dbRoom's order and carry room_name, the name
                ' addToPrintRoomTimeTable later looks for.
                If dbRoom.DataView.Count > 0 Then
                    For i As Integer = 0 To dbRoom.DataView.Count - 1
                        dtRoom.Columns.Add(dbRoom.DataView(i).Item("room_name").ToString)
                    Next
                End If

                Return dtRoom
            Else
                ' For any other type, an empty dbSche returns dtSche without a message and leaves
                ' bScheExist as it was.
                If dbSche.DataView.Count > 0 Then
                    bScheExist = True
                    With dbSche.DataView
                        If .Item(0).Item("schedule_am_duty").ToString.Trim = "1" Then
                            dtStart = .Item(0).Item("schedule_am_start_time")
                            dtMinSche = .Item(.Count - 1).Item("schedule_am_start_time")
                        ElseIf .Item(0).Item("schedule_pm_duty").ToString.Trim = "1" Then
                            dtStart = .Item(0).Item("schedule_pm_start_time")
                            dtMinSche = .Item(.Count - 1).Item("schedule_pm_start_time")
                        ElseIf .Item(0).Item("schedule_night_duty").ToString.Trim = "1" Then
                            dtStart = .Item(0).Item("schedule_night_start_time")
                            dtMinSche = .Item(.Count - 1).Item("schedule_night_start_time")
                        End If
                        If .Item(0).Item("schedule_night_duty").ToString.Trim = "1" Then
                            dtEnd = .Item(0).Item("schedule_night_end_time")
                        ElseIf .Item(0).Item("schedule_pm_duty").ToString.Trim = "1" Then
                            dtEnd = .Item(0).Item("schedule_pm_end_time")
                        ElseIf .Item(0).Item("schedule_am_duty").ToString.Trim = "1" Then
                            dtEnd = .Item(0).Item("schedule_am_end_time")
                        End If
                        iPeriod = .Item(0).Item("schedule_period")
                    End With

                    generateRoom_CMPSchedule(dtStart, dtEnd, iPeriod)

                    If dbCMP.DataView.Count = 0 Then
                        Select Case msLang
                            Case "tc" : MsgBox("沒有醫師資料", MsgBoxStyle.Critical, "提示")
                            Case "sc" : MsgBox("没有医师资料", MsgBoxStyle.Critical, "提示")
                            Case "en" : MsgBox("No CMP data", MsgBoxStyle.Critical, "Information")
                            Case Else : MsgBox("沒有醫師資料", MsgBoxStyle.Critical, "提示")
                        End Select
                        Return dtSche
                    End If
                    ' Unlike type 0, every staff member gets a column here, with no check of
                    ' per-day ranges; the name fallback is the same.
                    For i As Integer = 0 To dbCMP.DataView.Count - 1
                        Dim Colname As String = dbCMP.DataView(i).Item("staff_name_" + msLang).ToString
                        If String.IsNullOrEmpty(Colname) Then
                            Select Case msLang
                                Case "tc" : Colname = IIf(String.IsNullOrEmpty(dbCMP.DataView(i).Item("staff_name_sc").ToString) = True, dbCMP.DataView(i).Item("staff_name_en").ToString, dbCMP.DataView(i).Item("staff_name_sc").ToString)
                                Case "sc" : Colname = IIf(String.IsNullOrEmpty(dbCMP.DataView(i).Item("staff_name_tc").ToString) = True, dbCMP.DataView(i).Item("staff_name_en").ToString, dbCMP.DataView(i).Item("staff_name_tc").ToString)
                                Case "en" : Colname = IIf(String.IsNullOrEmpty(dbCMP.DataView(i).Item("staff_name_tc").ToString) = True, dbCMP.DataView(i).Item("staff_name_sc").ToString, dbCMP.DataView(i).Item("staff_name_tc").ToString)
                            End Select
                        End If

                        dtRoom_CMP.Columns.Add(Colname)
                    Next

                    Return dtRoom_CMP
                Else
                    Return dtSche
                End If

            End If

        Catch ex As Exception
            ' Every exception, whatever the type, is logged and answered with dtSche.
            EL.errLog(ex, "")
            Return dtSche
        End Try
    End Function
    ''' <summary>
    ''' Declared without a return type, so it returns dtSche as Object; pbType False means the
    ''' reloaded rows carry encrypted names and HKID that must be decrypted in place before use.
    ''' </summary>
    Public Function refreshPrintTimeTable(Optional ByVal pbType As Boolean = False)
        Dim drC() As DataRow = Nothing
        Try
            ' dbReg is reloaded first, so dbReg.DataTable holds the current registrations while
            ' dtReg still holds the previous snapshot.
            dbReg.updateDataSet()
            ' While dtReg is Nothing, the call only reloads dbReg and returns dtSche, with nothing
            ' removed or added.
            If dtReg IsNot Nothing Then
                ' Registrations in the old snapshot whose reg_id is missing from the reload are
                ' removed; this pass must run before dtReg is replaced below, or nothing would be
                ' found missing.
                For Each dr As DataRow In dtReg.Rows
                    drC = dbReg.DataTable.Select("reg_id = '" & dr.Item("reg_id") & "'")
                    If drC.Length = 0 Then
                        removeAtPrintTimeTable(dr)
                    End If
                Next
                ' Every current row is handed to addToPrintTimeTable again, not only the ones that
                ' are new since the snapshot.
                For Each dr As DataRow In dbReg.DataTable.Rows
                    If pbType = False Then
                        ' The reload brings the names back encrypted; they are decrypted as in
                        ' dvReg before they are used to build labels.
                        dr.Item("pat_chi_name") = clsOthers.AES_Decrypt(dr.Item("pat_chi_name").ToString(), Me.sDecryptCode)
                        dr.Item("pat_eng_name") = clsOthers.AES_Decrypt(dr.Item("pat_eng_name").ToString(), Me.sDecryptCode)
                        dr.Item("pat_hkid") = clsOthers.AES_Decrypt(dr.Item("pat_hkid").ToString(), Me.sDecryptCode)
                    End If
                    drC = dtReg.Select("reg_id = '" & dr.Item("reg_id") & "'")
                    addToPrintTimeTable(dr)
                Next
                ' Copy makes a separate table, so the next call compares against this reload,
                ' which holds decrypted values when pbType is False.
                dtReg = dbReg.DataTable.Copy
            End If
            Return dtSche
        Catch ex As Exception
            EL.errLog(ex, "")
            Return dtSche
        End Try
    End Function
    ''' <summary>
    ''' Finds the room column for pdrReg, the slot row where it starts, and then labels each slot
    ''' row up to its end time in that column; a registration whose room or start slot cannot be
    ''' found is left out.
    ''' </summary>
    Private Sub addToPrintRoomTimeTable(ByVal pdrReg As DataRow, Optional ByVal psLocationID As String = "")
        Dim intRoomCol As Integer = -1 ' number of column for the room
        Dim intStartRow As Integer = -1 'number of row for Start Time
        Dim intEndRow As Integer = -1 'Number Of Row For End Time
        Dim intRow As Integer = 0
        Dim intCol As Integer = 0
        Dim dv As New DataView
        Dim strRoomname As String = ""
        Try
            dv = dvRoom(psLocationID)
            With pdrReg
                ' Columns 0 and 1 are not room columns, so column intCol pairs with dv row intCol
                ' - 2. strRoomname keeps the last matched name across iterations, and the column
                ' taken is the first whose name equals it.
                For intCol = 2 To dtRoom.Columns.Count - 1

                    ' The registration's room_id is matched against the room list. This assumes dv
                    ' lists rooms in the same order as the room columns of dtRoom.
                    If .Item("room_id").ToString.Trim() = dv.Item(intCol - 2)("room_id").ToString.Trim() Then
                        strRoomname = dv.Item(intCol - 2)("room_name").ToString.Trim()
                    End If

                    If strRoomname = dtRoom.Columns(intCol).ToString.Trim Then
                        intRoomCol = intCol
                        Exit For
                    End If
                Next
                If intRoomCol = -1 Then
                    Return
                End If
                ' Start row search, for example with slots 09:00, 09:30 and 10:00 and a start of
                ' 09:45: the 10:00 row is the first later slot, so the row before it, 09:30,
                ' becomes the start row.
                For intRow = 0 To dtRoom.Rows.Count - 1
                    ' Rows whose slot is a single space are overflow rows and take no part in time
                    ' matching.
                    If dtRoom.Rows(intRow).Item("sche_time_slot") <> " " Then
                        ' The slot text is joined to today's date so CDate can parse it; only the
                        ' time of day is compared.
                        If CDate(Now.Date & " " & dtRoom.Rows(intRow).Item("sche_time_slot")).TimeOfDay = CDate(.Item("reg_start_time")).TimeOfDay Then
                            intStartRow = intRow
                            Exit For
                        ElseIf CDate(Now.Date & " " & dtRoom.Rows(intRow).Item("sche_time_slot")).TimeOfDay > CDate(.Item("reg_start_time")).TimeOfDay Then
                            ' The slot before, above the overflow rows under it.
                            intStartRow = intRow - 1
                            ' The walk stops at row 0, so it never runs past the top of the table.
                            Do While intStartRow > 0 AndAlso dtRoom.Rows(intStartRow).Item("sche_time_slot") = " "
                                intStartRow -= 1
                            Loop
                            Exit For
                        End If
                    End If
                Next
                ' A start at or after the last slot goes to the last row; a start before the first
                ' slot leaves -1, and the check below returns.
                If intStartRow = -1 And CDate(.Item("reg_start_time")).TimeOfDay >= CDate(Now.Date & " " & dtRoom.Rows(dtRoom.Rows.Count - 1).Item("sche_time_slot")).TimeOfDay Then
                    intStartRow = dtRoom.Rows.Count - 1
                End If
                If intStartRow = -1 Then
                    Return
                End If

                'Checking appropriate End Time placement

                For intRow = intStartRow To dtRoom.Rows.Count - 1
                    ' Every real slot earlier than reg_end_time gets the label. A registration
                    ' from 09:30 to 10:30 is written into the 09:30 and 10:00 rows, and the 10:30
                    ' row ends the loop.
                    If dtRoom.Rows(intRow).Item("sche_time_slot") <> " " Then
                        If CDate(Now.Date & " " & dtRoom.Rows(intRow).Item("sche_time_slot")).TimeOfDay < CDate(.Item("reg_end_time")).TimeOfDay Then
                            intEndRow = intRow
                            'checking if existing End Time is already placed on RoomTimeTable
                            'checking if existing End Time and next room column has space for place End Time To RoomTimeTable

                            If Not IsDBNull(dtRoom.Rows(intEndRow).Item(intRoomCol)) Then
                                Dim iNextRow As Integer = intEndRow + 1
                                Dim bNeedAddNewRow As Boolean = False
                                ' Only a free overflow row under the slot is taken; the last row has none.
                                If iNextRow < dtRoom.Rows.Count AndAlso dtRoom.Rows(iNextRow).Item("sche_time_slot") = " " AndAlso IsDBNull(dtRoom.Rows(iNextRow).Item(intRoomCol)) Then
                                    ' When set, no row is inserted: the free overflow row found
                                    ' above takes the label.
                                    intEndRow = iNextRow
                                    bNeedAddNewRow = True
                                Else    'checking if next room column has space for place End Time To RoomTimeTable
                                    iNextRow = iNextRow + 1
                                End If

                                'Checking existing RoomTimetable has space for place End Time To RoomTimeTable
                                'if there is no room to place End time, create extra row
                                If Not bNeedAddNewRow Then
                                    ' The loop always stops, at the first real slot or at the end
                                    ' of the table, but intEndRow moves just one row down either
                                    ' way. The inserted row therefore sits directly under the slot
                                    ' row, above any overflow rows already there.
                                    For j As Integer = intEndRow + 1 To dtRoom.Rows.Count
                                        If j = dtRoom.Rows.Count OrElse dtRoom.Rows(j).Item("sche_time_slot") <> " " Then
                                            intEndRow = intEndRow + 1
                                            Exit For
                                        End If
                                    Next
                                    'Generate appropriate row in dtRoom to be later use to insert registration record

                                    dtRoom.Rows.InsertAt(dtRoom.NewRow(), intEndRow)
                                    ' The blank slot keeps the inserted row out of later time
                                    ' matching.
                                    dtRoom.Rows(intEndRow).Item("sche_time_slot") = " "
                                End If

                            End If
                            ' The label is the staff name for msLang followed by the patient name
                            ' in brackets. tc and sc prefer the Chinese name and en prefers the
                            ' English one, each falling back to the other when blank; any other
                            ' msLang writes nothing.
                            Select Case msLang
                                Case "tc" : dtRoom.Rows(intEndRow).Item(intRoomCol) = .Item("reg_cmp_name_" & msLang).ToString.Trim() & "(" & IIf(.Item("pat_chi_name").ToString.Trim() <> "", .Item("pat_chi_name"), .Item("pat_eng_name")) & ")"
                                Case "sc" : dtRoom.Rows(intEndRow).Item(intRoomCol) = .Item("reg_cmp_name_" & msLang).ToString.Trim() & "(" & IIf(.Item("pat_chi_name").ToString.Trim() <> "", .Item("pat_chi_name"), .Item("pat_eng_name")) & ")"
                                Case "en" : dtRoom.Rows(intEndRow).Item(intRoomCol) = .Item("reg_cmp_name_" & msLang).ToString.Trim() & "(" & IIf(.Item("pat_eng_name").ToString.Trim() <> "", .Item("pat_eng_name"), .Item("pat_chi_name")) & ")"
                            End Select

                        Else
                            ' The first real slot at or after the end time closes the scan.
                            Exit For

                        End If
                    End If
                Next

            End With

        Catch ex As Exception
            ' An exception is only logged, so rows inserted and labels written before it stay in
            ' dtRoom.
            EL.errLog(ex, "")
        End Try
    End Sub
End Class
