Imports System.Configuration
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports DLL_Registration
Imports MySqlConnector

''' <summary>
''' What every test starts from: the seed day in MariaDB and a shown host form holding the grids,
''' the practitioner colour panel and the seven status colour labels. A timer answers OK to every
''' dialog the class opens and keeps the texts of what it closed in Shown.
''' </summary>
Public MustInherit Class RegistrationTest
    Protected Const KEY As String = "test-key"
    Protected Shared ReadOnly D As Date = #1/5/2026#
    Protected frm As Form
    Protected grdTimeTable, grdRoom As DataGridView
    Protected tlpCMP As TableLayoutPanel
    Protected lblStatus(6) As Label
    Protected reg As clsRegistrtaion
    Protected Shown As New List(Of String)
    Dim closer As Timer

    <SetUp> Public Sub SetUpHost()
        Shown.Clear()
        exec(File.ReadAllText(Path.Combine(TestContext.CurrentContext.TestDirectory, "seed.sql")))
        storePatients(False)

        frm = New Form With {.Width = 1200, .Height = 900}
        grdTimeTable = New DataGridView With {.AllowUserToAddRows = False, .Dock = DockStyle.Left, .Width = 700}
        grdRoom = New DataGridView With {.AllowUserToAddRows = False, .Dock = DockStyle.Fill}
        tlpCMP = New TableLayoutPanel With {.ColumnCount = 2, .Dock = DockStyle.Bottom}
        frm.Controls.AddRange({grdRoom, grdTimeTable, tlpCMP})
        For i As Integer = 0 To 6
            lblStatus(i) = New Label With {.Dock = DockStyle.Top}
            frm.Controls.Add(lblStatus(i))
        Next

        reg = New clsRegistrtaion("en", 0)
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
        reg.DecryptCode = KEY
        frm.Show()

        closer = New Timer With {.Interval = 200}
        AddHandler closer.Tick, AddressOf closeDialogs
        closer.Start()
    End Sub

    <TearDown> Public Sub TearDownHost()
        closer.Stop()
        frm.Close()
    End Sub

    Private Sub closeDialogs(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
            If f IsNot frm Then
                Dim fiText = f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Shown.Add(f.Text & ": " & If(fiText Is Nothing, "", fiText.GetValue(f)))
                f.DialogResult = DialogResult.OK
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads the seed day at location 1 and builds the grids, in room mode with pbRoom, which reads
    ''' the names as stored: the patients are then stored in plain text.
    ''' </summary>
    Protected Sub load(Optional ByVal pbRoom As Boolean = False)
        If pbRoom Then storePatients(True)
        reg.fetchData(D, "1", pbRoom)
        reg.refreshLabelColor()
        Assert.That(reg.generateTimeTable(pbRoom), [Is].True)
    End Sub

    ''' <summary>"yyyy/MM/dd HH:mm" on the seed day.</summary>
    Protected Shared Function at(ByVal psTime As String) As String
        Return D.ToString("yyyy/MM/dd ") & psTime
    End Function

    ''' <summary>The row headers of the rows where a cell of pgrd holds psRegID, joined by ",".</summary>
    Protected Shared Function slotsOf(ByVal pgrd As DataGridView, ByVal psRegID As String) As String
        Return String.Join(",", From rw As DataGridViewRow In pgrd.Rows
                                Where rw.Cells.Cast(Of DataGridViewCell).Any(Function(c) c.ErrorText = psRegID)
                                Select CStr(rw.HeaderCell.Value))
    End Function

    Protected Shared Function cell(ByVal pgrd As DataGridView, ByVal psColumn As String, ByVal psSlot As String) As DataGridViewCell
        Return pgrd.Rows.Cast(Of DataGridViewRow).First(Function(rw) CStr(rw.HeaderCell.Value) = psSlot).Cells(psColumn)
    End Function

    Protected Shared Function exec(ByVal psSQL As String, ByVal ParamArray pValues() As Object) As Integer
        Return run(psSQL, pValues, Function(cmd) cmd.ExecuteNonQuery())
    End Function

    Protected Shared Function scalar(ByVal psSQL As String, ByVal ParamArray pValues() As Object) As Object
        Return run(psSQL, pValues, Function(cmd) cmd.ExecuteScalar())
    End Function

    ''' <summary>Runs psSQL on its own connection, pValues as the parameters @p0, @p1...</summary>
    Private Shared Function run(Of T)(ByVal psSQL As String, ByVal pValues() As Object, ByVal pRun As Func(Of MySqlCommand, T)) As T
        Using conn As New MySqlConnection(ConfigurationManager.ConnectionStrings("tcma").ConnectionString)
            conn.Open()
            Dim cmd As New MySqlCommand(psSQL, conn)
            For i As Integer = 0 To pValues.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, pValues(i))
            Next
            Return pRun(cmd)
        End Using
    End Function

    ''' <summary>A registration of P3 with S1 at location 1 (in room psRoomID), booked outside the class.</summary>
    Protected Shared Sub addRegistration(ByVal psRegID As String, ByVal pdtStart As Date, ByVal pdtEnd As Date, Optional ByVal psRoomID As String = "")
        exec("INSERT INTO registration (reg_id, pat_id, staff_id, reg_cmp_name_en, reg_start_time, reg_end_time, reg_location_id, room_id) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
             psRegID, "P3", "S1", "Dr Chan", pdtStart, pdtEnd, "1", psRoomID)
    End Sub

    ''' <summary>The rows of a print table that hold a value in psColumn, as "slot=value" joined by ",".</summary>
    Protected Shared Function filled(ByVal pdt As DataTable, ByVal psColumn As String) As String
        Return String.Join(",", From r As DataRow In pdt.Rows Where Not IsDBNull(r(psColumn)) Select r("sche_time_slot") & "=" & r(psColumn))
    End Function

    ''' <summary>Stores the patients P1 (pay group 1), P2 and P3, names and HKID encrypted with KEY or, with pbPlain, in plain text.</summary>
    Protected Shared Sub storePatients(ByVal pbPlain As Boolean)
        Dim stored As Func(Of String, String) = AddressOf encrypt
        If pbPlain Then stored = Function(s) s
        exec("DELETE FROM patient")
        exec("INSERT INTO patient VALUES ('P1', @p0, @p1, @p2, 1), ('P2', @p3, @p4, @p5, NULL), ('P3', @p6, @p7, @p8, NULL)",
             {"陳小明", "Chan Siu Ming", "A1234567", "李小華", "Lee Siu Wah", "B7654321", "黃大仙", "", "C1111111"}.Select(stored).ToArray)
    End Sub

    ''' <summary>A value stored as DLL_Others.clsOther.AES_Decrypt reads it.</summary>
    Protected Shared Function encrypt(ByVal psText As String) As String
        If psText = "" Then Return ""
        Using oAes As Aes = Aes.Create(), oSha As SHA256 = SHA256.Create()
            oAes.Key = oSha.ComputeHash(Encoding.UTF8.GetBytes(KEY))
            Dim bPlain() As Byte = Encoding.UTF8.GetBytes(psText)
            Return Convert.ToBase64String(oAes.IV.Concat(oAes.CreateEncryptor().TransformFinalBlock(bPlain, 0, bPlain.Length)).ToArray)
        End Using
    End Function
End Class
