' Removes one registration from the on-screen and print timetables, and runs the checks made
' before a booking is accepted. A registration is marked in a timetable cell by storing its reg_id
' in the cell's ErrorText. Each remove method finds the column for the registration's room,
' company name or staff, clears every row tagged with that reg_id, and deletes rows that are left
' empty and carry the blank " " slot label. It then calls a rebuild method that merges a labelled
' row into the blank-labelled row after it. The check functions return True to allow a booking,
' and show a message in the msLang language (tc, sc, en, otherwise traditional Chinese) when they
' reject one. Exceptions are logged through EL.errLog and then swallowed.
Option Explicit On
Imports System.Drawing
Imports System.Windows.Forms
Imports DLL_Connection
Imports DLL_Error_Log

Partial Public Class clsRegistrtaion

#Region "Private Sub"
    ''' <summary>
    ''' Takes the registration out of dtRoom, matching its column by room_id and its rows by the
    ''' reg_id tag, then calls rebuildPrintTimeTable.
    ''' </summary>
    Private Sub removeAtPrintRoomTimeTable(ByVal pdrPatReg As DataRow)
        Dim iStartColIndex As Integer = 0
        Dim iCount As Integer = 0
        Dim bDelete As Boolean = True
        Dim lstRowIndex As New ArrayList
        Try
            With Me
                '查找開始時間行index
                For iCount = 0 To dtRoom.Columns.Count - 1
                    ' If no column name matches room_id, iStartColIndex stays 0 and the first
                    ' column is searched.
                    If pdrPatReg.Item("room_id") = dtRoom.Columns(iCount).ToString.Trim Then
                        iStartColIndex = iCount
                        Exit For
                    End If
                Next
                ' Scanning from the bottom stores the indices in descending order. Each RemoveAt
                ' in the deletion loop therefore only shifts rows below the ones still to be
                ' handled, and those indices stay valid.
                For iCount = dtRoom.Rows.Count - 1 To 0 Step -1
                    ' The reg_id is kept in ErrorText, so a registration that spans several slot
                    ' rows is found in each of them.
                    If dtRoom.Rows(iCount).Item(iStartColIndex).ErrorText = pdrPatReg.Item("reg_id") Then
                        lstRowIndex.Add(iCount)
                    End If
                Next
                '清掉掛號內容
                For Each iCount In lstRowIndex
                    ' Clearing the value is what lets the emptiness test below treat the row as
                    ' empty; ErrorText and colour are reset so no trace of the booking is left.
                    dtRoom.Rows(iCount).Item(iStartColIndex).value = Nothing
                    dtRoom.Rows(iCount).Item(iStartColIndex).ErrorText = ""
                    dtRoom.Rows(iCount).Item(iStartColIndex).Style.BackColor = Color.White
                Next

                '刪除沒有掛號的row
                For Each iCount In lstRowIndex
                    ' A row can be deleted only if every column's value is Nothing, so a row
                    ' shared with another booking survives.
                    For iColCount As Integer = 0 To dtRoom.Columns.Count - 1
                        If dtRoom.Rows(iCount)(iColCount).Value IsNot Nothing Then
                            bDelete = False
                            Exit For
                        End If
                    Next
                    ' Only rows labelled " " are removed here. A row with a real time label stays
                    ' even when empty, and the rebuild step deals with it.
                    If bDelete And dtRoom.Rows(iCount).Item("sche_time_slot").ToString = " " Then
                        dtRoom.Rows.RemoveAt(iCount)
                    End If
                    ' bDelete is reset so that one non-empty row does not block deletion of the
                    ' next.
                    bDelete = True
                Next
                '重新安排row，如果同一時段的row出現＊＊時段，將數值刪走
                rebuildPrintTimeTable()
            End With
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' Same steps as the room version, on dtSche, with the column found by the company name in the
    ''' current language.
    ''' </summary>
    Private Sub removeAtPrintTimeTable(ByVal pdrPatReg As DataRow)
        Dim iStartColIndex As Integer = 0
        Dim iCount As Integer = 0
        Dim bDelete As Boolean = True
        Dim lstRowIndex As New ArrayList
        Try
            With Me
                '查找開始時間行index
                For iCount = 0 To dtSche.Columns.Count - 1
                    ' For example, when msLang is "en" the field read is reg_cmp_name_en, and it
                    ' is compared with the trimmed column name.
                    If pdrPatReg.Item("reg_cmp_name_" & msLang) = dtSche.Columns(iCount).ToString.Trim Then
                        iStartColIndex = iCount
                        Exit For
                    End If
                Next
                For iCount = dtSche.Rows.Count - 1 To 0 Step -1
                    If dtSche.Rows(iCount).Item(iStartColIndex).ErrorText = pdrPatReg.Item("reg_id") Then
                        lstRowIndex.Add(iCount)
                    End If
                Next
                '清掉掛號內容
                For Each iCount In lstRowIndex
                    dtSche.Rows(iCount).Item(iStartColIndex).value = Nothing
                    dtSche.Rows(iCount).Item(iStartColIndex).ErrorText = ""
                    dtSche.Rows(iCount).Item(iStartColIndex).Style.BackColor = Color.White
                Next
                '刪除沒有掛號的row
                For Each iCount In lstRowIndex
                    For iColCount As Integer = 0 To dtSche.Columns.Count - 1
                        If dtSche.Rows(iCount)(iColCount).Value IsNot Nothing Then
                            bDelete = False
                            Exit For
                        End If
                    Next
                    If bDelete And dtSche.Rows(iCount).Item("sche_time_slot").ToString = " " Then
                        dtSche.Rows.RemoveAt(iCount)
                    End If
                    bDelete = True
                Next
                '重新安排row，如果同一時段的row出現＊＊時段，將數值刪走
                rebuildPrintTimeTable()
            End With
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' Runs the same steps as removeAtPrintRoomTimeTable on dtRoom, matching the column by room_id.
    ''' </summary>
    Private Sub removeAtPrintRoom_CMPTimeTable(ByVal pdrPatReg As DataRow)
        Dim iStartColIndex As Integer = 0
        Dim iCount As Integer = 0
        Dim bDelete As Boolean = True
        Dim lstRowIndex As New ArrayList
        Try
            With Me
                '查找開始時間行index
                For iCount = 0 To dtRoom.Columns.Count - 1
                    If pdrPatReg.Item("room_id") = dtRoom.Columns(iCount).ToString.Trim Then
                        iStartColIndex = iCount
                        Exit For
                    End If
                Next
                For iCount = dtRoom.Rows.Count - 1 To 0 Step -1
                    If dtRoom.Rows(iCount).Item(iStartColIndex).ErrorText = pdrPatReg.Item("reg_id") Then
                        lstRowIndex.Add(iCount)
                    End If
                Next
                '清掉掛號內容
                For Each iCount In lstRowIndex
                    dtRoom.Rows(iCount).Item(iStartColIndex).value = Nothing
                    dtRoom.Rows(iCount).Item(iStartColIndex).ErrorText = ""
                    dtRoom.Rows(iCount).Item(iStartColIndex).Style.BackColor = Color.White
                Next
                '刪除沒有掛號的row
                For Each iCount In lstRowIndex
                    For iColCount As Integer = 0 To dtRoom.Columns.Count - 1
                        If dtRoom.Rows(iCount)(iColCount).Value IsNot Nothing Then
                            bDelete = False
                            Exit For
                        End If
                    Next
                    If bDelete And dtRoom.Rows(iCount).Item("sche_time_slot").ToString = " " Then
                        dtRoom.Rows.RemoveAt(iCount)
                    End If
                    bDelete = True
                Next
                '重新安排row，如果同一時段的row出現＊＊時段，將數值刪走
                rebuildPrintTimeTable()
            End With
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' Grid version: clears the registration from grdTimeTable, whose columns are staff members,
    ''' then compacts the grid with rebuildTimeTable.
    ''' </summary>
    Private Sub removeAtTimeTable(ByVal pdrPatReg As DataRow)
        Dim iStartColIndex As Integer = 0
        Dim iCount As Integer = 0
        Dim bDelete As Boolean = True
        Dim lstRowIndex As New ArrayList
        Try
            With grdTimeTable
                '查找開始時間行index
                For iCount = 0 To grdTimeTable.ColumnCount - 1
                    ' A staff column is found by its DataPropertyName. If none matches, column 0
                    ' is used.
                    If pdrPatReg.Item("staff_id") = grdTimeTable.Columns(iCount).DataPropertyName Then
                        iStartColIndex = iCount
                        Exit For
                    End If
                Next
                For iCount = grdTimeTable.RowCount - 1 To 0 Step -1
                    ' The DataGridView indexer takes (column, row), unlike the row-first access on
                    ' the print tables.
                    If grdTimeTable.Item(iStartColIndex, iCount).ErrorText = pdrPatReg.Item("reg_id") Then
                        lstRowIndex.Add(iCount)
                    End If
                Next
                '清掉掛號內容
                For Each iCount In lstRowIndex
                    grdTimeTable.Item(iStartColIndex, iCount).Value = Nothing
                    grdTimeTable.Item(iStartColIndex, iCount).ErrorText = ""
                    grdTimeTable.Item(iStartColIndex, iCount).Style.BackColor = Color.White
                Next
                '刪除沒有掛號的row
                For Each iCount In lstRowIndex
                    For iColCount As Integer = 0 To grdTimeTable.ColumnCount - 1
                        If grdTimeTable.Item(iColCount, iCount).Value IsNot Nothing Then
                            bDelete = False
                            Exit For
                        End If
                    Next
                    ' In the grid the slot label lives in the row header cell, and " " marks a row
                    ' that continues the slot above it.
                    If bDelete And grdTimeTable.Rows(iCount).HeaderCell.Value = " " Then
                        grdTimeTable.Rows.RemoveAt(iCount)
                    End If
                    bDelete = True
                Next
                '重新安排row，如果同一時段的row出現＊＊時段，將數值刪走
                rebuildTimeTable()
            End With
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' Where a time-labelled row holds no tagged cell and the next row is a " " continuation row,
    ''' moves the label down and deletes the labelled row. For example, rows "09:00" (empty) and " "
    ''' (booking B) become a single "09:00" row holding B.
    ''' </summary>
    Private Sub rebuildTimeTable()
        Dim bAllBlank As Boolean = True
        Try
            For Each dmyrow As DataGridViewRow In grdTimeTable.Rows
                If dmyrow.HeaderCell.Value <> " " Then
                    For Each dmyCell As DataGridViewCell In dmyrow.Cells
                        ' Any non-empty ErrorText, whether a reg_id or a marker such as CMPREST,
                        ' counts as content and keeps the row.
                        If dmyCell.ErrorText <> "" Then
                            bAllBlank = False
                        End If
                    Next
                    ' The last row has no following row, so it is never merged.
                    If dmyrow.Index + 1 <= (grdTimeTable.RowCount - 1) Then
                        If bAllBlank And grdTimeTable.Rows(dmyrow.Index + 1).HeaderCell.Value = " " Then
                            grdTimeTable.Rows(dmyrow.Index + 1).HeaderCell.Value = dmyrow.HeaderCell.Value
                            grdTimeTable.Rows.RemoveAt(dmyrow.Index)
                        End If
                    End If
                End If
                ' bAllBlank is reset for every row, including continuation rows that were skipped.
                bAllBlank = True
            Next
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' Print-table counterpart of rebuildTimeTable on dtSche: a row with a real sche_time_slot that
    ''' is directly followed by a " " row gives its label to that row and is removed. The labelled
    ''' row's other columns are not inspected.
    ''' </summary>
    Private Sub rebuildPrintTimeTable()
        Dim iCount As Integer = 0
        Try
            For Each dmyrow As DataRow In dtSche.Rows
                iCount = iCount + 1
                ' iCount is now the index of the row after dmyrow.
                If dmyrow.Item("sche_time_slot") <> " " Then
                    If iCount <= (dtSche.Rows.Count - 1) Then
                        If dtSche.Rows(iCount).Item("sche_time_slot") = " " Then
                            ' The label is copied before the Remove, so the time slot stays shown
                            ' on the surviving row.
                            dtSche.Rows(iCount).Item("sche_time_slot") = dmyrow.Item("sche_time_slot")
                            dtSche.Rows.Remove(dmyrow)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>生成一個新的reg_id</summary>
    Public Function generateRegID() As String
        ' Draws candidate keys from clsDB.sGetPrimaryKey and returns the first one that
        ' bHasPrimaryKey does not find in registration.reg_id.
        Dim db As New DLL_Connection.clsDB
        Dim sNewRegID As String = ""
        Dim index As Integer = 0
        Try
            sNewRegID = db.sGetPrimaryKey("reg_id", "")
            ' At most 50 retries follow the first draw. After that the last candidate is returned
            ' even if it still exists. And does not short-circuit, so the existence check also
            ' runs on the final pass.
            While db.bHasPrimaryKey("registration", "reg_id", sNewRegID) And index < 50
                sNewRegID = db.sGetPrimaryKey("reg_id", "")
                index = index + 1
            End While
            Return sNewRegID
        Catch ex As Exception
            EL.errLog(ex, "")
            ' An empty string signals failure to callers.
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Click handler for a company colour label. The sender must be a Label, otherwise CType throws
    ''' and the error is logged. changeColor runs before setCMPLabel(0) refreshes the labels.
    ''' </summary>
    Private Sub lblCMPColorClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            changeColor(CType(sender, Label))
            setCMPLabel(0)
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub
#End Region
#Region "Private Function"
    ''' <summary>
    ''' Returns True when the staff member's column has no rest marker from the start slot up to,
    ''' but not including, the end slot. The start and end strings must parse with CDate, since they
    ''' are matched to row headers as 24-hour "HH:mm".
    ''' </summary>
    Private Function bRestTime(ByVal psStart As String, ByVal psEnd As String, ByVal psStaffID As String) As Boolean
        Dim bStart As Boolean = False
        Dim iColIndex As Integer = -1

        Try
            '獲取coloumnINDEX
            With grdTimeTable
                For iCount As Integer = 0 To .ColumnCount - 1
                    If .Columns(iCount).DataPropertyName = psStaffID Then

                        iColIndex = iCount
                        Exit For
                    End If
                Next
                ' An unknown staff id is shown as a system error and blocks the booking.
                If iColIndex = -1 Then

                    Select Case msLang
                        Case "tc"
                            MsgBox("發生錯誤", MsgBoxStyle.Critical, "錯誤")
                        Case "sc"
                            MsgBox("发生错误", MsgBoxStyle.Critical, "错误")
                        Case "en"
                            MsgBox("A system error occurred", MsgBoxStyle.Critical, "Error")
                        Case Else
                            MsgBox("發生錯誤", MsgBoxStyle.Critical, "錯誤")
                    End Select

                    Return False
                End If
                '檢查休息時間
                For iCount As Integer = 0 To .RowCount - 1
                    ' The first row whose header equals the start time opens the checked range.
                    ' Rows before it are ignored.
                    If bStart = False AndAlso .Rows(iCount).HeaderCell.Value = CDate(psStart).ToString("HH:mm") Then
                        ' "REST" on the row blocks that slot for every staff member, while
                        ' "CMPREST" on the cell blocks it only for this staff column. Or evaluates
                        ' both tests.
                        If .Rows(iCount).ErrorText = "REST" Or .Item(iColIndex, iCount).ErrorText = "CMPREST" Then

                            Select Case msLang
                                Case "tc"
                                    MsgBox("不可於休息時間掛號", MsgBoxStyle.Exclamation, "提示")
                                Case "sc"
                                    MsgBox("不可於休息时间挂号", MsgBoxStyle.Exclamation, "提示")
                                Case "en"
                                    MsgBox("Unavailable timeslot", MsgBoxStyle.Exclamation, "Information")
                                Case Else
                                    MsgBox("不可於休息時間掛號", MsgBoxStyle.Exclamation, "提示")
                            End Select

                            Return False
                        Else
                            bStart = True
                        End If
                    ElseIf bStart AndAlso .Rows(iCount).HeaderCell.Value <> CDate(psEnd).ToString("HH:mm") Then
                        If .Rows(iCount).ErrorText = "REST" Or .Item(iColIndex, iCount).ErrorText = "CMPREST" Then

                            Select Case msLang
                                Case "tc"
                                    MsgBox("不可於休息時間掛號", MsgBoxStyle.Exclamation, "提示")
                                Case "sc"
                                    MsgBox("不可於休息时间挂号", MsgBoxStyle.Exclamation, "提示")
                                Case "en"
                                    MsgBox("Unavailable timeslot", MsgBoxStyle.Exclamation, "Information")
                                Case Else
                                    MsgBox("不可於休息時間掛號", MsgBoxStyle.Exclamation, "提示")
                            End Select

                            Return False
                        End If
                    ' Reaching the end label stops the check without testing that row, so the end
                    ' is exclusive. For start 09:00 and end 09:30, rows 09:00 and 09:15 are tested
                    ' and 09:30 is not. If the start label is never found, the loop finishes and
                    ' True is returned.
                    ElseIf .Rows(iCount).HeaderCell.Value = CDate(psEnd).ToString("HH:mm") Then
                        Return True
                    End If
                Next
            End With
            '完成檢查
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns False when the patient already has an active registration overlapping the given
    ''' times in dbReg.DataTable. psRegID excludes the registration being edited.
    ''' </summary>
    Private Function bPatientReg(ByVal psStart As String, ByVal psEnd As String, ByVal psPatID As String, Optional ByVal psRegID As String = "") As Boolean
        Dim sFilter As String = ""
        Try
            '想法是：確定開始時間或在所掛時間內已經已有掛號，如果有，則不能掛號
            sFilter = "(('" & psStart & "' >= reg_start_time AND '" & psStart & "' < reg_end_time) "
            sFilter = sFilter & "OR ('" & psEnd & "' > reg_start_time AND '" & psEnd & "' < reg_end_time) "
            ' The third test catches an existing booking that lies wholly inside the new range.
            ' Example: existing 09:00–09:30 and new 09:15–09:45 is caught by the first test, while
            ' new 09:30–10:00 passes all three, so back-to-back bookings are allowed.
            sFilter = sFilter & "OR (reg_start_time >= '" & psStart & "' AND reg_end_time <= '" & psEnd & "')) "
            ' Only rows with reg_status 1 and regStatus_id other than 10 count. The default
            ' psRegID of "" excludes nothing but rows with an empty reg_id.
            sFilter = sFilter & "AND pat_id = '" & psPatID & "' AND reg_id <> '" & psRegID & "' AND reg_status = 1 AND regStatus_id <> 10"
            ' Select parses the concatenated expression. If it cannot be parsed, the exception is
            ' logged and False is returned, the same result as a clash.
            If dbReg.DataTable.Select(sFilter).Length > 0 Then

                Select Case msLang
                    Case "tc"
                        MsgBox("病人已經掛號", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("病人已经挂号", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Patient has already registered", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("病人已經掛號", MsgBoxStyle.Exclamation, "提示")
                End Select

                Return False
            End If
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True when the room column in grdRoom is free from the start label up to, but not
    ''' including, the end label. It returns False when another registration holds any cell in that
    ''' range or an error occurs.
    ''' </summary>
    Private Function bRoomUsed(ByVal psStart As String, ByVal psEnd As String, ByVal psRoomID As String, Optional ByVal psRegID As String = "") As Boolean
        Dim iColIndex As Integer = -1
        Dim iStartRowIndex As Integer = -1
        Try
            With grdRoom
                For iCount As Integer = 0 To .ColumnCount - 1
                    If .Columns(iCount).DataPropertyName = psRoomID Then
                        iColIndex = iCount
                        Exit For
                    End If
                Next
                If iColIndex = -1 Then
                    ' A room with no column in grdRoom is not checked and is treated as available.
                    Return True
                End If
                For iCount As Integer = 0 To .RowCount - 1
                    If .Rows(iCount).HeaderCell.Value = CDate(psStart).ToString("HH:mm") Then
                        iStartRowIndex = iCount
                        Exit For
                    End If
                Next
                ' The scan starts at the row labelled with the start time and stops on the row
                ' labelled with the end time, which is not tested.
                For iCount As Integer = iStartRowIndex To .RowCount - 1
                    If .Rows(iCount).HeaderCell.Value = CDate(psEnd).ToString("HH:mm") Then
                        Exit For
                    End If
                    If .Item(iColIndex, iCount).ErrorText <> "" Then
                        ' With no psRegID, any tag blocks the room. When editing, cells tagged
                        ' with the same reg_id are the booking's own slots and are allowed.
                        If psRegID = "" Or .Item(iColIndex, iCount).ErrorText <> psRegID Then

                            Select Case msLang
                                Case "tc"
                                    MsgBox("房間已被使用", MsgBoxStyle.Exclamation, "提示")
                                Case "sc"
                                    MsgBox("房间已被使用", MsgBoxStyle.Exclamation, "提示")
                                Case "en"
                                    MsgBox("Unavailable Room", MsgBoxStyle.Exclamation, "Information")
                                Case Else
                                    MsgBox("房間已被使用", MsgBoxStyle.Exclamation, "提示")
                            End Select

                            Return False
                        End If
                    End If
                Next
            End With
            ' Reached when every scanned cell is empty or belongs to psRegID.
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

#End Region
End Class
