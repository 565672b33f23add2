' Loads a clinic's registration list, schedule, practitioner list and room list from the database
' into views, and builds a time-table grid and a room grid from them. The caller assigns the grids
' and colour labels through the properties, sets DecryptCode, and then calls checkTimeTable and
' fetchData. fetchData fills dbReg, dbSche and dbCMP, and also dbRoom and dbCMPSche when pbType is
' True. generateTimeTable then reads those same fields, so fetchData must run first and with the
' same pbType. bTimeTableHasChange later re-queries the practitioner list and compares it with the
' dbCMP loaded earlier. Every message box picks its text from msLang and falls back to the tc
' text.
Imports System.Windows.Forms
Imports System.Data

Partial Public Class clsRegistrtaion
    Dim EL As New DLL_Error_Log.clsErrorLog
    Dim clsOthers As New DLL_Others.clsOther
    Dim clsSQL As New DLL_SQL.clsSQL

    ''' <summary>
    ''' dbReg and dbCMPSche start as Nothing. Only dvReg and dvCMPSche assign them, so anything that
    ''' reads them needs fetchData to have run first.
    ''' </summary>
    Dim dbReg As DLL_Connection.clsDB       '//Registration List
    ''' <summary>
    ''' These start as empty clsDB instances. dvSchedule, dvCMP and dvRoom replace them on each
    ''' call, so generateTimeTable and bTimeTableHasChange always read the most recent fetch.
    ''' </summary>
    Dim dbSche As New DLL_Connection.clsDB  '//Schedule Setting
    Dim dbCMP As New DLL_Connection.clsDB   '//CMP list
    Dim dbRoom As New DLL_Connection.clsDB  '//Room setting list
    Dim dbCMPSche As DLL_Connection.clsDB   '//CMP include schedule(surgery room)

    ''' <summary>
    ''' Only assigned in dvReg, as a Clone of the fetched registration table: it takes that table's
    ''' columns but none of its rows.
    ''' </summary>
    Dim dtReg As DataTable                  '//Registration List
    ''' <summary>
    ''' generateTimeTable adds one grid row per row here and uses each row's sche_time_slot as the
    ''' row header text.
    ''' </summary>
    Dim dtSche As New DataTable             '//Schedule Setting
    Dim dtRoom As New DataTable             '//Room setting list
    Dim dtRoom_CMP As New DataTable         '//CMP include schedule(surgery room)

    Dim grdTimeTable As DataGridView        '//Time table
    Dim grdRoom As DataGridView             '//Room table
    Dim tlpCMPLabel As TableLayoutPanel

    Dim lblCallColor As Label               '//Est color
    Dim lblWaitColor As Label               '//Consulted color
    Dim lblPayColor As Label                '//Pay color
    Dim lblDispenseColor As Label           '//Dispense Color
    Dim lblGetMedColor As Label             '//GetMed Color
    Dim lblFinishColor As Label             '//Treated color
    Dim lblCancelColor As Label             '//Cancel color

    ''' <summary>
    ''' checkTimeTable sets this from the general setting. Callers can also set it through
    ''' UseTimeTable.
    ''' </summary>
    Dim bUseTimeTable As Boolean = False    '//Check is user use time table setting
    ''' <summary>
    ''' generateTimeTable sets this to True when dbSche has any rows and to False when it has none.
    ''' </summary>
    Dim bScheExist As Boolean = False       '//Check schedule is exist
    Dim bEditMode As Boolean = False        '//Check is edit mode
    Dim drEditPat As DataRow                '//Store edit patient information
    Dim drPatInfo As DataRow                '//Store patient information for later register
    ''' <summary>
    ''' Starts at the moment the object is created. generateTimeTable overwrites it before it builds
    ''' the schedule, in both grid modes.
    ''' </summary>
    Dim dtMinSche As Date = Now             '//Store minimum schedule time
    Dim sDecryptCode As String
    Dim sPatID As String
    Dim sRegID As String
    Dim arrCMPColor As New ArrayList

    '//Appointment Modules
    Dim bAppointmentMode As Boolean = False '//Check is Appointment mode
    Dim dtAppointment As DataTable          '//Store appointment record

    ''' <summary>
    ''' Stays "tc" only until the constructor stores the caller's language.
    ''' </summary>
    Private msLang As String = "tc"
    Private miGuard As Integer = 0

    ''' <summary>
    ''' psLang selects the message and name language: "tc", "sc" or "en". Any other value shows the
    ''' tc messages.
    ''' </summary>
    Public Sub New(ByVal psLang As String, ByVal piGuard As Integer)
        Me.msLang = psLang
        Me.miGuard = piGuard
    End Sub

    Public Property TimeTable() As DataGridView
        Get
            Return (grdTimeTable)
        End Get
        Set(ByVal Value As DataGridView)
            grdTimeTable = Value
        End Set
    End Property

    Public Property Room() As DataGridView
        Get
            Return (grdRoom)
        End Get
        Set(ByVal Value As DataGridView)
            grdRoom = Value
        End Set
    End Property

    Public Property CMPLabel() As TableLayoutPanel
        Get
            Return tlpCMPLabel
        End Get
        Set(ByVal value As TableLayoutPanel)
            tlpCMPLabel = value
        End Set
    End Property

    Public Property CallColor() As Label
        Get
            Return lblCallColor
        End Get
        Set(ByVal Value As Label)
            lblCallColor = Value
        End Set
    End Property

    Public Property WaitColor() As Label
        Get
            Return lblWaitColor
        End Get
        Set(ByVal Value As Label)
            lblWaitColor = Value
        End Set
    End Property

    Public Property PayColor() As Label
        Get
            Return lblPayColor
        End Get
        Set(ByVal Value As Label)
            lblPayColor = Value
        End Set
    End Property

    Public Property DispenseColor() As Label
        Get
            Return lblDispenseColor
        End Get
        Set(ByVal Value As Label)
            lblDispenseColor = Value
        End Set
    End Property

    Public Property GetMedColor() As Label
        Get
            Return lblGetMedColor
        End Get
        Set(ByVal Value As Label)
            lblGetMedColor = Value
        End Set
    End Property

    Public Property FinishColor() As Label
        Get
            Return lblFinishColor
        End Get
        Set(ByVal Value As Label)
            lblFinishColor = Value
        End Set
    End Property

    Public Property CancelColor() As Label
        Get
            Return lblCancelColor
        End Get
        Set(ByVal Value As Label)
            lblCancelColor = Value
        End Set
    End Property

    Public Property UseTimeTable() As Boolean
        Get
            Return bUseTimeTable
        End Get
        Set(ByVal Value As Boolean)
            bUseTimeTable = Value
        End Set
    End Property

    Public Property ScheExist() As Boolean
        Get
            Return bScheExist
        End Get
        Set(ByVal Value As Boolean)
            bScheExist = Value
        End Set
    End Property

    Public Property EditMode() As Boolean
        Get
            Return bEditMode
        End Get
        Set(ByVal value As Boolean)
            bEditMode = value
        End Set
    End Property

    Public Property PatInfo() As DataRow
        Get
            Return drPatInfo
        End Get
        Set(ByVal value As DataRow)
            drPatInfo = value
        End Set
    End Property

    ''' <summary>
    ''' Overwritten by generateTimeTable whenever schedule rows exist, so any value set here before
    ''' that call is lost.
    ''' </summary>
    Public Property MinSche() As Date
        Get
            Return dtMinSche
        End Get
        Set(ByVal value As Date)
            dtMinSche = value
        End Set
    End Property

    ''' <summary>
    ''' The key dvReg passes both to fetchReg and to AES_Decrypt for the patient name and HKID
    ''' fields. Set it before calling fetchData.
    ''' </summary>
    Public Property DecryptCode() As String
        Get
            Return sDecryptCode
        End Get
        Set(ByVal value As String)
            sDecryptCode = value
        End Set
    End Property

    Public Property PatID() As String
        Get
            Return sPatID
        End Get
        Set(ByVal value As String)
            sPatID = value
        End Set
    End Property

    Public Property RegID() As String
        Get
            Return sRegID
        End Get
        Set(ByVal value As String)
            sRegID = value
        End Set
    End Property

    Public Property AppointmentMode() As Boolean
        Get
            Return bAppointmentMode
        End Get
        Set(ByVal value As Boolean)
            bAppointmentMode = value
        End Set
    End Property

    Public Property Appointment() As DataTable
        Get
            Return dtAppointment
        End Get
        Set(ByVal value As DataTable)
            dtAppointment = value
        End Set
    End Property

