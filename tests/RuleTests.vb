''' <summary>The rules, branches and error paths that the jobs rest on.</summary>
<TestFixture> Public Class RuleTests
    Inherits RegistrationTest

    ''' <summary>
    ''' MariaDB returns COUNT(*) as a 64-bit integer, so a Long holds it.
    ''' </summary>
    Private Function registrationCount() As Long
        Return scalar("SELECT COUNT(*) FROM registration")
    End Function

    ''' <summary>
    ''' Messages are matched with EndsWith because closeDialogs records "title: text". The cases are
    ''' an unparsable start, P1 already booked around 09:30, R1 taken by REG-A, an empty staff id,
    ''' S9 absent from staff, and a lunch rest slot.
    ''' </summary>
    <TestCase("xx", "10:30", "P3", "S1", "", "Invalid Start Time")>
    <TestCase("09:30", "10:00", "P1", "S1", "", "Patient has already registered")>
    <TestCase("09:30", "10:00", "P3", "S1", "R1", "Unavailable Room")>
    <TestCase("10:00", "10:30", "P3", "", "", "Staff ID cannot be found")>
    <TestCase("10:00", "10:30", "P3", "S9", "", "CMP's registration number cannot cannot be found")>
    <TestCase("12:00", "12:30", "P3", "S1", "", "Unavailable timeslot")>
    Public Sub bInsertReg_refuses_with_its_message_and_saves_nothing(ByVal psStart As String, ByVal psEnd As String, ByVal psPatID As String,
                                                                     ByVal psStaffID As String, ByVal psRoomID As String, ByVal psMessage As String)
        load(True)
        ' Both grids are painted so that the room and slot checks can see the seed bookings.
        reg.refreshTimeTable(True)
        reg.refreshRoomTable()
        Dim lCount As Long = registrationCount()
        Assert.That(reg.bInsertReg(psPatID, psStaffID, "", at(psStart), at(psEnd), "", "", "", "1", True, psRoomID), [Is].False)
        ' Each refusal must leave the number of registrations unchanged.
        Assert.That(registrationCount(), [Is].EqualTo(lCount))
        Assert.That(Shown, Has.Some.EndsWith(psMessage))
    End Sub

    <Test> Public Sub bInsertReg_refuses_a_duplicate_booked_from_elsewhere()
        load()
        addRegistration("REG-X", D.AddHours(10), D.AddHours(10.5))
        ' REG-X was never painted into the grid, yet the duplicate is expected to be refused.
        Assert.That(reg.bInsertReg("P3", "S1", "", at("10:00"), at("10:30"), "", "", "", "1"), [Is].False)
        Assert.That(scalar("SELECT COUNT(*) FROM registration WHERE pat_id = @p0", "P3"), [Is].EqualTo(1))
        Assert.That(Shown, Has.Some.EndsWith("Patient has already registered"))
    End Sub

    <Test> Public Sub bUpdateReg_status_10_keeps_a_no_show_and_refuses_a_status_past_3()
        ' Setting REG-B to status 4 puts it past 3 before the grid is loaded.
        exec("UPDATE registration SET regStatus_id = 4 WHERE reg_id = @p0", "REG-B")
        load()
        ' Before the first refresh REG-A is found only through the edit row.
        reg.setEditPatient("REG-A")
        grdTimeTable.CurrentCell = cell(grdTimeTable, "S1", "09:00")
        ' Status "10" with empty times is expected to store regStatus_id 10 with reg_status 0 and
        ' to paint the cell in CancelColor.
        Assert.That(reg.bUpdateReg("REG-A", "S1", "陳醫師", "", "", "10", "1", "Clerk", "1"), [Is].True)
        Assert.That(scalar("SELECT CONCAT(regStatus_id, '/', reg_status) FROM registration WHERE reg_id = @p0", "REG-A"), [Is].EqualTo("10/0"))
        Assert.That(cell(grdTimeTable, "S1", "09:00").Style.BackColor, [Is].EqualTo(lblStatus(6).BackColor))
        ' A registration already at status 4 is refused and its stored status stays 4.
        Assert.That(reg.bUpdateReg("REG-B", "S2", "李醫師", "", "", "2", "1", "Clerk", "1"), [Is].False)
        Assert.That(scalar("SELECT regStatus_id FROM registration WHERE reg_id = @p0", "REG-B"), [Is].EqualTo(4))
    End Sub

    <Test> Public Sub refreshTimeTable_moves_a_changed_registration_and_clears_a_deleted_one()
        load()
        addRegistration("REG-C", D.AddHours(9), D.AddHours(9.5))
        reg.refreshTimeTable()
        exec("UPDATE registration SET reg_start_time = @p0, reg_end_time = @p1 WHERE reg_id = @p2", D.AddHours(11), D.AddHours(11.5), "REG-A")
        exec("DELETE FROM registration WHERE reg_id = @p0", "REG-C")
        reg.refreshTimeTable()
        Assert.That(slotsOf(grdTimeTable, "REG-A"), [Is].EqualTo("11:00"))
        Assert.That(slotsOf(grdTimeTable, "REG-C"), [Is].Empty)
        ' The extra row from the deleted REG-C is removed, bringing the grid back to 17 rows.
        Assert.That(grdTimeTable.RowCount, [Is].EqualTo(17))
    End Sub

    <Test> Public Sub refreshCMPSchedule_in_TTB_mode_keeps_an_all_day_rest_column_grey()
        ' In TTB mode 1, S3's all-day rest keeps its column, with every slot marked.
        exec("UPDATE general_setting SET genSet_val = @p0 WHERE genSet_name = @p1", "1", "ttb_mode")
        load(True)
        reg.refreshCMPSchedule(D, "1")
        Assert.That(grdTimeTable.Columns.Contains("S3"), [Is].True)
        Assert.That(cell(grdTimeTable, "S3", "16:30").ErrorText, [Is].EqualTo("CMPREST"))
    End Sub

    <Test> Public Sub bTimeTableHasChange_when_a_practitioner_is_swapped_for_another()
        reg.fetchData(D, "1")
        ' S4 leaves location 1 and S5 joins, so the number stays four. The change must be found by
        ' the staff ids, not by the count.
        exec("UPDATE cmp_schedule SET cmpSchedule_location_id = 2 WHERE staff_id = @p0", "S4")
        exec("INSERT INTO staff VALUES (@p0, @p1, @p1, @p2, @p3, 5)", "S5", "蘇醫師", "Dr So", "C005")
        exec("INSERT INTO cmp_schedule (staff_id, cmpSchedule_location_id, cmpSchedule_all) VALUES (@p0, 1, @p1)", "S5", "1")
        Assert.That(reg.bTimeTableHasChange("1", D), [Is].True)
    End Sub

    <Test> Public Sub generateTimeTable_without_schedule_or_practitioner_says_so()
        ' With no practitioner schedule, building fails with "No CMP data". With no slot schedule,
        ' it also fails and ScheExist turns False.
        exec("DELETE FROM cmp_schedule")
        reg.fetchData(D, "1")
        Assert.That(reg.generateTimeTable(False), [Is].False)
        Assert.That(Shown, Has.Some.EndsWith("No CMP data"))
        exec("DELETE FROM schedule")
        reg.fetchData(D, "1")
        Assert.That(reg.generateTimeTable(False), [Is].False)
        Assert.That(reg.ScheExist, [Is].False)
    End Sub

    <Test> Public Sub refreshPrintTimeTable_decrypts_the_names_without_the_room_flag()
        reg.fetchData(D, "1")
        ' dvCMPSche is called before the print table is built, and the names are expected
        ' decrypted without the room flag.
        reg.dvCMPSche("1", D)
        Dim dt As DataTable = reg.generatePrintTimeTable(0, D)
        reg.refreshPrintTimeTable()
        Assert.That(dt.Select("sche_time_slot = '09:00'")(0)("Dr Chan"), [Is].EqualTo("Chan Siu Ming"))
    End Sub

    <Test> Public Sub countAge_statuses()
        ' A birthday one day ahead gives 29. A birth year of 1850 gives age 0 with status 1, and a
        ' future date gives -2 with status 2.
        Assert.That(reg.countAge(Today.AddYears(-30).AddDays(1)).Take(2), [Is].EqualTo({29, 0}))
        Assert.That(reg.countAge(#1/1/1850#).Take(2), [Is].EqualTo({0, 1}))
        Assert.That(reg.countAge(Today.AddYears(2)).Take(2), [Is].EqualTo({-2, 2}))
    End Sub

    <Test> Public Sub a_failed_query_is_logged()
        Dim sLog As String = DLL_Error_Log.clsErrorLog.LogFile
        ' Deleting the log first means the file checked below holds only this call's entry.
        If IO.File.Exists(sLog) Then IO.File.Delete(sLog)
        ' "no date" cannot be converted, so the call returns Nothing and writes the exception type
        ' to the log.
        Assert.That(reg.fetchIncomingReg("P1", "no date"), [Is].Null)
        Assert.That(IO.File.ReadAllText(sLog), [Does].Contain("InvalidCastException"))
    End Sub
End Class
