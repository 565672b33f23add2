Imports System.Configuration
Imports MySqlConnector

''' <summary>
''' The data layer: runs a query on the tcma database and holds its result. The connection string
''' is the host program's connection string setting "tcma" (its .config file). A query is either
''' plain SQL text or a MySqlCommand with its parameters, as DLL_SQL.clsSQL builds them.
''' </summary>
Public Class clsDB
    Implements IDisposable

    Dim EL As New DLL_Error_Log.clsErrorLog
    Dim moConnection As MySqlConnection
    Dim moCommand As MySqlCommand           '//The query behind DataSet, run again by updateDataSet
    Dim moDataSet As DataSet
    Dim moTransaction As MySqlTransaction

    Public Sub New()
        moConnection = New MySqlConnection(ConfigurationManager.ConnectionStrings("tcma").ConnectionString)
    End Sub

    Public Sub New(ByVal pSQL As Object)
        Me.New()
        setClsDB(pSQL, moConnection, False)
    End Sub

    Public ReadOnly Property Connection() As MySqlConnection
        Get
            Return moConnection
        End Get
    End Property

    Public ReadOnly Property DataSet() As DataSet
        Get
            Return moDataSet
        End Get
    End Property

    ''' <summary>The first table of the result, Nothing before a query has run.</summary>
    Public ReadOnly Property DataTable() As DataTable
        Get
            If moDataSet Is Nothing OrElse moDataSet.Tables.Count = 0 Then Return Nothing
            Return moDataSet.Tables(0)
        End Get
    End Property

    ''' <summary>A new view of DataTable on each call, so a RowFilter stays with the view it was set on.</summary>
    Public ReadOnly Property DataView() As DataView
        Get
            If DataTable Is Nothing Then Return Nothing
            Return New DataView(DataTable)
        End Get
    End Property

    ''' <summary>Runs pSQL on pConnection into this object; pbLog also writes a failure to the error log.</summary>
    Public Sub setClsDB(ByVal pSQL As Object, ByVal pConnection As MySqlConnection, ByVal pbLog As Boolean)
        Try
            moConnection = pConnection
            moCommand = toCommand(pSQL)
            moDataSet = New DataSet
            fill(moCommand, moDataSet.Tables.Add)
        Catch ex As Exception
            If pbLog Then EL.errLog(ex, "")
            Throw
        End Try
    End Sub

    ''' <summary>Runs the same query again and refreshes DataTable in place, so the views of it see the new rows.</summary>
    Public Sub updateDataSet()
        DataTable.Clear()
        fill(moCommand, DataTable)
    End Sub

    ''' <summary>The value of psColumn in the first row, "" when there is no row.</summary>
    Public Function sExReader(ByVal pSQL As Object, ByVal psColumn As String) As String
        Dim dt As New DataTable
        fill(toCommand(pSQL), dt)
        If dt.Rows.Count = 0 Then Return ""
        Return dt.Rows(0).Item(psColumn).ToString
    End Function

    ''' <summary>
    ''' Runs an insert or update on database psDatabase, inside the transaction of beginTransaction
    ''' when one is open (a failure rolls it back). Returns False on failure; pbLog writes the
    ''' failure with psLogText to the error log.
    ''' </summary>
    Public Function bExNonQuery(ByVal pSQL As Object, ByVal pbLog As Boolean, ByVal psLogText As String, ByVal psDatabase As String) As Boolean
        Try
            Dim cmd As MySqlCommand = toCommand(pSQL)
            If moConnection.State <> ConnectionState.Open Then moConnection.Open()
            moConnection.ChangeDatabase(psDatabase)
            cmd.ExecuteNonQuery()
            If moTransaction Is Nothing Then moConnection.Close()
            Return True
        Catch ex As Exception
            If pbLog Then EL.errLog(ex, psLogText)
            endTransaction(False)
            Return False
        End Try
    End Function

    Public Function beginTransaction(ByVal pbLog As Boolean, ByVal psLogText As String) As Boolean
        Try
            If moConnection.State <> ConnectionState.Open Then moConnection.Open()
            moTransaction = moConnection.BeginTransaction()
            Return True
        Catch ex As Exception
            If pbLog Then EL.errLog(ex, psLogText)
            Return False
        End Try
    End Function

    Public Function bCommitTransaction(ByVal pbLog As Boolean) As Boolean
        Try
            endTransaction(True)
            Return True
        Catch ex As Exception
            If pbLog Then EL.errLog(ex, "")
            endTransaction(False)
            Return False
        End Try
    End Function

    ''' <summary>A new key for psKeyName: psPrefix, the time to the second and four random digits.</summary>
    Public Function sGetPrimaryKey(ByVal psKeyName As String, ByVal psPrefix As String) As String
        Static oRandom As New Random
        Return psPrefix & Now.ToString("yyyyMMddHHmmss") & oRandom.Next(10000).ToString("0000")
    End Function

    Public Function bHasPrimaryKey(ByVal psTable As String, ByVal psColumn As String, ByVal psValue As String) As Boolean
        Dim cmd As New MySqlCommand("SELECT COUNT(*) AS iCount FROM `" & psTable & "` WHERE `" & psColumn & "` = @value")
        cmd.Parameters.AddWithValue("@value", psValue)
        Return sExReader(cmd, "iCount") <> "0"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        endTransaction(False)
        moConnection.Dispose()
    End Sub

    Private Function toCommand(ByVal pSQL As Object) As MySqlCommand
        Dim cmd As MySqlCommand = TryCast(pSQL, MySqlCommand)
        If cmd Is Nothing Then cmd = New MySqlCommand(CStr(pSQL))
        cmd.Connection = moConnection
        cmd.Transaction = moTransaction
        Return cmd
    End Function

    Private Sub fill(ByVal pcmd As MySqlCommand, ByVal pdt As DataTable)
        pcmd.Transaction = moTransaction
        Using da As New MySqlDataAdapter(pcmd)
            da.Fill(pdt)
        End Using
    End Sub

    ''' <summary>Commits or rolls back the open transaction, if any, and closes the connection.</summary>
    Private Sub endTransaction(ByVal pbCommit As Boolean)
        If moTransaction IsNot Nothing Then
            Dim oTransaction As MySqlTransaction = moTransaction
            moTransaction = Nothing
            If pbCommit Then oTransaction.Commit() Else oTransaction.Rollback()
        End If
        moConnection.Close()
    End Sub
End Class
