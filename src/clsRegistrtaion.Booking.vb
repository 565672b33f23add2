' Validates appointment registrations entered on a form, saves them, and redraws the form's
' timetable grid. The scheduled insert and the update follow one path. First they turn the time
' strings into a single yyyy/MM/dd HH:mm:ss text form. Then they run a chain of checks (patient
' overlap, room use, staff CMP code lookup in dbCMP, staff rest time, duplicate count) and pass
' SQL built by clsSQL to a DLL_Connection.clsDB that is disposed in Finally. A rejected input
' shows a message in the language held in msLang, falling back to the tc text for any other value,
' and returns False. Unexpected exceptions are sent to EL.errLog. The non-scheduled insert skips
' the overlap checks and the grid refresh.
Partial Public Class clsRegistrtaion

    Public Function bInsertReg(ByVal psPatID As String, ByVal psStaffID As String, ByVal psCMP As String,
                               ByVal psStart As String, ByVal psEnd As String, ByVal psRegStaff As String, ByVal psRegStaffSc As String, ByVal psRegStaffEn As String,
                               Optional ByVal psLocationID As String = "", Optional ByVal pbType As Boolean = False, Optional ByVal psRoomID As String = "") As Boolean
        Dim db As New DLL_Connection.clsDB
        Dim sRegID As String = ""
        Dim sStart As String = ""
        Dim sEnd As String = ""
        Dim sCMPCode As String = ""

        Try

            ' Only the Boolean from TryParse is used: Now is a read-only property, so the parsed
            ' value lands in a temporary copy and is dropped. CDate then parses the same string
            ' again.
            If DateTime.TryParse(psStart, Now) = True Then
                ' HH is the 24-hour clock and seconds are always written, so 9:05 PM becomes
                ' 21:05:00 in the time part. Both bounds reach the checks and the SQL in the same
                ' fixed-width form.
                sStart = CDate(psStart).ToString("yyyy/MM/dd HH:mm:ss")
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("開始時間錯誤", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("开始时间错误", MsgBoxStyle.Critical, "错误")
                    Case "en"
                        MsgBox("Invalid Start Time", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("開始時間錯誤", MsgBoxStyle.Critical, "錯誤")
                End Select
                Return False
            End If

            If DateTime.TryParse(psEnd, Now) = True Then
                sEnd = CDate(psEnd).ToString("yyyy/MM/dd HH:mm:ss")
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("結束時間錯誤", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("结束时间错误", MsgBoxStyle.Critical, "错误")
                    Case "en"
                        MsgBox("Invalid End Time", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("結束時間錯誤", MsgBoxStyle.Critical, "錯誤")
                End Select
                Return False
            End If

            ' The checks run in this order and stop at the first False. This method shows no
            ' message of its own for them. The empty last argument is the slot where bUpdateReg
            ' passes the registration's own ID.
            If bPatientReg(sStart, sEnd, psPatID, "") = False Then
                Return False
            End If
            ' An empty room ID skips the room check entirely.
            If psRoomID <> "" Then
                If bRoomUsed(sStart, sEnd, psRoomID, "") = False Then
                    Return False
                End If
            End If



            ' The staff ID is tested only after the patient and room checks, so an empty staff ID
            ' still runs those checks first.
            If psStaffID = "" Then
                Select Case msLang
                    Case "tc"
                        MsgBox("找不到職員編號", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("找不到职员编号", MsgBoxStyle.Critical, "错误")
                    Case "en"
                        MsgBox("Staff ID cannot be found", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("找不到職員編號", MsgBoxStyle.Critical, "錯誤")
                End Select
                Return False
            End If


            ' The filter runs twice: once to test for a match and once to read it. With several
            ' rows for one staff ID, the first row's trimmed staff_cmp_code is used. With no row,
            ' the registration is refused.
            If dbCMP.DataTable.Select("staff_id = '" & psStaffID & "'").Length > 0 Then
                sCMPCode = dbCMP.DataTable.Select("staff_id = '" & psStaffID & "'")(0).Item("staff_cmp_code").ToString.Trim
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("找不到醫師註冊編號", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("找不到医师注册编号", MsgBoxStyle.Critical, "错误")
                    Case "en"
                        MsgBox("CMP's registration number cannot cannot be found", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("找不到醫師註冊編號", MsgBoxStyle.Critical, "錯誤")
                End Select
                Return False
            End If

            ' Rest time is checked only once a CMP code has been found for the staff member.
            If bRestTime(sStart, sEnd, psStaffID) = False Then
                Return False
            End If


            ' A count of 0 lets the insert go ahead; any other count is treated as "already
            ' registered". As with bPatientReg, the last argument is empty here, while bUpdateReg
            ' passes the registration ID.
            If db.sExReader(clsSQL.countExist(psPatID, sStart, sEnd, psLocationID, psRoomID, ""), "COUNTExist") = 0 Then
                'Generate Reg ID
                sRegID = generateRegID()
                'Get Staff Name
                Dim sStaffNameSC As String = ""
                Dim sStaffNameEN As String = ""
                ' This is the same filter that matched in the CMP lookup, so the names come from
                ' the same first row. The empty defaults remain only if no row matches.
                Dim drStaff() = dbCMP.DataTable.Select("staff_id = '" & psStaffID & "'")
                If drStaff.Length > 0 Then
                    sStaffNameSC = drStaff(0).Item("staff_name_sc").ToString.Trim
                    sStaffNameEN = drStaff(0).Item("staff_name_en").ToString.Trim
                End If
                ' AndAlso short-circuits, so an empty ID from generateRegID never reaches the
                ' database and falls through to the Save Failed message.
                If Not String.IsNullOrEmpty(sRegID) AndAlso db.bExNonQuery(clsSQL.insertReg(sRegID, psPatID, psStaffID, psCMP, sStaffNameSC, sStaffNameEN, sCMPCode, psRegStaff, psRegStaffSc, psRegStaffEn, sStart, sEnd, psLocationID, psRoomID), True, "", "tcma") = True Then
                    ' The grids are redrawn only after the insert has succeeded. The room table is
                    ' reloaded only when pbType is True.
                    refreshTimeTable(pbType)
                    If pbType Then
                        refreshRoomTable()
                    End If


                    ' This runs after the insert has been saved; a grid with no current cell is
                    ' left as it is.
                    If grdTimeTable.CurrentCell IsNot Nothing Then grdTimeTable.CurrentCell = grdTimeTable(grdTimeTable.CurrentCell.ColumnIndex, grdTimeTable.CurrentCell.RowIndex)
                    ' True is returned only on this path, after the save, the refresh and the
                    ' refocus.
                    grdTimeTable.Focus()
                    Return True
                Else
                    Select Case msLang
                        Case "tc"
                            MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                        Case "sc"
                            MsgBox("储存失败", MsgBoxStyle.Critical, "错误")
                        Case "en"
                            MsgBox("Save Failed", MsgBoxStyle.Critical, "Error")
                        Case Else
                            MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                    End Select
                    Return False
                End If
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("病人已經掛號", MsgBoxStyle.Information, "提示")
                    Case "sc"
                        MsgBox("病人已经挂号", MsgBoxStyle.Information, "提示")
                    Case "en"
                        MsgBox("Patient has already registered", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("病人已經掛號", MsgBoxStyle.Information, "提示")
                End Select
                Return False
            End If
        Catch ex As Exception
            ' An exception thrown by the refresh or grid code after a successful insert also lands
            ' here. So a False result does not prove that nothing was saved.
            EL.errLog(ex, "")
            Return False
        Finally
            ' Runs on every exit, including each early Return, so the connection object is
            ' disposed whichever check fails.
            db.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Saves a registration without the scheduling checks. There is no patient overlap, room, rest
    ''' time or duplicate count check. The CMP code comes from the caller instead of dbCMP, and the
    ''' grid is not refreshed. Only the start time is validated, using the same parsing and format
    ''' as bInsertReg.
    ''' </summary>
    Public Function bInsertNonScheduleReg(ByVal psPatID As String, ByVal psStaffID As String, ByVal psCMP As String, ByVal psCMPCode As String, ByVal psStart As String, ByVal psEnd As String, ByVal psRegStaff As String, ByVal psRegStaffSc As String, ByVal psRegStaffEn As String) As Boolean
        Dim db As New DLL_Connection.clsDB
        Dim sStart As String = ""
        Dim sEnd As String = ""

        Try

            If DateTime.TryParse(psStart, Now) = True Then
                sStart = CDate(psStart).ToString("yyyy/MM/dd HH:mm:ss")
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("開始時間錯誤", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("开始时间错误", MsgBoxStyle.Critical, "错误")
                    Case "en"
                        MsgBox("Invalid Start Time", MsgBoxStyle.Critical, "Information")
                    Case Else
                        MsgBox("開始時間錯誤", MsgBoxStyle.Critical, "錯誤")
                End Select
                Return False
            End If


            dvCMP(False, "")
            'Generate Reg ID
            Dim sRegID As String = generateRegID()
            'Get Staff Name
            Dim sStaffNameSC As String = ""
            Dim sStaffNameEN As String = ""
            ' Unlike bInsertReg, a staff ID with no row in dbCMP is not refused. The registration
            ' is written with empty staff names.
            Dim drStaff() = dbCMP.DataTable.Select("staff_id = '" & psStaffID & "'")
            If drStaff.Length > 0 Then
                sStaffNameSC = drStaff(0).Item("staff_name_sc").ToString.Trim
                sStaffNameEN = drStaff(0).Item("staff_name_en").ToString.Trim
            End If
            ' The last argument is an empty string rather than an end time. On success the method
            ' returns at once, leaving the timetable as it was.
            If Not String.IsNullOrEmpty(sRegID) AndAlso db.bExNonQuery(clsSQL.insertNonScheduleReg(sRegID, psPatID, psStaffID, psCMP, sStaffNameSC, sStaffNameEN, psCMPCode, psRegStaff, psRegStaffSc, psRegStaffEn, sStart, ""), True, "", "tcma") = True Then
                Return True
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("储存失败", MsgBoxStyle.Critical, "错误")
                    Case "en"
                        MsgBox("Save Failed", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                End Select
                Return False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        Finally
            db.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Despite the b prefix, this returns the registration's regStatus_id as an Integer. Quotes in
    ''' the ID are doubled so they cannot end the SQL literal. An empty reader result maps to 0. Any
    ''' other value goes through CInt, and since there is no Try here, a non-numeric value throws to
    ''' the caller.
    ''' </summary>
    Public Function bGetRegStatus(ByVal psRegID As String) As Integer
        Dim db As New DLL_Connection.clsDB
        Dim sRegStatus As String = ""
        sRegStatus = db.sExReader("SELECT * FROM tcma.registration WHERE reg_id = '" & Replace(psRegID, "'", "''") & "'", "regStatus_id").ToString
        If sRegStatus = "" Then
            Return 0
        Else
            Return CInt(sRegStatus)
        End If
    End Function
    ''' <summary>
    ''' Edits an existing registration. The registration row is found in dtReg, or else in
    ''' drEditPat. The staff and CMP code checks match bInsertReg. An empty psRegStatus runs the
    ''' full scheduling checks. A non-empty psRegStatus instead applies status rules based on the
    ''' stored regStatus_id. After a successful update the grids are refreshed as after an insert.
    ''' </summary>
    Public Function bUpdateReg(ByVal psRegID As String, ByVal psStaffID As String, ByVal psCMP As String, ByVal psStart As String, ByVal psEnd As String, ByVal psRegStatus As String, ByVal psStatus As String, ByVal psRegStaff As String,
                               Optional ByVal psLocationID As String = "", Optional ByVal pbType As Boolean = False, Optional ByVal psRoomID As String = "") As Boolean
        Dim db As New DLL_Connection.clsDB
        Dim sStart As String = ""
        Dim sEnd As String = ""
        Dim drReg() As DataRow
        Dim sPatID As String = ""
        Dim sCMPCode As String = ""

        Try
            ' An empty start skips parsing and leaves sStart empty. That empty string is then
            ' passed to the checks and to updateReg as is.
            If psStart <> "" Then
                If DateTime.TryParse(psStart, Now) = True Then
                    sStart = CDate(psStart).ToString("yyyy/MM/dd HH:mm:ss")
                Else
                    Select Case msLang
                        Case "tc"
                            MsgBox("開始時間錯誤", MsgBoxStyle.Critical, "錯誤")
                        Case "sc"
                            MsgBox("开始时间错误", MsgBoxStyle.Critical, "错误")
                        Case "en"
                            MsgBox("Invalid Start Time", MsgBoxStyle.Critical, "Information")
                        Case Else
                            MsgBox("開始時間錯誤", MsgBoxStyle.Critical, "錯誤")
                    End Select
                    Return False
                End If
            End If

            If psEnd <> "" Then
                If DateTime.TryParse(psEnd, Now) = True Then
                    sEnd = CDate(psEnd).ToString("yyyy/MM/dd HH:mm:ss")
                Else
                    Select Case msLang
                        Case "tc"
                            MsgBox("結束時間錯誤", MsgBoxStyle.Critical, "錯誤")
                        Case "sc"
                            MsgBox("结束时间错误", MsgBoxStyle.Critical, "错误")
                        Case "en"
                            MsgBox("Invalid End Time", MsgBoxStyle.Critical, "Error")
                        Case Else
                            MsgBox("結束時間錯誤", MsgBoxStyle.Critical, "錯誤")
                    End Select
                    Return False
                End If
            End If

            ' The patient ID is taken from the row in the form's registration table. The
            ' registration's current status is read from the same row further down.
            drReg = dtReg.Select("reg_id = '" & psRegID & "'")
            If drReg.Length > 0 Then
                sPatID = drReg(0).Item("pat_id").ToString
            Else
                ' The ItemArray length test keeps an empty drEditPat from being read. Wrapping
                ' drEditPat in a one-element array lets the status rules below read drReg(0) the
                ' same way whichever source matched.
                If drEditPat.ItemArray.Length > 0 AndAlso drEditPat.Item("reg_id").ToString = psRegID Then
                    sPatID = drEditPat.Item("pat_id").ToString
                    drReg = New DataRow() {drEditPat}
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
                    Return False
                End If
            End If

            If psStaffID = "" Then
                Select Case msLang
                    Case "tc"
                        MsgBox("找不到職員編號", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("找不到职员编号", MsgBoxStyle.Critical, "错误")
                    Case "en"
                        MsgBox("Staff ID cannot be found", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("找不到職員編號", MsgBoxStyle.Critical, "錯誤")
                End Select
                Return False
            End If

            If dbCMP.DataTable.Select("staff_id = '" & psStaffID & "'").Length > 0 Then
                sCMPCode = dbCMP.DataTable.Select("staff_id = '" & psStaffID & "'")(0).Item("staff_cmp_code").ToString.Trim
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("找不到醫師註冊編號", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("找不到医师注册编号", MsgBoxStyle.Critical, "错误")
                    Case "en"
                        MsgBox("CMP's registration Number cannot be found", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("找不到醫師註冊編號", MsgBoxStyle.Critical, "錯誤")
                End Select
                Return False
            End If

            'Check Patient same time registration
            If psRegStatus = "" Then
                If bPatientReg(sStart, sEnd, sPatID, psRegID) = False Then
                    Return False
                End If
                If psRoomID <> "" Then
                    If bRoomUsed(sStart, sEnd, psRoomID, psRegID) = False Then
                        Return False
                    End If
                End If
                'Check Staff Rest Time
                If bRestTime(sStart, sEnd, psStaffID) = False Then
                    Return False
                End If

                'Check Same Date Same Time same location Same Room
                If db.sExReader(clsSQL.countExist(sPatID, sStart, sEnd, psLocationID, psRoomID, psRegID), "COUNTExist") > 0 Then
                    Select Case msLang
                        Case "tc"
                            MsgBox("病人已經掛號", MsgBoxStyle.Information, "提示")
                        Case "sc"
                            MsgBox("病人已经挂号", MsgBoxStyle.Information, "提示")
                        Case "en"
                            MsgBox("Patient has already registered", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("病人已經掛號", MsgBoxStyle.Information, "提示")
                    End Select
                    Return False
                End If
            Else
                'Already check in => change to no show (do not delete)
                If psRegStatus = 10 Then
                    ' drReg(0) is the registration from dtReg or drEditPat. The status strings
                    ' are compared as numbers, so a new status of 10 with a stored status of 3 or
                    ' less sets psStatus to 0.
                    If drReg(0).Item("regStatus_id").ToString <= 3 Then
                        psStatus = 0
                    End If
                Else
                    ' For any new status other than 10, a stored status above 3 is refused. For
                    ' example, stored 4 refuses, while stored 2 goes on with psStatus unchanged.
                    If drReg(0).Item("regStatus_id").ToString > 3 Then
                        Select Case msLang
                            Case "tc"
                                MsgBox("病人已經掛號", MsgBoxStyle.Information, "提示")
                            Case "sc"
                                MsgBox("病人已经挂号", MsgBoxStyle.Information, "提示")
                            Case "en"
                                MsgBox("Patient has already registered", MsgBoxStyle.Exclamation, "Information")
                            Case Else
                                MsgBox("病人已經掛號", MsgBoxStyle.Information, "提示")
                        End Select
                        Return False
                    End If
                End If

            End If

            'Get Staff Name
            Dim sStaffNameSC As String = ""
            Dim sStaffNameEN As String = ""
            Dim drStaff() = dbCMP.DataTable.Select("staff_id = '" & psStaffID & "'")
            If drStaff.Length > 0 Then
                sStaffNameSC = drStaff(0).Item("staff_name_sc").ToString.Trim
                sStaffNameEN = drStaff(0).Item("staff_name_en").ToString.Trim
            End If

            ' psStatus reaches the update either as the caller's value or as 0, the value the
            ' status-10 rule sets.
            If db.bExNonQuery(clsSQL.updateReg(psRegID, psStaffID, psCMP, sStaffNameSC, sStaffNameEN, sCMPCode, psRegStaff, sStart, sEnd, psRegStatus, psStatus, psLocationID, psRoomID), True, "", "tcma") = False Then
                Select Case msLang
                    Case "tc"
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("储存失败", MsgBoxStyle.Critical, "错误")
                    Case "en"
                        MsgBox("Save Failed", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                End Select
                Return False
            End If

            ' These refresh steps are reached only after updateReg succeeded. Any failed check or
            ' save has already returned False.
            refreshTimeTable(pbType)
            If pbType Then
                refreshRoomTable()
            End If

            ' As after an insert, a grid with no current cell is left as it is.
            If grdTimeTable.CurrentCell IsNot Nothing Then grdTimeTable.CurrentCell = grdTimeTable(grdTimeTable.CurrentCell.ColumnIndex, grdTimeTable.CurrentCell.RowIndex)
            grdTimeTable.Focus()
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        Finally
            db.Dispose()
        End Try

    End Function

End Class
