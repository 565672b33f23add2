Imports DLL_Registration

''' <summary>One test for each job the class offers its host, through clsRegistrtaion as the host form calls it.</summary>
<TestFixture> Public Class JobTests
    Inherits RegistrationTest

    ''' <summary>
    ''' In the seed the sche_use_timetable setting is on, so checkTimeTable should return True and
    ''' UseTimeTable should match it.
    ''' </summary>
    <Test> Public Sub checkTimeTable_follows_the_setting()
        Assert.That(reg.checkTimeTable(), [Is].True)
        Assert.That(reg.UseTimeTable, [Is].True)
        ' Setting the stored value to "0" is expected to turn both the return value and the
        ' property False.
        exec("UPDATE general_setting SET genSet_val = @p0 WHERE genSet_name = @p1", "0", "sche_use_timetable")
        Assert.That(reg.checkTimeTable(), [Is].False)
        Assert.That(reg.UseTimeTable, [Is].False)
        ' With the setting row deleted, checkTimeTable still returns True but UseTimeTable stays
        ' False. The class also opens a dialog, which closeDialogs answers and records in Shown.
        exec("DELETE FROM general_setting WHERE genSet_name = @p0", "sche_use_timetable")
        Assert.That(reg.checkTimeTable(), [Is].True)
        Assert.That(reg.UseTimeTable, [Is].False)
        Assert.That(Shown, Has.Some.Contains("Cannot find schedule setting"))
    End Sub

    <Test> Public Sub fetchData_loads_the_day_with_decrypted_names()
        ' SetUpHost stores the patients encrypted with KEY, so readable names and HKID here show
        ' that the loaded day is decrypted with DecryptCode. The view holds the two seed
        ' registrations at location 1.
        Dim dv As DataView = reg.dvReg(D, "1")
        Assert.That(dv.Count, [Is].EqualTo(2))
        Assert.That(dv(0)("pat_chi_name"), [Is].EqualTo("陳小明"))
        Assert.That(dv(0)("pat_eng_name"), [Is].EqualTo("Chan Siu Ming"))
        Assert.That(dv(0)("pat_hkid"), [Is].EqualTo("A1234567"))
        ' A schedule_period of 30 is the slot length behind the half-hour row headers checked in
        ' the timetable tests.
        Assert.That(reg.dvSchedule(D, "1")(0)("schedule_period"), [Is].EqualTo(30))
        Assert.That(reg.dvRoom("1").Count, [Is].EqualTo(2))
        ' Four practitioners, S1 to S4, are expected at location 1 before any narrowing by day.
        Assert.That(reg.dvCMP(True, "1").Count, [Is].EqualTo(4))
        ' In room mode only the practitioners scheduled on the day stay: S4 works in February.
        reg.fetchData(D, "1", True)
        ' dvCMPSche still reports four rows after the room-mode fetch, so the narrowing shows only
        ' in the grid columns built next.
        Assert.That(reg.dvCMPSche("1", D).Count, [Is].EqualTo(4))
        reg.generateTimeTable(False)
        ' Joining the column names in grid order checks both which practitioners stay and their
        ' order.
        Assert.That(String.Join(",", grdTimeTable.Columns.Cast(Of DataGridViewColumn).Select(Function(c) c.Name)), [Is].EqualTo("S1,S2,S3"))
    End Sub

    <Test> Public Sub fetchLocation_lists_the_locations()
        ' Adding the combo to the shown form gives it a binding context, so the data bound by
        ' fetchLocation produces items and a SelectedValue.
        Dim cmb As New ComboBox
        frm.Controls.Add(cmb)
        reg.fetchLocation(cmb)
        Assert.That(cmb.Items.Count, [Is].EqualTo(2))
        cmb.SelectedIndex = 1
        Assert.That(cmb.Text, [Is].EqualTo("Kowloon"))
        ' The second location is expected to show its name as text and its id as the value, so
        ' display and value come from separate fields.
        Assert.That(cmb.SelectedValue, [Is].EqualTo(2))
    End Sub

    <Test> Public Sub fetchVisitedCount()
        ' The visit count comes back as a string, not a number.
        Assert.That(reg.fetchVisitedCount("P1"), [Is].EqualTo("3"))
    End Sub

    <Test> Public Sub fetchPayGrp()
        Assert.That(reg.fetchPayGrp("P1"), [Is].EqualTo("Elderly"))
        ' P2 has a NULL pay group and gets an empty string rather than Nothing.
        Assert.That(reg.fetchPayGrp("P2"), [Is].Empty)
    End Sub

    <Test> Public Sub bTimeTableHasChange_after_a_practitioner_is_added()
        reg.fetchData(D, "1")
        ' Right after fetchData nothing has changed, so the check must be False.
        Assert.That(reg.bTimeTableHasChange("1", D), [Is].False)
        ' The staff INSERT lists no columns, so it depends on the column order of the staff table
        ' in seed.sql.
        exec("INSERT INTO staff VALUES (@p0, @p1, @p1, @p2, @p3, 5)", "S5", "蘇醫師", "Dr So", "C005")
        exec("INSERT INTO cmp_schedule (staff_id, cmpSchedule_location_id, cmpSchedule_all) VALUES (@p0, 1, @p1)", "S5", "1")
        ' S5 is scheduled at location 1 without a new fetchData, and the check is expected to see
        ' it.
        Assert.That(reg.bTimeTableHasChange("1", D), [Is].True)
    End Sub

    <Test> Public Sub generateTimeTable_builds_columns_slots_rooms_and_rest()
        reg.fetchData(D, "1")
        Assert.That(reg.generateTimeTable(False), [Is].True)
        ' Each column's Name and DataPropertyName are the staff id. With the class built for "en",
        ' the header is the English name.
        Assert.That(grdTimeTable.Columns.Cast(Of DataGridViewColumn).Select(Function(c) c.Name & "/" & c.DataPropertyName & "/" & c.HeaderText),
                    [Is].EqualTo({"S1/S1/Dr Chan", "S2/S2/Dr Lee", "S3/S3/Dr Wong", "S4/S4/Dr Ho"}))
        ' 17 rows cover 09:00 to 17:00 in 30-minute steps: 8 hours is 16 steps, plus the first
        ' slot.
        Assert.That(grdTimeTable.RowCount, [Is].EqualTo(17))
        ' Row 1 is 09:30, so row 0 is 09:00 and the rows run in time order.
        Assert.That(grdTimeTable.Rows(1).HeaderCell.Value, [Is].EqualTo("09:30"))
        Assert.That(grdTimeTable.Rows(16).HeaderCell.Value, [Is].EqualTo("17:00"))
        ' The 17:00 slot is built but hidden in practitioner mode.
        Assert.That(grdTimeTable.Rows(16).Visible, [Is].False)

        reg.fetchData(D, "1", True)
        ' In room mode the room grid gets one column per room, bound to the room id with the room
        ' name as header.
        Assert.That(reg.generateTimeTable(True), [Is].True)
        Assert.That(grdRoom.Columns.Cast(Of DataGridViewColumn).Select(Function(c) c.DataPropertyName & "/" & c.HeaderText), [Is].EqualTo({"R1/Room 1", "R2/Room 2"}))
        ' Rest rows are marked through the row ErrorText. Here that is the lunch block from 12:00
        ' to 13:30 and the last slot, 17:00.
        Assert.That(String.Join(",", From rw As DataGridViewRow In grdTimeTable.Rows Where rw.ErrorText = "REST" Select rw.HeaderCell.Value),
                    [Is].EqualTo("12:00,12:30,13:00,13:30,17:00"))
    End Sub

    <Test> Public Sub refreshTimeTable_paints_the_registrations()
        ' load() without room mode keeps the patients encrypted, so the painted names also test
        ' decryption.
        load()
        ' REG-C is written straight to the database for S1 at 09:00, the same slot as REG-A.
        addRegistration("REG-C", D.AddHours(9), D.AddHours(9.5))
        reg.refreshTimeTable()
        ' REG-A fills both the 09:00 and 09:30 rows, so one registration can cover several slots.
        Assert.That(slotsOf(grdTimeTable, "REG-A"), [Is].EqualTo("09:00,09:30"))
        Assert.That(cell(grdTimeTable, "S1", "09:00").Value, [Is].EqualTo("Chan Siu Ming"))
        ' REG-A takes the colour of lblStatus(0), the CallColor label, and REG-B takes WaitColor,
        ' so the cell colour follows the registration status.
        Assert.That(cell(grdTimeTable, "S1", "09:00").Style.BackColor, [Is].EqualTo(lblStatus(0).BackColor))
        Assert.That(cell(grdTimeTable, "S2", "09:30").Style.BackColor, [Is].EqualTo(lblStatus(1).BackColor))
        ' Two at 09:00 for S1: the second goes into an extra row under the slot, by its Chinese name (no English one).
        Assert.That(slotsOf(grdTimeTable, "REG-C"), [Is].EqualTo(" "))
        ' The extra row is inserted directly under 09:00 and takes index 1, so 09:30 moves down
        ' one row.
        Assert.That(grdTimeTable.Rows(1).Cells("S1").Value, [Is].EqualTo("黃大仙"))
    End Sub

    <Test> Public Sub refreshRoomTable_paints_in_the_practitioners_colour()
        ' No stored practitioner colours (the six defaults) and a seventh practitioner, S8, booked in Room 2.
        exec("UPDATE general_setting SET genSet_val = '' WHERE genSet_name = @p0", "registration_cmp_color")
        ' S5 to S8 are added with every name field set to their id. The last column takes the loop
        ' number.
        For i As Integer = 5 To 8
            exec("INSERT INTO staff VALUES (@p0, @p0, @p0, @p0, @p0, @p1)", "S" & i, i)
            exec("INSERT INTO cmp_schedule (staff_id, cmpSchedule_location_id, cmpSchedule_all) VALUES (@p0, 1, '1')", "S" & i)
        Next
        ' REG-S8 is booked for 11:00 to 11:30 in R2 under S8's own code.
        exec("INSERT INTO registration (reg_id, pat_id, staff_id, reg_cmp_code, reg_start_time, reg_end_time, reg_location_id, room_id) VALUES ('REG-S8', 'P3', 'S8', 'S8', @p0, @p1, '1', 'R2')",
             D.AddHours(11), D.AddHours(11.5))
        load(True)
        reg.refreshRoomTable()
        Assert.That(slotsOf(grdRoom, "REG-S8"), [Is].EqualTo("11:00"))
        Assert.That(slotsOf(grdRoom, "REG-A"), [Is].EqualTo("09:00,09:30"))
        Assert.That(cell(grdRoom, "R1", "09:00").Value, [Is].EqualTo("Chan Siu Ming"))
        ' Colours are compared by ToArgb because a Color made from HTML and one set by name can
        ' differ under equality even when the ARGB value is the same.
        Assert.That(cell(grdRoom, "R1", "09:00").Style.BackColor.ToArgb, [Is].EqualTo(ColorTranslator.FromHtml("#ADD8E6").ToArgb))
        Assert.That(slotsOf(grdRoom, "REG-B"), [Is].EqualTo("09:30"))
        ' REG-B's room cell is expected in the second default practitioner colour, while REG-A's
        ' cell is in the first.
        Assert.That(cell(grdRoom, "R2", "09:30").Style.BackColor.ToArgb, [Is].EqualTo(ColorTranslator.FromHtml("#F08080").ToArgb))
    End Sub

    <Test> Public Sub refreshCMPSchedule_greys_rest_and_drops_an_all_day_rest()
        load(True)
        ' The seed's TTB mode is 0. In mode 1, a RuleTests case shows that an all-day rest column
        ' is kept.
        Assert.That(reg.GetTTBMode(), [Is].EqualTo(0))
        reg.refreshCMPSchedule(D, "1")
        ' S2's rest slots carry "CMPREST" and are painted gray. The empty marker at 11:00 shows
        ' the rest ends before 11:00.
        Assert.That(cell(grdTimeTable, "S2", "10:00").ErrorText, [Is].EqualTo("CMPREST"))
        Assert.That(cell(grdTimeTable, "S2", "10:30").Style.BackColor, [Is].EqualTo(Color.Gray))
        Assert.That(cell(grdTimeTable, "S2", "11:00").ErrorText, [Is].Empty)
        ' S3 rests the whole day, so in mode 0 its column is removed.
        Assert.That(grdTimeTable.Columns.Contains("S3"), [Is].False)
    End Sub

    <Test> Public Sub pick_lists()
        load(True)
        Dim cmbCMP As New ComboBox, cmbRoom As New ComboBox, cmbFrom As New ComboBox, cmbTo As New ComboBox
        frm.Controls.AddRange({cmbCMP, cmbRoom, cmbFrom, cmbTo})
        reg.refreshCMP(cmbCMP)
        ' The list starts with "All" and then holds only the practitioners left in the room-mode
        ' grid.
        Assert.That(cmbCMP.Items.Cast(Of Object).Select(Function(o) o.ToString), [Is].EqualTo({"All", "Dr Chan", "Dr Lee", "Dr Wong"}))
        reg.refreshRoom(cmbRoom)
        Assert.That(cmbRoom.Items.Count, [Is].EqualTo(3))
        Assert.That(cmbRoom.Text, [Is].Empty)
        ' The first room entry is blank with the value "0", so "no room" has its own value. The
        ' other two entries are the seed rooms.
        Assert.That(cmbRoom.SelectedValue, [Is].EqualTo("0"))
        reg.refreshSchedule(cmbFrom, cmbTo)
        ' The start list runs from the first slot to the last but one, and the end list is shifted
        ' one slot later, so every start has a later end.
        Assert.That({cmbFrom.Items(0), cmbFrom.Items(cmbFrom.Items.Count - 1), cmbTo.Items(0), cmbTo.Items(cmbTo.Items.Count - 1)},
                    [Is].EqualTo({"09:00", "16:30", "09:30", "17:00"}))
    End Sub

    <Test> Public Sub look_up_a_registration()
        load()
        reg.refreshTimeTable()
        Assert.That(reg.refreshPatInfo("REG-B")("pat_id"), [Is].EqualTo("P2"))
        ' An unknown id returns a detached row instead of Nothing, so callers must test RowState.
        Assert.That(reg.refreshPatInfo("REG-Z").RowState, [Is].EqualTo(DataRowState.Detached))
        reg.setEditPatient("REG-A")
        ' A known id raises no dialog, while an unknown one shows a message.
        Assert.That(Shown, [Is].Empty)
        reg.setEditPatient("REG-Z")
        Assert.That(Shown, Has.Some.Contains("Patient information cannot be found"))
        Assert.That(reg.hadPrepaid("REG-A"), [Is].True)
        Assert.That(reg.hadPrepaid("REG-B"), [Is].False)
        Assert.That(reg.bGetRegStatus("REG-B"), [Is].EqualTo(2))
        ' REG-B has status 2, and an unknown id gives 0.
        Assert.That(reg.bGetRegStatus("REG-Z"), [Is].EqualTo(0))
    End Sub

    <Test> Public Sub bInsertReg_books_and_shows_it()
        load()
        reg.refreshTimeTable()
        ' The test sets the target cell as current before booking, as the host form would.
        grdTimeTable.CurrentCell = cell(grdTimeTable, "S1", "10:00")
        Assert.That(reg.bInsertReg("P3", "S1", "陳醫師", at("10:00"), at("10:30"), "職員", "职员", "Clerk", "1"), [Is].True)
        ' bInsertReg returns only a flag, so the new id is found by patient and times.
        Dim sRegID As String = scalar("SELECT reg_id FROM registration WHERE pat_id = @p0 AND reg_start_time = @p1 AND reg_end_time = @p2", "P3", D.AddHours(10), D.AddHours(10.5))
        Assert.That(sRegID, [Is].Not.Null)
        Assert.That(slotsOf(grdTimeTable, sRegID), [Is].EqualTo("10:00"))
        Assert.That(Shown, [Is].Empty)
    End Sub

    <Test> Public Sub bInsertNonScheduleReg_saves_a_walk_in()
        ' An empty location is passed, and the label colours are loaded before the grid is built.
        reg.fetchData(D, "")
        reg.refreshLabelColor()
        reg.generateTimeTable(False)
        reg.refreshTimeTable()
        ' The empty end time makes a walk-in, which is stored with a NULL reg_end_time.
        Assert.That(reg.bInsertNonScheduleReg("P3", "S1", "陳醫師", "C001", at("11:00"), "", "職員", "职员", "Clerk"), [Is].True)
        Dim sRegID As String = scalar("SELECT reg_id FROM registration WHERE pat_id = @p0 AND reg_start_time = @p1 AND reg_end_time IS NULL", "P3", D.AddHours(11))
        Assert.That(sRegID, [Is].Not.Null)
        ' The grid is refreshed again before the walk-in is looked for in it.
        reg.refreshTimeTable()
        Assert.That(slotsOf(grdTimeTable, sRegID), [Is].EqualTo("11:00"))
    End Sub

    <Test> Public Sub bUpdateReg_moves_a_registration()
        load()
        reg.refreshTimeTable()
        grdTimeTable.CurrentCell = cell(grdTimeTable, "S1", "11:00")
        Assert.That(reg.bUpdateReg("REG-A", "S1", "陳醫師", at("11:00"), at("11:30"), "", "1", "Clerk", "1"), [Is].True)
        ' The stored start must be the seed day plus eleven hours.
        Assert.That(scalar("SELECT reg_start_time FROM registration WHERE reg_id = @p0", "REG-A"), [Is].EqualTo(D.AddHours(11)))
        Assert.That(slotsOf(grdTimeTable, "REG-A"), [Is].EqualTo("11:00"))
    End Sub

    <Test> Public Sub bAppointment_fills_the_appointment_row()
        load()
        Dim dt As New DataTable
        For Each sColumn As String In {"reg_id", "pat_id", "staff_id", "reg_cmp_name_tc", "reg_cmp_name_sc", "reg_cmp_name_en", "reg_cmp_code",
                                       "reg_start_time", "reg_end_time", "room_id", "reg_location_id", "reg_status"}
            ' Columns.Add with only a name makes String columns, so every value comes back as
            ' text.
            dt.Columns.Add(sColumn)
        Next
        reg.Appointment = dt
        Assert.That(reg.bAppointment("P3", "S1", "陳醫師", at("10:00"), at("10:30"), "", "Clerk", "1"), [Is].True)
        ' Skip(1) leaves reg_id out. The expected row shows the traditional, simplified and
        ' English names and the code looked up from S1, times written as "yyyy/MM/dd HH:mm:ss", an
        ' empty room, location "1" and status "1".
        Assert.That(dt.Rows(0).ItemArray.Skip(1).Select(Function(o) o.ToString),
                    [Is].EqualTo({"P3", "S1", "陳醫師", "陈医师", "Dr Chan", "C001", "2026/01/05 10:00:00", "2026/01/05 10:30:00", "", "1", "1"}))
    End Sub

    <Test> Public Sub colours_load_show_and_save()
        load(True)
        ' The first status colour comes from the stored registration_status_color list.
        Assert.That(lblStatus(0).BackColor.ToArgb, [Is].EqualTo(ColorTranslator.FromHtml("#FFFF80").ToArgb))
        reg.setCMPLabel(0)
        Assert.That(tlpCMP.Controls.Count, [Is].EqualTo(6))
        Dim lbl As Label = tlpCMP.Controls("0")
        ' The timer answers OK to the colour dialog. The colour it returns is then written over
        ' the first stored practitioner colour.
        reg.changeColor(lbl)
        Dim sSaved As String = scalar("SELECT genSet_val FROM general_setting WHERE genSet_name = @p0", "registration_cmp_color")
        ' Hex of ToArgb gives AARRGGBB, and Substring(2) drops the alpha pair to match the stored
        ' RRGGBB form. For example, FF80FF80 becomes 80FF80.
        Assert.That(sSaved, [Is].EqualTo(Hex(lbl.BackColor.ToArgb).Substring(2) & ";F08080;FFB6C1"))
        Assert.That(scalar("SELECT genSet_val FROM general_setting WHERE genSet_name = @p0", "registration_status_color"),
                    [Is].EqualTo("FFFF80;80FFFF;FFC080;C0C0FF;80FF80;C0C0C0;FF8080"))
        ' The room grid is expected to show the new colour at once, with the names unchanged.
        Assert.That(slotsOf(grdRoom, "REG-A"), [Is].EqualTo("09:00,09:30"))
        Assert.That(cell(grdRoom, "R1", "09:00").Style.BackColor, [Is].EqualTo(lbl.BackColor))
        Assert.That({cell(grdTimeTable, "S1", "09:00").Value, cell(grdRoom, "R1", "09:00").Value}, [Is].EqualTo({"Chan Siu Ming", "Chan Siu Ming"}))
    End Sub

    <Test> Public Sub DecryptPatientInfo()
        ' fetchData in room mode without load() leaves the patients encrypted, so PatInfo first
        ' holds the stored text.
        reg.fetchData(D, "1", True)
        reg.PatInfo = reg.refreshPatInfo("REG-A")
        Assert.That(reg.PatInfo("pat_eng_name"), [Is].Not.EqualTo("Chan Siu Ming"))
        ' DecryptPatientInfo is expected to replace the values in PatInfo with readable text using
        ' DecryptCode.
        reg.DecryptPatientInfo()
        Assert.That({reg.PatInfo("pat_chi_name"), reg.PatInfo("pat_eng_name"), reg.PatInfo("pat_hkid")}, [Is].EqualTo({"陳小明", "Chan Siu Ming", "A1234567"}))
    End Sub

    <Test> Public Sub display_settings()
        ' The seed stores 1 for reg_room_table_display.
        Assert.That(reg.getRmTblDisplaySetting(), [Is].EqualTo(1))
        exec("UPDATE general_setting SET genSet_val = @p0 WHERE genSet_name = @p1", "2", "ttb_mode")
        exec("DELETE FROM general_setting WHERE genSet_name = @p0", "reg_room_table_display")
        ' A mode changed after the class was built is still returned, and a missing display
        ' setting gives 0.
        Assert.That(reg.GetTTBMode(), [Is].EqualTo(2))
        Assert.That(reg.getRmTblDisplaySetting(), [Is].EqualTo(0))
    End Sub

    <Test> Public Sub print_tables_after_the_screen_is_drawn()
        ' Two more in Room 2 at 09:30, one starting between slots, and two in Room 1 at the last slot.
        addRegistration("REG-C", D.AddHours(9.5), D.AddHours(10), "R2")
        ' REG-D starts at 580 minutes, 09:40, which lies between the 09:30 and 10:00 slots.
        addRegistration("REG-D", D.AddMinutes(580), D.AddMinutes(590), "R2")
        addRegistration("REG-E", D.AddHours(17), D.AddHours(17.5), "R1")
        addRegistration("REG-F", D.AddHours(17), D.AddHours(17.5), "R1")
        load(True)
        ' The rest is applied first, so S3's column is gone before the grids are painted and the
        ' print table is built.
        reg.refreshCMPSchedule(D, "1")
        reg.refreshTimeTable(True)
        reg.refreshRoomTable()
        Dim dt As DataTable = reg.generatePrintTimeTable(0, D)
        ' Dr Wong rests the whole day and gets no column.
        Assert.That(dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName), [Is].EqualTo({"sche_id", "sche_time_slot", "Dr Chan", "Dr Lee"}))
        ' The print table is filled from the grids already painted.
        reg.refreshPrintTimeTable(True)
        Assert.That(dt.Select("sche_time_slot = '09:30'")(0)("Dr Chan"), [Is].EqualTo("Chan Siu Ming"))
        Assert.That(dt.Select("sche_time_slot = '09:30'")(0)("Dr Lee"), [Is].EqualTo("Lee Siu Wah"))
        ' REG-C and REG-D become extra " " rows under 09:30, REG-D with them despite its 09:40
        ' start. The second 17:00 booking also gets its own extra row.
        Assert.That(filled(dt, "Dr Chan"), [Is].EqualTo("09:00=Chan Siu Ming,09:30=Chan Siu Ming, =黃大仙, =黃大仙,17:00=黃大仙, =黃大仙"))

        dt = reg.generatePrintTimeTable(1, D)
        reg.refreshPrintRoomTable("1")
        Assert.That(dt.Select("sche_time_slot = '09:00'")(0)("Room 1"), [Is].EqualTo("Dr Chan(Chan Siu Ming)"))
        ' Room print cells read "practitioner(patient)". Room 1 holds REG-A and the two 17:00
        ' bookings.
        Assert.That(filled(dt, "Room 1"), [Is].EqualTo("09:00=Dr Chan(Chan Siu Ming),09:30=Dr Chan(Chan Siu Ming),17:00=Dr Chan(黃大仙), =Dr Chan(黃大仙)"))
        Assert.That(filled(dt, "Room 2"), [Is].EqualTo("09:30=Dr Lee(Lee Siu Wah), =Dr Chan(黃大仙), =Dr Chan(黃大仙)"))
        ' 20 rows = 17 slots + 3 extra rows: two under 09:30 for Room 2 and one under 17:00 for
        ' Room 1.
        Assert.That(dt.Rows.Count, [Is].EqualTo(20))

        dt = reg.generatePrintTimeTable(2, D)
        reg.refreshPrintRoom_CMPTable("1")
        Assert.That(dt.Select("sche_time_slot = '09:30'")(0)("Dr Lee"), [Is].EqualTo("Room 2(Lee Siu Wah)"))
        ' In mode 2 the practitioner columns read "room(patient)".
        Assert.That(filled(dt, "Dr Chan"), [Is].EqualTo("09:00=Room 1(Chan Siu Ming),09:30=Room 1(Chan Siu Ming), =Room 2(黃大仙), =Room 2(黃大仙),17:00=Room 1(黃大仙), =Room 1(黃大仙)"))
    End Sub

    <Test> Public Sub fetchIncomingReg()
        ' Only REG-NEXT counts as an upcoming registration of P1 from the given date.
        Assert.That(reg.fetchIncomingReg("P1", "2026/01/05").Rows.Cast(Of DataRow).Select(Function(r) r("reg_id")), [Is].EqualTo({"REG-NEXT"}))
    End Sub

    <Test> Public Sub fetchSpecificCmpSchedule()
        ' S3 has one schedule row on the seed day and none on the second date.
        Assert.That(reg.fetchSpecificCmpSchedule("S3", "1", "2026/01/05").Rows.Count, [Is].EqualTo(1))
        Assert.That(reg.fetchSpecificCmpSchedule("S3", "1", "2026/03/02").Rows.Count, [Is].EqualTo(0))
    End Sub

    <Test> Public Sub countAge()
        ' The first value is the age and the second a status, which is 0 for an ordinary past
        ' birth date.
        Assert.That(reg.countAge(Today.AddYears(-30)).Take(2), [Is].EqualTo({30, 0}))
    End Sub

    <Test> Public Sub generateRegID_is_new()
        Dim sRegID As String = reg.generateRegID()
        Assert.That(sRegID, [Is].Not.Empty)
        ' The new id must not already be used by a registration.
        Assert.That(scalar("SELECT COUNT(*) FROM registration WHERE reg_id = @p0", sRegID), [Is].EqualTo(0))
    End Sub
End Class
