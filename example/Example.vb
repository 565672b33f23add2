Imports DLL_Registration

''' <summary>
''' The registration form's part, and no more: the grids, the practitioner colour panel and the
''' seven status colour labels handed to clsRegistrtaion, today's day at location 1 loaded and
''' drawn in room mode, on the names as stored. A click on a practitioner's colour label runs
''' changeColor.
''' </summary>
Module Example
    Sub Main()
        Dim frm As New Form With {.Text = "Registration " & Today.ToString("yyyy/MM/dd"), .Width = 1280, .Height = 900}
        Dim grdTimeTable As New DataGridView With {.AllowUserToAddRows = False, .Dock = DockStyle.Fill}
        Dim grdRoom As New DataGridView With {.AllowUserToAddRows = False, .Dock = DockStyle.Right, .Width = 480}
        Dim tlpCMP As New TableLayoutPanel With {.ColumnCount = 2, .Dock = DockStyle.Bottom, .Height = 120}
        Dim pnlStatus As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 30}
        Dim lblStatus() As Label = (From s In {"Call", "Wait", "Pay", "Dispense", "Get medicine", "Finish", "Cancel"}
                                    Select New Label With {.Text = s, .AutoSize = True}).ToArray
        pnlStatus.Controls.AddRange(lblStatus)
        frm.Controls.AddRange({grdTimeTable, grdRoom, tlpCMP, pnlStatus})

        Dim reg As New clsRegistrtaion("en", 0)
        reg.TimeTable = grdTimeTable
        reg.Room = grdRoom
        reg.CMPLabel = tlpCMP
        reg.CallColor = lblStatus(0)
        reg.WaitColor = lblStatus(1)
        reg.PayColor = lblStatus(2)
        reg.DispenseColor = lblStatus(3)
        reg.GetMedColor = lblStatus(4)
        reg.FinishColor = lblStatus(5)
        reg.CancelColor = lblStatus(6)
        frm.Show()

        If reg.checkTimeTable() AndAlso reg.UseTimeTable Then
            reg.fetchData(Today, "1", True)
            reg.refreshLabelColor()
            If reg.generateTimeTable(True) Then
                reg.refreshCMPSchedule(Today, "1")
                reg.refreshTimeTable(True)
                reg.refreshRoomTable()
                reg.setCMPLabel(0)
            End If
        End If
        Application.Run(frm)
    End Sub
End Module
