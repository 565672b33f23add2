Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports DLL_Connection
Imports DLL_Error_Log
Imports DLL_Others
Imports DLL_SQL
Partial Public Class clsRegistrtaion
#Region "method"
    ''' <summary>
    ''' Returns True only when the first dtReg row with this reg_id has reg_prepaid stored as the
    ''' text "1"; no matching row, any other value, or any exception raised while filtering all give
    ''' False.
    ''' </summary>
    Public Function hadPrepaid(ByVal psRegID As String) As Boolean
        Try
            Dim drRows() As DataRow = dtReg.Select("reg_id = '" & psRegID & "'")

            If drRows.Length > 0 Then
                If drRows(0).Item("reg_prepaid").ToString = "1" Then
                    Return True
                End If
            End If

            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the three patient fields in PatInfo with their AES_Decrypt results using
    ''' sDecryptCode. Each call acts on whatever the previous call left in those fields.
    ''' </summary>
    Public Sub DecryptPatientInfo(Optional ByVal pbType As Boolean = False)
        Try
            ' Passing True for pbType, or having no PatInfo loaded, leaves the fields untouched.
            If (Not pbType) AndAlso PatInfo IsNot Nothing Then
                PatInfo.Item("pat_chi_name") = clsOthers.AES_Decrypt(PatInfo.Item("pat_chi_name"), sDecryptCode)
                PatInfo.Item("pat_eng_name") = clsOthers.AES_Decrypt(PatInfo.Item("pat_eng_name"), sDecryptCode)
                PatInfo.Item("pat_hkid") = clsOthers.AES_Decrypt(PatInfo.Item("pat_hkid"), sDecryptCode)
            End If
        Catch ex As Exception
            ' Any failure is only logged, so fields decrypted before the failing one keep their
            ' new values.
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the status label colours and the practitioner colour list from the general
    ''' settings. Afterwards arrCMPColor has at least one entry per row in dbCMP.DataView, which
    ''' setCMPLabel indexes by row position.
    ''' </summary>
    Public Sub refreshLabelColor()
        Try
            Dim dbGS As New clsDB(clsSQL.fetchGeneralSetting())

            ' These six defaults stand, topped up below, whenever the stored practitioner colours
            ' are blank, and remain alone when a missing setting row throws before that.
            arrCMPColor.Clear()
            arrCMPColor.Add(Color.LightBlue)
            arrCMPColor.Add(Color.LightCoral)
            arrCMPColor.Add(Color.LightPink)
            arrCMPColor.Add(Color.LightGoldenrodYellow)
            arrCMPColor.Add(Color.LightGray)
            arrCMPColor.Add(Color.LightGreen)
            With dbGS.DataTable
                If .Rows.Count > 0 Then
                    ' Both settings are semicolon-separated hex strings without the "#" prefix,
                    ' which is the format bUpdateColor writes. If either setting row is absent,
                    ' the (0) index throws and control goes straight to the log.
                    Dim sStatusColor() As String = Split(.Select("genSet_name = 'registration_status_color'")(0).Item("genSet_val").ToString.Trim, ";")
                    Dim sCMPColor() As String = Split(.Select("genSet_name = 'registration_cmp_color'")(0).Item("genSet_val").ToString.Trim, ";")

                    ' When the status setting is not blank it must hold at least seven entries in
                    ' label order. With fewer, the first missing index throws, and labels already
                    ' recoloured keep their new colour.
                    If sStatusColor(0) <> "" Then
                        lblCallColor.BackColor = ColorTranslator.FromHtml("#" & sStatusColor(0))
                        lblWaitColor.BackColor = ColorTranslator.FromHtml("#" & sStatusColor(1))
                        lblPayColor.BackColor = ColorTranslator.FromHtml("#" & sStatusColor(2))
                        lblDispenseColor.BackColor = ColorTranslator.FromHtml("#" & sStatusColor(3))
                        lblGetMedColor.BackColor = ColorTranslator.FromHtml("#" & sStatusColor(4))
                        lblFinishColor.BackColor = ColorTranslator.FromHtml("#" & sStatusColor(5))
                        lblCancelColor.BackColor = ColorTranslator.FromHtml("#" & sStatusColor(6))
                    End If
                    ' A non-blank practitioner setting replaces the defaults entirely, even when
                    ' it lists fewer than six colours.
                    If sCMPColor(0) <> "" Then
                        arrCMPColor.Clear()

                        For Each sColor As String In sCMPColor
                            arrCMPColor.Add(ColorTranslator.FromHtml("#" & sColor))
                        Next
                    End If

                    ' Adds one random colour per practitioner not yet covered. For example, 6
                    ' colours and 9 DataView rows add colours at indexes 6, 7 and 8. If the list
                    ' is already long enough, the loop does not run.
                    For i As Integer = arrCMPColor.Count To dbCMP.DataView.Count - 1
                        Randomize()

                        ' Rnd returns a value in [0,1), so 254 * Rnd() floored by Int gives each
                        ' channel a value from 0 to 253.
                        arrCMPColor.Add(Color.FromArgb(Int((253 - 0 + 1) * Rnd() + 0), Int((253 - 0 + 1) * Rnd() + 0), Int((253 - 0 + 1) * Rnd() + 0)))
                    Next
                End If
            End With
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Shows one page of practitioner legend entries, six DataView rows per page, as pairs of a
    ''' clickable colour swatch and a name label.
    ''' </summary>
    Public Sub setCMPLabel(ByVal piValue As Integer)
        Dim lblColor, lblName As Label
        ' The page number selects the starting row. For example, piValue 2 covers rows 12 through
        ' 17, or fewer if the DataView ends sooner.
        Dim i As Integer = piValue * 6
        Try
            ' Removes the previous page's swatches and names before the new pair labels are added.
            tlpCMPLabel.Controls.Clear()
            Do While i < dbCMP.DataView.Count And i < piValue * 6 + 6
                ' Rows with a blank name in the current language get no labels, but i still
                ' advances, so each swatch keeps the colour matching its DataView row.
                If dbCMP.DataView(i).Item("staff_name_" & msLang).ToString.Trim <> "" Then
                    lblColor = New Label
                    With lblColor
                        .Dock = DockStyle.Top
                        .Margin = New System.Windows.Forms.Padding(3, 3, 3, 3)
                        .AutoSize = True
                        .Cursor = Cursors.Hand
                        ' The row index is stored as the label's Name, which changeColor parses
                        ' back to find the colour entry to replace.
                        .Name = i
                        .Text = " "
                        ' Indexes beyond the list get a random colour, which is appended at index i
                        ' (after random ones for the indexes before it) so bUpdateColor saves it.
                        If i < arrCMPColor.Count Then
                            .BackColor = arrCMPColor.Item(i)
                        Else
                            Randomize()
                            ' The loop keeps appending until index i exists. For example, a
                            ' 10-entry list and i = 12 appends entries 10, 11 and 12, and the
                            ' swatch shows the colour appended at index 12.
                            Do
                                .BackColor = Color.FromArgb(Int((253 - 0 + 1) * Rnd() + 0), Int((253 - 0 + 1) * Rnd() + 0), Int((253 - 0 + 1) * Rnd() + 0))

                                arrCMPColor.Add(.BackColor)
                            Loop Until i < arrCMPColor.Count
                        End If

                        .BorderStyle = BorderStyle.FixedSingle
                        AddHandler .Click, AddressOf lblCMPColorClick
                    End With

                    lblName = New Label
                    With lblName
                        .Dock = DockStyle.Fill
                        .Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
                        .Text = dbCMP.DataView(i).Item("staff_name_" & msLang)
                    End With

                    With tlpCMPLabel
                        .Controls.Add(lblColor)
                        .Controls.Add(lblName)
                    End With
                End If
                i += 1
            Loop
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Lets the user pick a new colour for a swatch or a status label, then saves all colours and
    ''' rebuilds the tables that display them.
    ''' </summary>
    Public Sub changeColor(ByVal lblCtrl As Label)
        Dim dlgColor As New ColorDialog

        Try
            With dlgColor
                If .ShowDialog = DialogResult.OK Then
                    lblCtrl.BackColor = .Color

                    Dim iTemp As Integer = 0
                    ' Only swatches created by setCMPLabel have numeric names. Other labels change
                    ' only their BackColor, which bUpdateColor reads directly.
                    If Integer.TryParse(lblCtrl.Name, iTemp) Then
                        arrCMPColor.Item(lblCtrl.Name) = .Color
                    End If

                    ' The result is not checked, so the tables are redrawn with the new colour
                    ' even when saving failed.
                    bUpdateColor()

                    ' Clearing the registration rows before regenerating makes generateTimeTable
                    ' and the two refresh calls rebuild from scratch with the updated colours.
                    dtReg.Rows.Clear()
                    generateTimeTable(True)
                    refreshTimeTable(True)
                    refreshRoomTable()
                End If
            End With
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the seven status label colours and the whole practitioner colour list back to
    ''' general_setting in one transaction. It returns False after showing a message in the current
    ''' language (Traditional Chinese by default) if either update or the commit fails.
    ''' </summary>
    Public Function bUpdateColor() As Boolean
        Dim arrColorList As New ArrayList
        Dim sStatusColor, sCMPColor As String
        sStatusColor = ""
        sCMPColor = ""

        Try
            ' ToArgb of an opaque colour is negative, so Hex yields eight digits with the alpha
            ' byte first. For example, LightBlue gives "FFADD8E6", and Substring(2) leaves
            ' "ADD8E6".
            arrColorList.Add(Hex(lblCallColor.BackColor.ToArgb).Substring(2))
            arrColorList.Add(Hex(lblWaitColor.BackColor.ToArgb).Substring(2))
            arrColorList.Add(Hex(lblPayColor.BackColor.ToArgb).Substring(2))
            arrColorList.Add(Hex(lblDispenseColor.BackColor.ToArgb).Substring(2))
            arrColorList.Add(Hex(lblGetMedColor.BackColor.ToArgb).Substring(2))
            arrColorList.Add(Hex(lblFinishColor.BackColor.ToArgb).Substring(2))
            arrColorList.Add(Hex(lblCancelColor.BackColor.ToArgb).Substring(2))

            ' Joining with ";" in label order produces the string refreshLabelColor splits and
            ' prefixes with "#".
            sStatusColor = Join(arrColorList.ToArray, ";")
            arrColorList.Clear()
            Dim oColor As Color
            ' Every entry is saved, including random colours appended by refreshLabelColor or
            ' setCMPLabel, so those colours stay fixed on the next load.
            For Each oColor In arrCMPColor.ToArray
                arrColorList.Add(Hex(oColor.ToArgb).Substring(2))
            Next
            sCMPColor = Join(arrColorList.ToArray, ";")

            ' Both updates run inside this transaction, and only bCommitTransaction below ends it.
            dbReg.beginTransaction(True, "")
            If Not dbReg.bExNonQuery(clsSQL.updateGenSet("registration_status_color", sStatusColor, ""), True, "", "tcma") Then
                Select Case msLang
                    Case "tc"
                        MsgBox("無法儲存狀態顏色", vbCritical, "錯誤")
                    Case "sc"
                        MsgBox("无法储存状态颜色", vbCritical, "错误")
                    Case "en"
                        MsgBox("Failed to save registation status color", vbCritical, "Error")
                    Case Else
                        MsgBox("無法儲存狀態顏色", vbCritical, "錯誤")
                End Select

                Return False
            End If

            If Not dbReg.bExNonQuery(clsSQL.updateGenSet("registration_cmp_color", sCMPColor, ""), True, "", "tcma") Then
                Select Case msLang
                    Case "tc"
                        MsgBox("無法儲存醫師顏色", vbCritical, "錯誤")
                    Case "sc"
                        MsgBox("无法储存医师颜色", vbCritical, "错误")
                    Case "en"
                        MsgBox("Failed to save CMP status color", vbCritical, "Error")
                    Case Else
                        MsgBox("無法儲存醫師顏色", vbCritical, "錯誤")
                End Select

                Return False
            End If

            If dbReg.bCommitTransaction(True) Then
                Return True
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("發生錯誤", vbCritical, "錯誤")
                    Case "sc"
                        MsgBox("发生错误", vbCritical, "错误")
                    Case "en"
                        MsgBox("System error", vbCritical, "Error")
                    Case Else
                        MsgBox("發生錯誤", vbCritical, "錯誤")
                End Select

                Return False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Validates a requested appointment and stages it as the single row of dtAppointment. Checks
    ''' run in this order: time parsing, patient lookup, patient and room clashes, practitioner
    ''' lookup, rest time, and an existing-booking count. The first failing check shows its message
    ''' and returns False. Nothing is written to the database here.
    ''' </summary>
    Public Function bAppointment(ByVal psPatID As String, ByVal psStaffID As String, ByVal psCMP As String, _
                                 ByVal psStart As String, ByVal psEnd As String, ByVal psRoomID As String, _
                                 ByVal psRegStaff As String, Optional ByVal psLocationID As String = "") As Boolean
        Dim dbExist As New clsDB
        Dim sStartTime, sEndTime, sCMPCode As String
        sStartTime = ""
        sEndTime = ""
        sCMPCode = ""

        Try
            ' TryParse only tests whether the text parses, because its output goes into a
            ' temporary copy of Now. CDate then converts the same text again for the fixed
            ' "yyyy/MM/dd HH:mm:ss" form used by the checks below.
            If DateTime.TryParse(psStart, Now) Then
                sStartTime = CDate(psStart).ToString("yyyy/MM/dd HH:mm:ss")
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("開始時間錯誤", vbCritical, "錯誤")
                    Case "sc"
                        MsgBox("开始时间错误", vbCritical, "错误")
                    Case "en"
                        MsgBox("Invalid Start Time", vbCritical, "Information")
                    Case Else
                        MsgBox("開始時間錯誤", vbCritical, "錯誤")
                End Select

                Return False
            End If
            If DateTime.TryParse(psEnd, Now) Then
                sEndTime = CDate(psEnd).ToString("yyyy/MM/dd HH:mm:ss")
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("結束時間錯誤", vbCritical, "錯誤")
                    Case "sc"
                        MsgBox("结束时间错误", vbCritical, "错误")
                    Case "en"
                        MsgBox("Invalid End Time", vbCritical, "Error")
                    Case Else
                        MsgBox("結束時間錯誤", vbCritical, "錯誤")
                End Select

                Return False
            End If

            ' Without a patient ID, the patient is taken from the dtReg row whose reg_id matches
            ' the first dtAppointment row. An empty dtAppointment makes Rows(0) throw, which ends
            ' in the log and False.
            If psPatID = "" Then
                Dim drTemp() As DataRow = dtReg.Select("reg_id = '" & dtAppointment.Rows(0).Item("reg_id") & "'")

                If drTemp.Length > 0 Then
                    psPatID = drTemp(0).Item("pat_id").ToString
                Else
                    Select Case msLang
                        Case "tc"
                            MsgBox("找不到病人資料", vbCritical, "錯誤")
                        Case "sc"
                            MsgBox("找不到病人资料", vbCritical, "错误")
                        Case "en"
                            MsgBox("Patient information cannot be found", vbCritical, "Error")
                        Case Else
                            MsgBox("找不到病人資料", vbCritical, "錯誤")
                    End Select

                    Return False
                End If
            End If

            ' bPatientReg receives the normalised times, so it compares them in the same format as
            ' the later checks.
            If bPatientReg(sStartTime, sEndTime, psPatID, "") = False Then
                Return False
            End If

            ' The room check is skipped when no room is given.
            If psRoomID <> "" AndAlso Not bRoomUsed(sStartTime, sEndTime, psRoomID, "") Then
                Return False
            End If

            If psStaffID <> "" Then
                ' The practitioner must exist in dbCMP. Its trimmed registration code is copied
                ' into the staged row.
                If dbCMP.DataTable.Select("staff_id = '" & psStaffID & "'").Length > 0 Then
                    sCMPCode = dbCMP.DataTable.Select("staff_id = '" & psStaffID & "'")(0).Item("staff_cmp_code").ToString.Trim
                Else
                    Select Case msLang
                        Case "tc"
                            MsgBox("找不到醫師註冊編號", vbCritical, "錯誤")
                        Case "sc"
                            MsgBox("找不到医师注册编号", vbCritical, "错误")
                        Case "en"
                            MsgBox("CMP's registration Number cannot be found", vbCritical, "Error")
                        Case Else
                            MsgBox("找不到醫師註冊編號", vbCritical, "錯誤")
                    End Select

                    Return False
                End If

                If Not bRestTime(sStartTime, sEndTime, psStaffID) Then
                    Return False
                End If

                ' The row is staged only when the existence count for this patient, time range,
                ' location and room is zero. Any other count falls through to the "already
                ' registered" message.
                If dbExist.sExReader(clsSQL.countExist(psPatID, sStartTime, sEndTime, psLocationID, psRoomID, ""), "COUNTExist") = 0 Then
                    Dim sNameSC, sNameEN As String
                    sNameSC = ""
                    sNameEN = ""

                    ' The lookup at the top already proved this staff_id exists, so both names are
                    ' filled here.
                    Dim drTemp() As DataRow = dbCMP.DataTable.Select("staff_id = '" & psStaffID & "'")
                    If drTemp.Length > 0 Then
                        sNameSC = drTemp(0).Item("staff_name_sc").ToString.Trim
                        sNameEN = drTemp(0).Item("staff_name_en").ToString.Trim
                    End If
                    With dtAppointment
                        ' An empty table gets a new row with the patient ID. An existing row keeps
                        ' its pat_id and has the practitioner, time, room and location fields
                        ' overwritten, with reg_status reset to 1.
                        If .Rows.Count = 0 Then
                            Dim drNewRows As DataRow = .NewRow

                            drNewRows.Item("pat_id") = psPatID
                            drNewRows.Item("staff_id") = psStaffID
                            ' Only the Traditional Chinese name comes from the caller. The other
                            ' two names come from dbCMP.
                            drNewRows.Item("reg_cmp_name_tc") = psCMP
                            drNewRows.Item("reg_cmp_name_sc") = sNameSC
                            drNewRows.Item("reg_cmp_name_en") = sNameEN
                            drNewRows.Item("reg_cmp_code") = sCMPCode
                            drNewRows.Item("reg_start_time") = sStartTime
                            drNewRows.Item("reg_end_time") = sEndTime
                            drNewRows.Item("room_id") = psRoomID
                            drNewRows.Item("reg_location_id") = psLocationID
                            drNewRows.Item("reg_status") = 1

                            .Rows.Add(drNewRows)
                        Else
                            .Rows(0).Item("staff_id") = psStaffID
                            .Rows(0).Item("reg_cmp_name_tc") = psCMP
                            .Rows(0).Item("reg_cmp_name_sc") = sNameSC
                            .Rows(0).Item("reg_cmp_name_en") = sNameEN
                            .Rows(0).Item("reg_cmp_code") = sCMPCode
                            .Rows(0).Item("reg_start_time") = sStartTime
                            .Rows(0).Item("reg_end_time") = sEndTime
                            .Rows(0).Item("room_id") = psRoomID
                            .Rows(0).Item("reg_location_id") = psLocationID
                            .Rows(0).Item("reg_status") = 1
                        End If
                    End With

                    Return True
                End If

                Select Case msLang
                    Case "tc"
                        MsgBox("病人已經掛號", vbInformation, "提示")
                    Case "sc"
                        MsgBox("病人已经挂号", vbInformation, "提示")
                    Case "en"
                        MsgBox("Patient has already registered", vbExclamation, "Information")
                    Case Else
                        MsgBox("病人已經掛號", vbInformation, "提示")
                End Select

                Return False
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("找不到職員編號", vbCritical, "錯誤")
                    Case "sc"
                        MsgBox("找不到职员编号", vbCritical, "错误")
                    Case "en"
                        MsgBox("Staff ID cannot be found", vbCritical, "Error")
                    Case Else
                        MsgBox("找不到職員編號", vbCritical, "錯誤")
                End Select

                Return False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        Finally
            dbExist.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the first column of the ttb_mode setting, converted to Integer on return. Returns 0
    ''' when the row is missing or the value cannot be converted; conversion failures are also
    ''' logged.
    ''' </summary>
    Public Function GetTTBMode() As Integer
        Try
            Dim dbTTB As New clsDB("SELECT genSet_val FROM general_setting WHERE genSet_name = 'ttb_mode'")
            If dbTTB.DataTable.Rows.Count > 0 Then
                Return dbTTB.DataTable.Rows(0).Item(0)
            Else
                Return 0
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Works the same way as GetTTBMode for the reg_room_table_display setting, returning 0 when
    ''' the setting is absent or its value cannot be read as an integer.
    ''' </summary>
    Public Function getRmTblDisplaySetting() As Integer
        Try
            Dim dbGS As New clsDB("SELECT genSet_val FROM general_setting WHERE genSet_name = 'reg_room_table_display'")
            If dbGS.DataTable.Rows.Count > 0 Then
                Return dbGS.DataTable.Rows(0).Item(0)
            Else
                Return 0
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return 0
        End Try
    End Function
#End Region
End Class
