' Merges a fresh reload of registrations into grid tables whose rows are time slots and whose
' columns are people, writing patient names into the cells. Each refresh method calls
' dbReg.updateDataSet, compares dbReg.DataTable with the previous snapshot dtReg by reg_id, clears
' entries that disappeared, places new or changed ones, and then keeps a copy of the reload as the
' next snapshot. The two placement methods shown follow one pattern: choose the column, find the
' start row, then fill each slot row up to the end time. When a cell is taken they use or insert
' overflow rows, whose sche_time_slot is " ". Nothing is merged until dtReg has been set, since
' every refresh skips the comparison while it is Nothing.
Partial Public Class clsRegistrtaion

#Region "Members"

#End Region

#Region "TimeTable"

    ''' <summary>
    ''' Places one registration in dtRoom_CMP as "room name(patient name)". Columns from index 2 are
    ''' compared with staff names, and column j is paired with row j-2 of dvStaff, so dvStaff must
    ''' list staff in the same order as those columns. The method returns without change when no
    ''' column or no start row is found.
    ''' </summary>
    Private Sub addToPrintRoom_CMPTimeTable(ByVal pdrReg As DataRow, Optional ByVal psLocationID As String = "")
        Dim iIndex As Integer = -1
        Dim jIndex As Integer = -1
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim dv As DataView = New DataView
        Dim dvStaff As DataView = New DataView
        Dim strStaff As String = ""
        Try
            dv = dvRoom(psLocationID)
            dvStaff = dvCMP(True, psLocationID)
            With pdrReg
                For j = 2 To dtRoom_CMP.Columns.Count - 1
                    If (.Item("staff_id").ToString.Trim() = dvStaff(j - 2).Item("staff_id").ToString.Trim()) Then
                        ' The header is the name in the language, the other names only standing in
                        ' for an empty one, as generatePrintTimeTable builds it.
                        strStaff = dvStaff(j - 2).Item("staff_name_" & msLang).ToString()
                        If String.IsNullOrEmpty(strStaff) Then
                            Select Case msLang
                                Case "tc"
                                    strStaff = IIf(String.IsNullOrEmpty(dvStaff(j - 2).Item("staff_name_sc").ToString()), dvStaff(j - 2).Item("staff_name_en").ToString(), dvStaff(j - 2).Item("staff_name_sc").ToString())
                                Case "sc"
                                    strStaff = IIf(String.IsNullOrEmpty(dvStaff(j - 2).Item("staff_name_tc").ToString()), dvStaff(j - 2).Item("staff_name_en").ToString(), dvStaff(j - 2).Item("staff_name_tc").ToString())
                                Case "en"
                                    strStaff = IIf(String.IsNullOrEmpty(dvStaff(j - 2).Item("staff_name_tc").ToString()), dvStaff(j - 2).Item("staff_name_sc").ToString(), dvStaff(j - 2).Item("staff_name_tc").ToString())
                            End Select
                        End If
                    End If
                    ' The match is on header text, so when two staff share a display name the
                    ' first such column wins.
                    If strStaff = dtRoom_CMP.Columns(j).ToString.Trim() Then
                        iIndex = j
                        Exit For
                    End If
                Next

                If iIndex = -1 Then
                    Exit Sub
                End If

                ' Find the row where the booking starts. This is either the slot equal to the
                ' start time or the slot just before the first later slot. Rows whose
                ' sche_time_slot is " " are overflow rows and are never parsed. For example, with
                ' slots 09:00 and 09:30, a 09:15 start lands on the 09:00 row.
                For i = 0 To dtRoom_CMP.Rows.Count - 1
                    If (dtRoom_CMP.Rows(i).Item("sche_time_slot") <> " ") Then
                        ' The slot text is joined to today's date only so that CDate can parse it.
                        ' Only TimeOfDay is compared, so the date part of reg_start_time plays no
                        ' part.
                        If CDate(Now.Date & " " & dtRoom_CMP.Rows(i).Item("sche_time_slot")).TimeOfDay = CDate(.Item("reg_start_time")).TimeOfDay Then
                            jIndex = i
                            Exit For
                        ElseIf CDate(Now.Date & " " & dtRoom_CMP.Rows(i).Item("sche_time_slot")).TimeOfDay > CDate(.Item("reg_start_time")).TimeOfDay Then
                            ' The slot before, above the overflow rows under it.
                            jIndex = i - 1
                            ' Example: rows 09:00, " ", 09:30 and a 09:20 start. At i=2, jIndex
                            ' becomes 1, which is an overflow row, so it steps up to row 0. A
                            ' start before the first slot stops at i=0 with jIndex -1.
                            Do While jIndex > 0 AndAlso dtRoom_CMP.Rows(jIndex).Item("sche_time_slot") = " "
                                jIndex -= 1
                            Loop
                            Exit For
                        End If
                    End If
                Next

                ' When no slot is at or after the start, a start at or past the last row's time is
                ' placed on the last row. An earlier start leaves jIndex at -1 and the method ends
                ' below.
                If (jIndex = -1) And (CDate(pdrReg.Item("reg_start_time")).TimeOfDay >= CDate(Now.Date & " " & dtRoom_CMP.Rows(dtRoom_CMP.Rows.Count - 1).Item("sche_time_slot")).TimeOfDay) Then
                    jIndex = dtRoom_CMP.Rows.Count - 1
                End If

                If jIndex = -1 Then
                    Exit Sub
                End If

                ' Every real slot whose time is strictly before the end time is filled. A
                ' 09:00–10:00 booking over slots 09:00, 09:30 and 10:00 fills 09:00 and 09:30, and
                ' stops at 10:00.
                For i = jIndex To dtRoom_CMP.Rows.Count - 1
                    If (dtRoom_CMP.Rows(i).Item("sche_time_slot") <> " ") Then
                        If CDate(Now.Date & " " & dtRoom_CMP.Rows(i).Item("sche_time_slot")).TimeOfDay < CDate(pdrReg.Item("reg_end_time")).TimeOfDay Then
                            jIndex = i

                            ' When the slot's own cell is taken, k scans the overflow rows under
                            ' it and stops at the first free one. If it finds none, k ends on the
                            ' next real slot or at the row count.
                            If (Not IsDBNull(dtRoom_CMP.Rows(jIndex).Item(iIndex))) Then
                                Dim k As Integer = jIndex + 1
                                Dim Flag As Boolean = False
                                While k < dtRoom_CMP.Rows.Count AndAlso dtRoom_CMP.Rows(k).Item("sche_time_slot") = " "
                                    If IsDBNull(dtRoom_CMP.Rows(k).Item(iIndex)) Then
                                        Exit While
                                    End If
                                    k += 1
                                End While
                                ' Flag marks that k landed on a free overflow cell, which is then
                                ' reused. Otherwise a blank overflow row is inserted at k, just
                                ' above the next real slot. Later rows shift down one place, and
                                ' the loop reaches them through i.
                                If k < dtRoom_CMP.Rows.Count AndAlso IsDBNull(dtRoom_CMP.Rows(k).Item(iIndex)) Then
                                    If (dtRoom_CMP.Rows(k).Item("sche_time_slot") = " ") Then
                                        Flag = True
                                    End If
                                End If
                                jIndex = k
                                If Flag = False Then '' Only insert necessary space 
                                    dtRoom_CMP.Rows.InsertAt(dtRoom_CMP.NewRow(), jIndex)
                                    dtRoom_CMP.Rows(jIndex).Item("sche_time_slot") = " "
                                End If
                            End If

                            dv.RowFilter = " room_id LIKE '" + pdrReg.Item("room_id").ToString.Trim + "'"

                            ' tc and sc prefer the Chinese patient name and fall back to the
                            ' English one. en does the reverse. Any other msLang leaves the cell
                            ' untouched, which can leave an inserted overflow row blank.
                            Select Case msLang
                                Case "tc"
                                    dtRoom_CMP.Rows(jIndex).Item(iIndex) = dv(0).Item("room_name").ToString() + "(" & IIf(pdrReg.Item("pat_chi_name").ToString.Trim() <> "", pdrReg.Item("pat_chi_name"), pdrReg.Item("pat_eng_name")) & ")"
                                Case "sc"
                                    dtRoom_CMP.Rows(jIndex).Item(iIndex) = dv(0).Item("room_name").ToString() + "(" & IIf(pdrReg.Item("pat_chi_name").ToString.Trim() <> "", pdrReg.Item("pat_chi_name"), pdrReg.Item("pat_eng_name")) & ")"
                                Case "en"
                                    dtRoom_CMP.Rows(jIndex).Item(iIndex) = dv(0).Item("room_name").ToString() + "(" & IIf(pdrReg.Item("pat_eng_name").ToString.Trim() <> "", pdrReg.Item("pat_eng_name"), pdrReg.Item("pat_chi_name")) & ")"
                            End Select


                            dv.RowFilter = ""
                        Else
                            Exit For
                        End If
                    End If
                Next

            End With

        Catch ex As Exception
            ' Any exception ends the placement without rethrowing. Cells and rows already written
            ' to dtRoom_CMP stay as they are.
            EL.errLog(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same placement as addToPrintRoom_CMPTimeTable but on dtSche. The column is the one
    ''' whose header equals reg_cmp_name_ in the current language, searched from index 0, and the
    ''' cell holds only the patient name.
    ''' </summary>
    Private Sub addToPrintTimeTable(ByVal pdrReg As DataRow)
        Dim iIndex As Integer = -1
        Dim jIndex As Integer = -1
        Dim i As Integer = 0
        Try
            With pdrReg
                For i = 0 To dtSche.Columns.Count - 1
                    If .Item("reg_cmp_name_" + msLang).ToString.Trim() = dtSche.Columns(i).ToString.Trim() Then
                        iIndex = i
                        Exit For
                    End If
                Next

                If iIndex = -1 Then
                    Exit Sub
                End If

                ' Finds the start row by the same rule as the room table: an exact slot match,
                ' otherwise the nearest real slot before the first later slot.
                For i = 0 To dtSche.Rows.Count - 1
                    If (dtSche.Rows(i).Item("sche_time_slot") <> " ") Then
                        If CDate(Now.Date & " " & dtSche.Rows(i).Item("sche_time_slot")).TimeOfDay = CDate(.Item("reg_start_time")).TimeOfDay Then
                            jIndex = i
                            Exit For
                        ElseIf CDate(Now.Date & " " & dtSche.Rows(i).Item("sche_time_slot")).TimeOfDay > CDate(.Item("reg_start_time")).TimeOfDay Then
                            ' The slot before, above the overflow rows under it.
                            jIndex = i - 1
                            Do While jIndex > 0 AndAlso dtSche.Rows(jIndex).Item("sche_time_slot") = " "
                                jIndex -= 1
                            Loop
                            Exit For
                        End If
                    End If
                Next

                If (jIndex = -1) And (CDate(pdrReg.Item("reg_start_time")).TimeOfDay >= CDate(Now.Date & " " & dtSche.Rows(dtSche.Rows.Count - 1).Item("sche_time_slot")).TimeOfDay) Then
                    jIndex = dtSche.Rows.Count - 1
                End If

                If jIndex = -1 Then
                    Exit Sub
                End If

                ' Fills slots until the first real slot at or after reg_end_time. A taken cell
                ' sends the name to a free overflow row below it or to a newly inserted blank one.
                For i = jIndex To dtSche.Rows.Count - 1
                    If (dtSche.Rows(i).Item("sche_time_slot") <> " ") Then
                        If CDate(Now.Date & " " & dtSche.Rows(i).Item("sche_time_slot")).TimeOfDay < CDate(pdrReg.Item("reg_end_time")).TimeOfDay Then
                            jIndex = i
                            If (Not IsDBNull(dtSche.Rows(jIndex).Item(iIndex))) Then
                                Dim j As Integer = jIndex + 1
                                Dim Flag As Boolean = False
                                While j < dtSche.Rows.Count AndAlso dtSche.Rows(j).Item("sche_time_slot") = " "
                                    If IsDBNull(dtSche.Rows(j).Item(iIndex)) Then
                                        Exit While
                                    End If
                                    j += 1
                                End While
                                If j < dtSche.Rows.Count AndAlso IsDBNull(dtSche.Rows(j).Item(iIndex)) Then
                                    If (dtSche.Rows(j).Item("sche_time_slot") = " ") Then
                                        Flag = True
                                    End If
                                End If
                                jIndex = j
                                If Flag = False Then '' Only insert necessary space 
                                    dtSche.Rows.InsertAt(dtSche.NewRow(), jIndex)
                                    dtSche.Rows(jIndex).Item("sche_time_slot") = " "
                                End If
                            End If
                            Select Case msLang
                                Case "tc"
                                    dtSche.Rows(jIndex).Item(iIndex) = IIf(pdrReg.Item("pat_chi_name").ToString.Trim <> "", pdrReg.Item("pat_chi_name"), pdrReg.Item("pat_eng_name"))
                                Case "sc"
                                    dtSche.Rows(jIndex).Item(iIndex) = IIf(pdrReg.Item("pat_chi_name").ToString.Trim <> "", pdrReg.Item("pat_chi_name"), pdrReg.Item("pat_eng_name"))
                                Case "en"
                                    dtSche.Rows(jIndex).Item(iIndex) = IIf(pdrReg.Item("pat_eng_name").ToString.Trim <> "", pdrReg.Item("pat_eng_name"), pdrReg.Item("pat_chi_name"))
                            End Select
                        Else
                            Exit For
                        End If
                    End If
                Next
            End With
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Brings the on-screen timetable in line with a reload. It removes registrations that were
    ''' dropped, adds new ones, and removes then re-adds any whose names, staff, times, status or
    ''' prepaid value changed. When dbReg is Nothing the method does nothing. When dtReg is Nothing
    ''' it only reloads.
    ''' </summary>
    Public Sub refreshTimeTable(Optional ByVal pbType As Boolean = False)
        Try
            If dbReg Is Nothing Then
                Exit Sub
            End If
            If dbReg.DataSet IsNot Nothing Then
                dbReg.updateDataSet()
            End If
            Dim dr() As DataRow = Nothing
            If Not dtReg Is Nothing Then
                For Each drReg As DataRow In dtReg.Rows
                    ' Registrations present in the old snapshot but absent from the reload are
                    ' removed first, using the old row, so their cells are cleared before anything
                    ' is added.
                    dr = dbReg.DataTable.Select("reg_id = '" & drReg.Item("reg_id") & "'")
                    If dr.Length = 0 Then
                        removeAtTimeTable(drReg)
                    End If
                Next

                For Each drReg As DataRow In dbReg.DataTable.Rows
                    If pbType = False Then
                        ' The reload brings the names back encrypted; they are decrypted as in
                        ' dvReg, DBNull turning into "" for the later Trim comparisons.
                        drReg.Item("pat_chi_name") = clsOthers.AES_Decrypt(drReg.Item("pat_chi_name").ToString, Me.sDecryptCode)
                        ' With pbType True the names are compared and placed exactly as reloaded.
                        ' Only the default False path decrypts them first.
                        drReg.Item("pat_eng_name") = clsOthers.AES_Decrypt(drReg.Item("pat_eng_name").ToString, Me.sDecryptCode)
                        drReg.Item("pat_hkid") = clsOthers.AES_Decrypt(drReg.Item("pat_hkid").ToString, Me.sDecryptCode)
                    End If
                    dr = dtReg.Select("reg_id = '" & drReg.Item("reg_id") & "'")
                    If dr.Length = 0 Then
                        addToTimeTable(drReg)
                    Else
                        ' A difference in any one of these seven fields triggers a full
                        ' remove-and-add. Rows that are unchanged are left in place, so their
                        ' cells are not rewritten.
                        If dr(0).Item("pat_chi_name").ToString.Trim <> drReg.Item("pat_chi_name").ToString.Trim Or _
                            dr(0).Item("pat_eng_name").ToString.Trim <> drReg.Item("pat_eng_name").ToString.Trim Or _
                            dr(0).Item("staff_id") <> drReg.Item("staff_id") Or _
                            dr(0).Item("reg_start_time") <> drReg.Item("reg_start_time") Or _
                            dr(0).Item("reg_end_time") <> drReg.Item("reg_end_time") Or _
                            dr(0).Item("regStatus_id") <> drReg.Item("regStatus_id") Or _
                            dr(0).Item("reg_prepaid") <> drReg.Item("reg_prepaid") Then

                            removeAtTimeTable(dr(0))
                            addToTimeTable(drReg)
                        End If
                    End If
                Next
                ' Copy gives the snapshot its own rows, holding the names decrypted above, so the
                ' next refresh compares decrypted names with decrypted names.
                dtReg = dbReg.DataTable.Copy
            End If

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds room placements from a reload and returns dtRoom. There is no declared return type,
    ''' so the result is an Object. Every reloaded registration is passed to addToPrintRoomTimeTable
    ''' whether or not it changed, and no decryption is done here. dtRoom is returned even after an
    ''' exception.
    ''' </summary>
    Public Function refreshPrintRoomTable(Optional ByVal psLocationID As String = "")
        Dim dr() As DataRow = Nothing

        Try
            ' dbReg is not checked for Nothing here. A Nothing dbReg throws, the exception is
            ' caught, and dtRoom comes back unchanged.
            dbReg.updateDataSet()
            If Not dtReg Is Nothing Then
                For Each drReg As DataRow In dtReg.Rows
                    dr = dbReg.DataTable.Select("reg_id = '" & drReg.Item("reg_id") & "'")
                    If dr.Length = 0 Then
                        removeAtPrintRoomTimeTable(drReg)
                    End If
                Next

                For Each drReg As DataRow In dbReg.DataTable.Rows
                    dr = dtReg.Select("reg_id = '" & drReg.Item("reg_id") & "'")
                    addToPrintRoomTimeTable(drReg, psLocationID)
                Next

                dtReg = dbReg.DataTable.Copy
            End If

            Return dtRoom
        Catch ex As Exception
            EL.errLog(ex, "")
            Return dtRoom
        End Try
    End Function

    ''' <summary>
    ''' Does for dtRoom_CMP what refreshPrintRoomTable does for dtRoom, passing psLocationID on to
    ''' addToPrintRoom_CMPTimeTable for each reloaded registration. dtRoom_CMP is returned on
    ''' success and on exception.
    ''' </summary>
    Public Function refreshPrintRoom_CMPTable(Optional ByVal psLocationID As String = "")
        Dim dr() As DataRow = Nothing

        Try
            dbReg.updateDataSet()
            If Not dtReg Is Nothing Then
                For Each drReg As DataRow In dtReg.Rows
                    dr = dbReg.DataTable.Select("reg_id = '" & drReg.Item("reg_id") & "'")
                    If dr.Length = 0 Then
                        removeAtPrintRoom_CMPTimeTable(drReg)
                    End If
                Next

                For Each drReg As DataRow In dbReg.DataTable.Rows
                    dr = dtReg.Select("reg_id = '" & drReg.Item("reg_id") & "'")
                    addToPrintRoom_CMPTimeTable(drReg, psLocationID)
                Next
                ' The reload becomes the snapshot that both refreshTimeTable and the print
                ' refreshes compare with next time.
                dtReg = dbReg.DataTable.Copy
            End If

            Return dtRoom_CMP
        Catch ex As Exception
            EL.errLog(ex, "")
            Return dtRoom_CMP
        End Try
    End Function

#End Region
End Class
