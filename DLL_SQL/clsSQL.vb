Imports MySqlConnector

''' <summary>
''' The queries of the registration screen on the tcma schema (src/tcma.sql), each a command that
''' takes its values as parameters. An empty location, room or registration id matches every one.
''' Times of day come back as "HH:mm" text and registration times as "yyyy/MM/dd HH:mm:ss" text,
''' the forms that the registration class compares and parses.
''' </summary>
Public Class clsSQL
    Public Function fetchGeneralSetting() As MySqlCommand
        Return command("SELECT genSet_name, genSet_val FROM general_setting")
    End Function

    Public Function fetchLocation() As MySqlCommand
        Return command("SELECT location_id, location_name FROM location ORDER BY location_id")
    End Function

    Public Function fetchRoom(ByVal psLocationID As String) As MySqlCommand
        Return command("SELECT room_id, room_name, room_location_id FROM room WHERE (@loc = '' OR room_location_id = @loc) ORDER BY room_id",
                       "@loc", psLocationID)
    End Function

    ''' <summary>Every practitioner's schedule, in the practitioners' set order.</summary>
    Public Function fetchCMPSchedule() As MySqlCommand
        Return command("SELECT c.staff_id, c.cmpSchedule_location_id, DATE_FORMAT(c.cmpSchedule_start_time, '%Y/%m/%d') AS cmpSchedule_start_time, " &
                       "DATE_FORMAT(c.cmpSchedule_end_time, '%Y/%m/%d') AS cmpSchedule_end_time, c.cmpSchedule_all, c.cmpSchedule_sun, c.cmpSchedule_mon, " &
                       "c.cmpSchedule_tue, c.cmpSchedule_wed, c.cmpSchedule_thu, c.cmpSchedule_fri, c.cmpSchedule_sat " &
                       "FROM cmp_schedule c JOIN staff s ON s.staff_id = c.staff_id ORDER BY s.staff_cmp_order, s.staff_id, c.cmpSchedule_id")
    End Function

    Public Function fetchVisitedCount(ByVal psPatID As String) As MySqlCommand
        Return command("SELECT COUNT(*) AS visited_count FROM registration WHERE pat_id = @pat AND reg_status = 1 AND regStatus_id <> 10 AND reg_start_time <= NOW()",
                       "@pat", psPatID)
    End Function

    ''' <summary>The patient's row, its pay group names NULL (read as "") where it has none.</summary>
    Public Function fetchPayGrp(ByVal psPatID As String) As MySqlCommand
        Return command("SELECT g.payGrp_item_name_tc, g.payGrp_item_name_sc, g.payGrp_item_name_en FROM patient p " &
                       "LEFT JOIN pay_group g ON g.payGrp_id = p.pat_payGrp_id WHERE p.pat_id = @pat", "@pat", psPatID)
    End Function

    ''' <summary>
    ''' The day's registrations with the patients' names and HKID still encrypted: the caller
    ''' decrypts them with psDecryptCode. A walk-in with no end time ends at its start. This schema
    ''' has no registration_queue, so pbGetNewReg changes nothing.
    ''' </summary>
    Public Function fetchReg(ByVal pdtReg As Date, ByVal psDecryptCode As String, ByVal psLocationID As String, ByVal pbGetNewReg As Boolean) As MySqlCommand
        Return command("SELECT r.reg_id, r.pat_id, r.staff_id, r.reg_cmp_name_tc, r.reg_cmp_name_sc, r.reg_cmp_name_en, r.reg_cmp_code, " &
                       "r.reg_staff_name_tc, r.reg_staff_name_sc, r.reg_staff_name_en, DATE_FORMAT(r.reg_start_time, '%Y/%m/%d %H:%i:%s') AS reg_start_time, " &
                       "DATE_FORMAT(COALESCE(r.reg_end_time, r.reg_start_time), '%Y/%m/%d %H:%i:%s') AS reg_end_time, r.regStatus_id, r.reg_status, " &
                       "r.reg_prepaid, r.reg_location_id, p.pat_chi_name, p.pat_eng_name, p.pat_hkid, r.reg_update_staff, m.room_name, r.room_id " &
                       "FROM registration r JOIN patient p ON p.pat_id = r.pat_id LEFT JOIN room m ON m.room_id = r.room_id " &
                       "WHERE r.reg_start_time >= @day AND r.reg_start_time < @day + INTERVAL 1 DAY AND (@loc = '' OR r.reg_location_id = @loc) " &
                       "ORDER BY r.reg_start_time, r.reg_id", "@day", pdtReg.Date, "@loc", psLocationID)
    End Function

    ''' <summary>The schedule rows of pdtReg's weekday (schedule_weekday 0 = Sunday to 6 = Saturday).</summary>
    Public Function fetchSche(ByVal pdtReg As Date, ByVal psLocationID As String) As MySqlCommand
        Return command("SELECT schedule_location_id, schedule_weekday, schedule_am_duty, TIME_FORMAT(schedule_am_start_time, '%H:%i') AS schedule_am_start_time, " &
                       "TIME_FORMAT(schedule_am_end_time, '%H:%i') AS schedule_am_end_time, schedule_pm_duty, TIME_FORMAT(schedule_pm_start_time, '%H:%i') AS schedule_pm_start_time, " &
                       "TIME_FORMAT(schedule_pm_end_time, '%H:%i') AS schedule_pm_end_time, schedule_night_duty, TIME_FORMAT(schedule_night_start_time, '%H:%i') AS schedule_night_start_time, " &
                       "TIME_FORMAT(schedule_night_end_time, '%H:%i') AS schedule_night_end_time, schedule_period FROM schedule " &
                       "WHERE schedule_weekday = @weekday AND (@loc = '' OR schedule_location_id = @loc) ORDER BY schedule_location_id",
                       "@weekday", CInt(pdtReg.DayOfWeek), "@loc", psLocationID)
    End Function

    ''' <summary>The practitioners (staff with a CMP code), at a location those with a schedule there.</summary>
    Public Function fetchCMP(ByVal pbGetCmpOrder As Boolean, ByVal psLocationID As String) As MySqlCommand
        Return command("SELECT staff_id, staff_name_tc, staff_name_sc, staff_name_en, staff_cmp_code FROM staff WHERE staff_cmp_code <> '' " &
                       "AND (@loc = '' OR staff_id IN (SELECT staff_id FROM cmp_schedule WHERE cmpSchedule_location_id = @loc)) " &
                       IIf(pbGetCmpOrder, "ORDER BY staff_cmp_order, staff_id", "ORDER BY staff_id"), "@loc", psLocationID)
    End Function

    ''' <summary>How many other active registrations the patient holds at the same start and end, location and room.</summary>
    Public Function countExist(ByVal psPatID As String, ByVal psStart As String, ByVal psEnd As String, ByVal psLocationID As String, ByVal psRoomID As String, ByVal psRegID As String) As MySqlCommand
        Return command("SELECT COUNT(*) AS COUNTExist FROM registration WHERE pat_id = @pat AND reg_start_time = @start AND reg_end_time = @end " &
                       "AND (@loc = '' OR reg_location_id = @loc) AND (@room = '' OR room_id = @room) AND reg_id <> @reg AND reg_status = 1 AND regStatus_id <> 10",
                       "@pat", psPatID, "@start", toDate(psStart), "@end", toDate(psEnd), "@loc", psLocationID, "@room", psRoomID, "@reg", psRegID)
    End Function

    ''' <summary>A new registration, status 1; an empty end time is stored as none.</summary>
    Public Function insertReg(ByVal psRegID As String, ByVal psPatID As String, ByVal psStaffID As String, ByVal psCMPNameTc As String, ByVal psCMPNameSc As String,
                              ByVal psCMPNameEn As String, ByVal psCMPCode As String, ByVal psRegStaff As String, ByVal psRegStaffSc As String, ByVal psRegStaffEn As String,
                              ByVal psStart As String, ByVal psEnd As String, ByVal psLocationID As String, ByVal psRoomID As String) As MySqlCommand
        Return command("INSERT INTO registration (reg_id, pat_id, staff_id, reg_cmp_name_tc, reg_cmp_name_sc, reg_cmp_name_en, reg_cmp_code, reg_staff_name_tc, " &
                       "reg_staff_name_sc, reg_staff_name_en, reg_start_time, reg_end_time, reg_location_id, room_id) " &
                       "VALUES (@reg, @pat, @staff, @cmpTc, @cmpSc, @cmpEn, @cmpCode, @regStaff, @regStaffSc, @regStaffEn, @start, @end, @loc, @room)",
                       "@reg", psRegID, "@pat", psPatID, "@staff", psStaffID, "@cmpTc", psCMPNameTc, "@cmpSc", psCMPNameSc, "@cmpEn", psCMPNameEn,
                       "@cmpCode", psCMPCode, "@regStaff", psRegStaff, "@regStaffSc", psRegStaffSc, "@regStaffEn", psRegStaffEn,
                       "@start", toDate(psStart), "@end", toDate(psEnd), "@loc", psLocationID, "@room", psRoomID)
    End Function

    ''' <summary>A walk-in registration: no location and no room.</summary>
    Public Function insertNonScheduleReg(ByVal psRegID As String, ByVal psPatID As String, ByVal psStaffID As String, ByVal psCMPNameTc As String, ByVal psCMPNameSc As String,
                                         ByVal psCMPNameEn As String, ByVal psCMPCode As String, ByVal psRegStaff As String, ByVal psRegStaffSc As String,
                                         ByVal psRegStaffEn As String, ByVal psStart As String, ByVal psEnd As String) As MySqlCommand
        Return insertReg(psRegID, psPatID, psStaffID, psCMPNameTc, psCMPNameSc, psCMPNameEn, psCMPCode, psRegStaff, psRegStaffSc, psRegStaffEn, psStart, psEnd, "", "")
    End Function

    ''' <summary>Changes a registration; an empty time, status, location or room keeps the stored one.</summary>
    Public Function updateReg(ByVal psRegID As String, ByVal psStaffID As String, ByVal psCMPNameTc As String, ByVal psCMPNameSc As String, ByVal psCMPNameEn As String,
                              ByVal psCMPCode As String, ByVal psUpdateStaff As String, ByVal psStart As String, ByVal psEnd As String, ByVal psRegStatus As String,
                              ByVal psStatus As String, ByVal psLocationID As String, ByVal psRoomID As String) As MySqlCommand
        Return command("UPDATE registration SET staff_id = @staff, reg_cmp_name_tc = @cmpTc, reg_cmp_name_sc = @cmpSc, reg_cmp_name_en = @cmpEn, " &
                       "reg_cmp_code = @cmpCode, reg_update_staff = @updateStaff, reg_start_time = COALESCE(@start, reg_start_time), " &
                       "reg_end_time = COALESCE(@end, reg_end_time), regStatus_id = COALESCE(NULLIF(@regStatus, ''), regStatus_id), " &
                       "reg_status = COALESCE(NULLIF(@status, ''), reg_status), reg_location_id = COALESCE(NULLIF(@loc, ''), reg_location_id), " &
                       "room_id = COALESCE(NULLIF(@room, ''), room_id) WHERE reg_id = @reg",
                       "@reg", psRegID, "@staff", psStaffID, "@cmpTc", psCMPNameTc, "@cmpSc", psCMPNameSc, "@cmpEn", psCMPNameEn, "@cmpCode", psCMPCode,
                       "@updateStaff", psUpdateStaff, "@start", toDate(psStart), "@end", toDate(psEnd), "@regStatus", psRegStatus, "@status", psStatus,
                       "@loc", psLocationID, "@room", psRoomID)
    End Function

    ''' <summary>Sets a general setting's value; psUpdateStaff is not stored by this schema.</summary>
    Public Function updateGenSet(ByVal psName As String, ByVal psValue As String, ByVal psUpdateStaff As String) As MySqlCommand
        Return command("UPDATE general_setting SET genSet_val = @val WHERE genSet_name = @name", "@val", psValue, "@name", psName)
    End Function

    ''' <summary>The patient's active registrations from the day after psDate on.</summary>
    Public Function fetchIncomingReg(ByVal psPatID As String, ByVal psDate As String) As MySqlCommand
        Return command("SELECT * FROM registration WHERE pat_id = @pat AND reg_start_time >= @next AND reg_status = 1 AND regStatus_id <> 10 ORDER BY reg_start_time",
                       "@pat", psPatID, "@next", CDate(psDate).Date.AddDays(1))
    End Function

    Public Function fetchSpecificCmpSchedule(ByVal psStaffID As String, ByVal psLocationID As String, ByVal psDate As String) As MySqlCommand
        Return command("SELECT * FROM cmp_schedule WHERE staff_id = @staff AND (@loc = '' OR cmpSchedule_location_id = @loc) " &
                       "AND (@day BETWEEN cmpSchedule_start_time AND cmpSchedule_end_time OR cmpSchedule_all = '1')",
                       "@staff", psStaffID, "@loc", psLocationID, "@day", CDate(psDate).Date)
    End Function

    ''' <summary>A command of psSQL with its parameters given as name, value, name, value...</summary>
    Private Function command(ByVal psSQL As String, ByVal ParamArray pParameters() As Object) As MySqlCommand
        Dim cmd As New MySqlCommand(psSQL)
        For i As Integer = 0 To pParameters.Length - 1 Step 2
            cmd.Parameters.AddWithValue(pParameters(i), pParameters(i + 1))
        Next
        Return cmd
    End Function

    ''' <summary>A "yyyy/MM/dd HH:mm:ss" time as a date value, or none when empty.</summary>
    Private Function toDate(ByVal psTime As String) As Object
        If String.IsNullOrEmpty(psTime) Then Return DBNull.Value
        Return CDate(psTime)
    End Function
End Class