#Region "Check Data"
    ''' <summary>
    ''' The setting value is read as text: "0" turns the time table off, and any other value, such
    ''' as "1" or "00", turns it on. When the setting row is missing, a message is shown,
    ''' bUseTimeTable becomes False and the function still returns True. An exception shows a
    ''' message, is logged, and returns False.
    ''' </summary>
    Public Function checkTimeTable() As Boolean
        Dim dbGeneral As DLL_Connection.clsDB = Nothing
        Dim drGeneral() As DataRow = Nothing

        Try
            dbGeneral = New DLL_Connection.clsDB(clsSQL.fetchGeneralSetting)
            ' Only the first matching row counts if the settings table holds more than one
            ' sche_use_timetable entry.
            drGeneral = dbGeneral.DataTable.Select("genSet_name = 'sche_use_timetable'")

            If drGeneral.Length > 0 Then
                If drGeneral(0)("genSet_val").ToString = "0" Then
                    bUseTimeTable = False
                    checkTimeTable = False
                    Exit Function
                Else
                    bUseTimeTable = True
                    checkTimeTable = True
                    Exit Function
                End If
            Else
                Select Case msLang
                    Case "sc"
                        MsgBox("未能找到时间表设定", vbCritical + vbOKOnly, "警告")
                    Case "en"
                        MsgBox("Cannot find schedule setting", vbCritical + vbOKOnly, "Critical")
                    Case Else
                        MsgBox("未能找到時間表設定", vbCritical + vbOKOnly, "警告")
                End Select

                bUseTimeTable = False
                checkTimeTable = True

            End If
        Catch ex As Exception
            Select Case msLang
                Case "sc"
                    MsgBox("未能找到时间表设定, 请检查错误记录档", vbCritical + vbOKOnly, "警告")
                Case "en"
                    MsgBox("Cannot find schedule setting, please check error log", vbCritical + vbOKOnly, "Critical")
                Case Else
                    MsgBox("未能找到時間表設定, 請檢查錯誤記錄檔", vbCritical + vbOKOnly, "警告")
            End Select

            EL.errLog(ex, "")
            checkTimeTable = False
        Finally
            ' dbGeneral stays Nothing if its constructor threw, so the check avoids calling
            ' Dispose on Nothing.
            If dbGeneral IsNot Nothing Then dbGeneral.Dispose()
        End Try
    End Function
#End Region

#Region "Data View Related"
    ''' <summary>
    ''' Order matters: dvCMPSche passes dbCMP to setCMPSchedule, so dvCMP must run before it. dvCMP
    ''' is called with True so the practitioner list comes back with its ordering, which
    ''' generateTimeTable uses as the column order.
    ''' </summary>
    Public Sub fetchData(ByVal pdtReg As Date, Optional ByVal psLocationID As String = "", Optional ByVal pbType As Boolean = False)
        dvReg(pdtReg, psLocationID, pbType)
        dvSchedule(pdtReg, psLocationID)
        dvCMP(True, psLocationID)

        If pbType Then
            dvRoom(psLocationID)
            dvCMPSche(psLocationID, pdtReg)
        End If
    End Sub

    Public Sub fetchLocation(ByVal psLocationID As String)
        Dim dbLocation As DLL_Connection.clsDB

        Try
            dbLocation = New DLL_Connection.clsDB(clsSQL.fetchLocation)
        Catch ex As Exception
            MsgBox(ex.ToString)
            EL.errLog(ex, "")
        End Try
    End Sub

    Public Sub fetchLocation(ByVal pcmb As ComboBox)
        Dim dbLocation As DLL_Connection.clsDB

        Try
            dbLocation = New DLL_Connection.clsDB(clsSQL.fetchLocation)

            ' DataSource is cleared first so that changing DisplayMember and ValueMember does not
            ' rebind against the previous source. The new view is bound last, with both members
            ' already set.
            pcmb.DataSource = Nothing
            pcmb.DisplayMember = "location_name"
            pcmb.ValueMember = "location_id"
            pcmb.DataSource = dbLocation.DataView
        Catch ex As Exception
            MsgBox(ex.ToString)
            EL.errLog(ex, "")
        End Try
    End Sub

    Public Function fetchVisitedCount(ByVal psPatID As String) As String
        ' No Try block, so an empty result makes Rows(0) throw and the exception goes to the
        ' caller.
        Return (New DLL_Connection.clsDB(clsSQL.fetchVisitedCount(psPatID))).DataTable.Rows(0)("visited_count").ToString
    End Function

    Public Function fetchPayGrp(ByVal psPatID As String) As String
        Dim sPayGrp As String

        ' Every branch runs the same query. Only the language suffix of the name column differs.
        Select Case msLang
            Case "tc"
                ' Rows(0) requires the patient's row; for an unknown patient an exception reaches the
                ' caller. Any language other than sc or en reads the tc name.
                sPayGrp = (New DLL_Connection.clsDB(clsSQL.fetchPayGrp(psPatID))).DataTable.Rows(0)("payGrp_item_name_tc").ToString
            Case "sc"
                sPayGrp = (New DLL_Connection.clsDB(clsSQL.fetchPayGrp(psPatID))).DataTable.Rows(0)("payGrp_item_name_sc").ToString
            Case "en"
                sPayGrp = (New DLL_Connection.clsDB(clsSQL.fetchPayGrp(psPatID))).DataTable.Rows(0)("payGrp_item_name_en").ToString
            Case Else
                sPayGrp = (New DLL_Connection.clsDB(clsSQL.fetchPayGrp(psPatID))).DataTable.Rows(0)("payGrp_item_name_tc").ToString
        End Select

        Return sPayGrp
    End Function

    '//For Registration
    Public Function dvReg(ByVal pdtReg As Date, Optional ByVal psLocationID As String = "", Optional ByVal pbType As Boolean = False) As DataView
        Dim dtQueue As DataTable
        Dim bGetNewReg As Boolean = False

        ' Looks up the tcma schema catalogue for a registration_queue table. bGetNewReg becomes
        ' True only when that table exists and holds at least one row. A missing table or an empty
        ' one both leave it False, and the flag is passed to fetchReg.
        dtQueue = (New DLL_Connection.clsDB("SELECT * FROM information_schema.TABLES WHERE TABLE_SCHEMA = 'tcma' AND TABLE_NAME = 'registration_queue'")).DataTable
        If dtQueue.Rows.Count > 0 Then
            dtQueue = (New DLL_Connection.clsDB("SELECT reg_id FROM registration_queue LIMIT 1")).DataTable
            If dtQueue.Rows.Count > 0 Then
                bGetNewReg = True
            End If
        End If

        dbReg = New DLL_Connection.clsDB(clsSQL.fetchReg(pdtReg, Me.sDecryptCode, psLocationID, bGetNewReg))
        ' Copies only the column layout; the registration rows stay in dbReg.
        dtReg = dbReg.DataTable.Clone

        Dim iCtr As Integer

        ' In time-table mode (pbType False) the Chinese name, English name and HKID are decrypted
        ' in place through the DataView. Each write through a DataRowView changes the underlying
        ' row, so the view returned below carries plain text. In room mode the fields keep their
        ' stored values.
        If Not pbType Then
            With dbReg.DataView
                For iCtr = 0 To .Count - 1
                    .Item(iCtr).Item("pat_chi_name") = clsOthers.AES_Decrypt(.Item(iCtr).Item("pat_chi_name").ToString, Me.sDecryptCode)
                    .Item(iCtr).Item("pat_eng_name") = clsOthers.AES_Decrypt(.Item(iCtr).Item("pat_eng_name").ToString, Me.sDecryptCode)
                    .Item(iCtr).Item("pat_hkid") = clsOthers.AES_Decrypt(.Item(iCtr).Item("pat_hkid").ToString, Me.sDecryptCode)
                Next
            End With

        End If

        dvReg = dbReg.DataView
    End Function

    '//For Schedule
    Public Function dvSchedule(ByVal pdtReg As Date, Optional ByVal psLocationID As String = "") As DataView
        ' Each call replaces dbSche, and generateTimeTable reads the schedule rows from it.
        dbSche = New DLL_Connection.clsDB(clsSQL.fetchSche(pdtReg, psLocationID))
        dvSchedule = dbSche.DataView
    End Function

    '//For Color
    Public Function dvCMP(Optional ByVal bGetCmpOrder As Boolean = False, Optional ByVal psLocationID As String = "") As DataView
        ' bGetCmpOrder is passed through to fetchCMP. fetchData and bTimeTableHasChange both pass
        ' True, so both lists are fetched the same way.
        dbCMP = New DLL_Connection.clsDB(clsSQL.fetchCMP(bGetCmpOrder, psLocationID))
        dvCMP = dbCMP.DataView
    End Function

    '//For Room
    Public Function dvRoom(ByVal psLocationID As String) As DataView
        ' dbRoom supplies the room columns that generateTimeTable adds to grdRoom when pbType is
        ' True.
        dbRoom = New DLL_Connection.clsDB(clsSQL.fetchRoom(psLocationID))
        dvRoom = dbRoom.DataView
    End Function

    '//For CMP list with Room schedule
    Public Function dvCMPSche(ByVal psLocationID As String, ByVal pdtReg As Date) As DataView
        ' The query itself takes no location or date. setCMPSchedule gets those, together with the
        ' practitioner list already in dbCMP.
        dbCMPSche = New DLL_Connection.clsDB(clsSQL.fetchCMPSchedule)

        setCMPSchedule(psLocationID, dbCMP, pdtReg)

        dvCMPSche = dbCMPSche.DataView
    End Function

    ''' <summary>
    ''' Returns True when a fresh practitioner fetch differs from dbCMP in row count or contains a
    ''' staff_id that dbCMP lacks. Example: old {A, B} and fresh {A, C} have equal counts, but C is
    ''' not in ('A','B'), so the result is True. A pure reordering, such as {B, A}, gives False.
    ''' Errors are logged and give False.
    ''' </summary>
    Public Function bTimeTableHasChange(Optional ByVal psLocationID As String = "", Optional ByVal pdtReg As Date = Nothing) As Boolean
        Dim dbFreshCMP As New DLL_Connection.clsDB
        Dim arrCMP As New ArrayList

        Try
            ' With no practitioners loaded there is nothing to compare against, so the result is
            ' False.
            If Not dbCMP.DataView Is Nothing AndAlso dbCMP.DataView.Count > 0 Then

                ' The fresh list goes into a separate clsDB so that dbCMP stays untouched for the
                ' comparison.
                dbFreshCMP.setClsDB(clsSQL.fetchCMP(True, psLocationID), dbFreshCMP.Connection, True)

                ' When a location is given, the fresh list gets the same setCMPSchedule step that
                ' dvCMPSche applies to dbCMP, so both sides are shaped alike.
                If Not psLocationID = "" Then
                    setCMPSchedule(psLocationID, dbFreshCMP, pdtReg)
                End If

                If Not dbFreshCMP.DataView.Count = dbCMP.DataView.Count Then
                    bTimeTableHasChange = True

                    Exit Function
                End If

                For iCtr As Integer = 0 To dbCMP.DataView.Count - 1
                    arrCMP.Add(dbCMP.DataView.Item(iCtr).Item("staff_id").ToString.Trim)
                Next

                ' Builds a filter like staff_id NOT IN ('A','B') from the trimmed old IDs. Any
                ' fresh row that matches it is a practitioner missing from the loaded list.
                If dbFreshCMP.DataTable.Select("staff_id NOT IN ('" & Join(arrCMP.ToArray, "','") & "')").Length > 0 Then
                    bTimeTableHasChange = True

                    Exit Function
                End If
            End If

            bTimeTableHasChange = False
        Catch ex As Exception
            EL.errLog(ex, "")
            bTimeTableHasChange = False
        Finally
            ' Runs on every exit path, including the early Exit Function returns above.
            dbFreshCMP.Dispose()
        End Try
    End Function
#End Region

#Region "Generate Timetable"
    ''' <summary>
    ''' Clears and rebuilds the grids from dbSche, dbCMP and, in room mode, dbRoom. It returns True
    ''' on success. It returns False with a message when there are no schedule rows or no
    ''' practitioners, and returns False without a message after logging an exception.
    ''' </summary>
    Public Function generateTimeTable(Optional ByVal pbType As Boolean = False) As Boolean
        Dim dtStartTime, dtEndTime As Date
        Dim iPeriod As Integer = 0

        Try
            grdTimeTable.Rows.Clear()
            grdTimeTable.Columns.Clear()

            If pbType Then
                grdRoom.Rows.Clear()
                grdRoom.Columns.Clear()
            End If
            '//Add column to table
            '//Add Schedule / Time slot
            '//Add CMP
            '//Add room setting
            With dbSche.DataView
                If .Count > 0 Then
                    bScheExist = True

                    ' Scroll bars are switched off while columns and rows are rebuilt and set back
                    ' to Both further down on the success path.
                    grdTimeTable.ScrollBars = ScrollBars.None
                    If pbType Then
                        grdRoom.ScrollBars = ScrollBars.None
                    End If

                    ' Time-table mode always starts at the morning start time of the first row.
                    ' The end time is the end of the latest session flagged "1", checked as night,
                    ' then afternoon, then morning. Example: am=1, pm=1, night=0 gives the
                    ' afternoon end time. With no session flagged, dtEndTime keeps the default
                    ' Date value.
                    If Not pbType Then          '//Timetable setting
                        With dbSche.DataView
                            dtStartTime = .Item(0).Item("schedule_am_start_time")

                            If .Item(0).Item("schedule_night_duty").ToString.Trim = "1" Then
                                dtEndTime = .Item(0).Item("schedule_night_end_time")
                            ElseIf .Item(0).Item("schedule_pm_duty").ToString.Trim = "1" Then
                                dtEndTime = .Item(0).Item("schedule_pm_end_time")
                            ElseIf .Item(0).Item("schedule_am_duty").ToString.Trim = "1" Then
                                dtEndTime = .Item(0).Item("schedule_am_end_time")
                            End If

                            iPeriod = .Item(0).Item("schedule_period")
                            ' Takes the morning start time of the last schedule row, whatever its
                            ' duty flags are.
                            Me.dtMinSche = .Item(.Count - 1).Item("schedule_am_start_time")
                        End With
                    Else                        '//Room setting
                        With dbSche.DataView


                            '//Get start time
                            If .Item(0).Item("schedule_am_duty").ToString.Trim = "1" Then
                                dtStartTime = .Item(0).Item("schedule_am_start_time")
                            ElseIf .Item(0).Item("schedule_pm_duty").ToString.Trim = "1" Then
                                dtStartTime = .Item(0).Item("schedule_pm_start_time")
                            ElseIf .Item(0).Item("schedule_night_duty").ToString.Trim = "1" Then
                                dtStartTime = .Item(0).Item("schedule_night_start_time")
                            End If


                            '//Get end time
                            If .Item(0).Item("schedule_night_duty").ToString.Trim = "1" Then
                                dtEndTime = .Item(0).Item("schedule_night_end_time")
                            ElseIf .Item(0).Item("schedule_pm_duty").ToString.Trim = "1" Then
                                dtEndTime = .Item(0).Item("schedule_pm_end_time")
                            ElseIf .Item(0).Item("schedule_am_duty").ToString.Trim = "1" Then
                                dtEndTime = .Item(0).Item("schedule_am_end_time")
                            End If

                            iPeriod = .Item(0).Item("schedule_period")

                        End With

                        '//Find min schedule
                        Me.dtMinSche = Today
                        ' Walks the schedule rows from last to first and stops at the first row
                        ' with any flagged session, taking the earliest flagged session in that
                        ' row. Example: if the last row has all flags "0" and the row before it
                        ' has pm "1", the result is that row's afternoon start. If no row has a
                        ' flag set, the value stays Today.
                        For iCtr As Integer = dbSche.DataView.Count - 1 To 0 Step -1
                            If dbSche.DataView.Item(iCtr).Item("schedule_am_duty").ToString.Trim = "1" Then
                                Me.dtMinSche = dbSche.DataView.Item(iCtr).Item("schedule_am_start_time")

                                Exit For
                            ElseIf dbSche.DataView.Item(iCtr).Item("schedule_pm_duty").ToString.Trim = "1" Then
                                Me.dtMinSche = dbSche.DataView.Item(iCtr).Item("schedule_pm_start_time")

                                Exit For
                            ElseIf dbSche.DataView.Item(iCtr).Item("schedule_night_duty").ToString.Trim = "1" Then
                                Me.dtMinSche = dbSche.DataView.Item(iCtr).Item("schedule_night_start_time")

                                Exit For
                            End If
                        Next
                    End If

                    '//Generate Schedule / Time Slot
                    Call generateSchedule(dtStartTime, dtEndTime, iPeriod)

                    '//Generate CMP
                    If dbCMP.DataView.Count = 0 Then
                        Select Case msLang
                            Case "tc"
                                MsgBox("沒有醫師資料", vbCritical + vbOKOnly, "提示")
                            Case "sc"
                                MsgBox("没有医师资料", vbCritical + vbOKOnly, "提示")
                            Case "en"
                                MsgBox("No CMP data", vbCritical + vbOKOnly, "Information")
                            Case Else
                                MsgBox("沒有醫師資料", vbCritical + vbOKOnly, "提示")
                        End Select
                        generateTimeTable = False
                        Exit Function
                    End If


                    Dim sCMPName As String

                    For iCtr As Integer = 0 To dbCMP.DataView.Count - 1

                        ' The column is picked by language suffix, so "en" reads staff_name_en.
                        sCMPName = dbCMP.DataView.Item(iCtr).Item("staff_name_" & msLang).ToString

                        ' An empty name falls back to the other two languages in a fixed order. tc
                        ' tries sc and then en, sc tries tc and then en, and en tries tc and then
                        ' sc. A language outside these three keeps the empty name.
                        If String.IsNullOrEmpty(sCMPName) Then
                            Select Case msLang
                                Case "tc"
                                    sCMPName = IIf(String.IsNullOrEmpty(dbCMP.DataView.Item(iCtr).Item("staff_name_sc").ToString), dbCMP.DataView.Item(iCtr).Item("staff_name_en").ToString, dbCMP.DataView.Item(iCtr).Item("staff_name_sc").ToString)
                                Case "sc"
                                    sCMPName = IIf(String.IsNullOrEmpty(dbCMP.DataView.Item(iCtr).Item("staff_name_tc").ToString), dbCMP.DataView.Item(iCtr).Item("staff_name_en").ToString, dbCMP.DataView.Item(iCtr).Item("staff_name_tc").ToString)
                                Case "en"
                                    sCMPName = IIf(String.IsNullOrEmpty(dbCMP.DataView.Item(iCtr).Item("staff_name_tc").ToString), dbCMP.DataView.Item(iCtr).Item("staff_name_sc").ToString, dbCMP.DataView.Item(iCtr).Item("staff_name_tc").ToString)
                            End Select
                        End If

                        ' Columns are added in dbCMP row order, with one column per practitioner,
                        ' and the staff_id is passed along with the display name.
                        Call clsOthers.addColumn(grdTimeTable, sCMPName, dbCMP.DataView.Item(iCtr).Item("staff_id").ToString, 150, DataGridViewAutoSizeColumnMode.NotSet, True, True, DataGridViewColumnSortMode.NotSortable, Nothing, DataGridViewContentAlignment.MiddleCenter, Nothing)
                    Next

                    '//Generate Room
                    If pbType Then
                        If dbRoom.DataView.Count > 0 Then
                            For iCtr As Integer = 0 To dbRoom.DataView.Count - 1
                                Call clsOthers.addColumn(grdRoom, dbRoom.DataView.Item(iCtr).Item("room_name").ToString, dbRoom.DataView.Item(iCtr).Item("room_id").ToString, 150, DataGridViewAutoSizeColumnMode.NotSet, True, True, DataGridViewColumnSortMode.NotSortable, Nothing, DataGridViewContentAlignment.MiddleCenter, Nothing)
                            Next
                        End If
                    End If

                    ' Both grids get one row per dtSche row. The room grid only gets rows when it
                    ' already has columns, because a DataGridView cannot add rows while it has no
                    ' columns.
                    For iCtr As Integer = 0 To dtSche.Rows.Count - 1
                        grdTimeTable.Rows.Add()
                        grdTimeTable.Rows(iCtr).HeaderCell.Value = dtSche.Rows(iCtr).Item("sche_time_slot")

                        If pbType Then
                            If grdRoom.ColumnCount > 0 Then
                                grdRoom.Rows.Add()
                                grdRoom.Rows(iCtr).HeaderCell.Value = dtSche.Rows(iCtr).Item("sche_time_slot")

                            End If
                        End If

                    Next

                    ' RowCount - 1 is the grid's last row. If the grid allows users to add rows,
                    ' that row is the new-row placeholder rather than the last time slot.
                    grdTimeTable.Rows(grdTimeTable.RowCount - 1).Visible = False

                    If pbType Then
                        If grdRoom.ColumnCount > 0 Then
                            grdRoom.Rows(grdRoom.RowCount - 1).Visible = False
                        End If
                    End If


                    With grdTimeTable
                        ' The row headers that hold the slot text get a fixed width of 120 here
                        ' and 90 on the room grid below. Resizing is disabled so the widths stay
                        ' fixed.
                        .RowHeadersWidth = 120
                        .RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing
                        .ScrollBars = ScrollBars.Both
                    End With

                    If pbType Then
                        With grdRoom
                            .RowHeadersWidth = 90
                            .RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing
                            .ScrollBars = ScrollBars.Both
                        End With

                        '//Setup Duty and Rest Time
                        Call setRestTimeTable(dbSche.DataTable.Rows(0))

                    End If

                    generateTimeTable = True
                    Exit Function
                Else
                    bScheExist = False

                    Select Case msLang
                        Case "tc"
                            MsgBox("沒有設定營業時間表, 請先在一般設定中設定營業時間", vbInformation + vbOKOnly, "提示")
                        Case "sc"
                            MsgBox("没有设定营业时间表, 请先在一般设定中设定营业时间", vbInformation + vbOKOnly, "提示")
                        Case "en"
                            MsgBox("Timetable setting is not activated, please activate timetable setting in Settings first", vbInformation + vbOKOnly, "Information")
                        Case Else
                            MsgBox("沒有設定營業時間表, 請先在一般設定中設定營業時間", vbInformation + vbOKOnly, "提示")
                    End Select

                    generateTimeTable = False
                    Exit Function
                End If

            End With
        Catch ex As Exception
            ' generateTimeTable is never assigned on this path, so the function returns False, its
            ' default, and shows no message.
            EL.errLog(ex, "")

            Exit Function
        End Try
    End Function
#End Region
End Class
