' Wraps ADO.NET access to either SQL Server (SqlClient) or a Sybase SQL Anywhere database
' (AsaClient), chosen per instance by an Enm_Db value, with each Select Case picking the matching
' connection, adapter and command types. Callers register one data adapter per table name with
' CreateAdapter, or through GetSchema and GetDataset. They then fill DataSets, edit select
' parameters, run the stored select text as a command, and write changes back with Update.
' Transactions span calls: BeginTransaction opens the connection and stores the transaction, calls
' that pass UseTransaction leave the connection open, and Commit or Rollback closes it. Option
' Compare Text makes the = and <> string comparisons and the Select Case on strings in this file
' ignore letter case.
Option Compare Text

Imports System.Text
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports iAnywhere.Data
Imports iAnywhere.Data.AsaClient
Imports Tiger.Common
Namespace Mydata
Public Class Mydata

#Region " Properties "

    ''' <summary>
    ''' Constructors are the only readers of this value, so setting it affects instances created
    ''' afterwards, not existing ones.
    ''' </summary>
    Public Shared WriteOnly Property M_DefaultConnectionString() As String
        Set(ByVal Value As String)
            Dim s As String

            ' Appending String.Empty turns Nothing into an empty string, so Nothing and
            ' whitespace-only values both throw here instead of failing inside Trim.
            If (Value & String.Empty).Trim.Equals(String.Empty) Then
                s = "ต้องส่งค่ามาด้วย ConnectionString"
                Debug.Assert(False, s)
                Throw New Exception(s)
            End If

            _DefaultConnectionString = Value

        End Set
    End Property

    ''' <summary>
    ''' The parameterless and DataSet constructors copy this shared default into _adoCon, so set it
    ''' together with M_DefaultConnectionString before creating such instances.
    ''' </summary>
    Public Shared Property M_DefaultAdocon() As Enm_Db
        Set(ByVal Value As Enm_Db)
            Dim s As String

            If (CType(Value, String) & String.Empty).Trim.Equals(String.Empty) Then
                s = "ต้องส่งค่ามาด้วย AdoCon"
                Debug.Assert(False, s)
                Throw New Exception(s)
            End If

            _DefaultAdoCon = Value
        End Set
        Get
            Return _DefaultAdoCon
        End Get
    End Property

    ''' <summary>
    ''' Re-raised from the OrmData instance's own m_OnRowUpdated event by _orm_m_OnRowUpdated, so
    ''' subscribers of this object see OrmData's row updates.
    ''' </summary>
    Public Event m_OnRowUpdated(ByVal sender As Object, ByVal e As OrmEventArgs)

    ''' <summary>
    ''' The class-level adapters are assigned only inside Update. While they are assigned, their
    ''' RowUpdated handlers below run for each row, and Update clears them again in its Finally
    ''' block.
    ''' </summary>
    Private WithEvents da As SqlDataAdapter
    Private WithEvents dasy As AsaDataAdapter
    Private WithEvents _orm As OrmData

    ''' <summary>
    ''' Selects which field set (Sql* or Asa*) is used. The other set stays Nothing for the life of
    ''' the instance.
    ''' </summary>
    Private _adoCon As Enm_Db
    Private Conn As SqlConnection
    Private Cmd As SqlCommand
    ''' <summary>
    ''' Transaction started by BeginTransaction and attached to commands by calls that pass
    ''' UseTransaction; Commit clears it.
    ''' </summary>
    Private CTR As SqlTransaction
    Private Connsy As AsaConnection
    Private cmdsy As AsaCommand
    Private CTRsy As AsaTransaction

    Private _ds As DataSet
    ''' <summary>
    ''' Maps a lowercase table name to its SqlDataAdapter or AsaDataAdapter. Members reach
    ''' SelectCommand, Fill and FillSchema on these values by late binding, so a missing key yields
    ''' Nothing and the member call then fails.
    ''' </summary>
    Private DaList As New Hashtable

    Private Shared _DefaultConnectionString As String = String.Empty
    Private Shared _DefaultAdoCon As Enm_Db
    ''' <summary>
    ''' Identity column read by the RowUpdated handlers. Update sets it from its IdentityCol
    ''' argument and resets it to Nothing when it finishes.
    ''' </summary>
    Private _idencol As DataColumn

    Private _FormulaFieldDefinitions As New SortedList

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Only this constructor passes a DataSet to the OrmData instance. The others leave _orm
    ''' without one until the Dataset property is set.
    ''' </summary>
    Sub New(ByVal ds As DataSet)
        Dim s As String

        If ds Is Nothing Then
            s = "Dataset ห้ามว่าง"
            Throw New Exception(s)
        End If

        _ds = ds
        _adoCon = _DefaultAdoCon
        InitializeComponent(_DefaultConnectionString)
        _orm.Dataset = _ds
    End Sub

    ''' <summary>
    ''' Uses the shared defaults, so M_DefaultAdocon and M_DefaultConnectionString must be set
    ''' first.
    ''' </summary>
    Sub New()
        _adoCon = _DefaultAdoCon
        InitializeComponent(_DefaultConnectionString)
    End Sub


    Sub New(ByVal xType As Enm_Db)
        _adoCon = xType
        InitializeComponent(_DefaultConnectionString)
    End Sub
    ''' <summary>
    ''' Ignores both shared defaults; the connection string goes straight to the new connection,
    ''' which is not opened here.
    ''' </summary>
    Sub New(ByVal xType As Enm_Db, ByVal strcon As String)
        _adoCon = xType
        InitializeComponent(strcon)
    End Sub

    Private Sub InitializeComponent(ByVal strcon As String)
        Try

            Select Case _adoCon
                Case Enm_Db.SqlServer
                    Conn = New SqlConnection(strcon)
                Case Enm_Db.Sybase
                    Connsy = New AsaConnection(strcon)
            End Select
        Catch ex As Exception
            Throw ex
        End Try
        _orm = New OrmData(Me)
    End Sub

#End Region

#Region " AddParameter "

    ''' <summary>
    ''' Adds a typed parameter to the select command of a table's adapter, so CreateAdapter must
    ''' have run for that table first. If a parameter with the lowercase name already exists, it
    ''' returns without changing that parameter's type or value; EditParameter does that.
    ''' </summary>
    Public Sub AddParameter(ByVal TbName As String, ByVal FName As String, ByVal Ftype As String, ByVal Fvalue As Object)
        TbName = TbName.ToLower
        FName = FName.ToLower
        If DaList(TbName).SelectCommand.Parameters.IndexOf(FName) >= 0 Then
            Exit Sub
        End If
        Select Case _adoCon
            Case Enm_Db.SqlServer
                Dim sq1 As New System.Data.SqlClient.SqlParameter()
                sq1.ParameterName = FName
                ' Example: Ftype "nv" on SQL Server matches the "NV" case under Option Compare
                ' Text and yields SqlDbType.NVarChar. An unlisted code makes GetDataType return
                ' Nothing, which CType turns into the enum's zero value.
                sq1.SqlDbType = CType(GetDataType(Ftype), SqlDbType)
                sq1.Value = Fvalue
                DaList(TbName).SelectCommand.Parameters.add(sq1)
            Case Enm_Db.Sybase
                Dim Op As New iAnywhere.Data.AsaClient.AsaParameter
                Op.ParameterName = FName
                Op.AsaDbType = CType(GetDataType(Ftype), Global.iAnywhere.Data.AsaClient.AsaDbType)
                Op.Value = Fvalue
                DaList(TbName).SelectCommand.Parameters.add(Op)
        End Select
    End Sub

#End Region

#Region " EditParameter "

    ''' <summary>
    ''' Changes the type and value of a parameter found by its lowercase name. AddParameter must
    ''' have created it first, because this lookup does not add a missing parameter.
    ''' </summary>
    Public Sub EditParameter(ByVal tbName As String, ByVal ParamName As String, ByVal Ftype As String, ByVal Value As Object)
        tbName = tbName.ToLower
        ParamName = ParamName.ToLower
        Select Case _adoCon
            Case Enm_Db.SqlServer
                DaList(tbName).SelectCommand.Parameters.Item(ParamName).SqlDbType = CType(GetDataType(Ftype), SqlDbType)
                DaList(tbName).SelectCommand.Parameters.Item(ParamName).value = Value
            Case Enm_Db.Sybase
                DaList(tbName).SelectCommand.Parameters(ParamName).AsaDbType = CType(GetDataType(Ftype), Global.iAnywhere.Data.AsaClient.AsaDbType)
                DaList(tbName).SelectCommand.Parameters(ParamName).value = Value
        End Select
    End Sub

#End Region

    ''' <summary>
    ''' Default property, so obj("Table") returns the select command's parameter collection
    ''' directly; adding through it skips AddParameter's duplicate check.
    ''' </summary>
    Default Public ReadOnly Property SelectParam(ByVal tbName As String) As IDataParameterCollection
        Get
            tbName = tbName.ToLower
            Return DaList(tbName).SelectCommand.Parameters
        End Get

    End Property

    Private Sub SqlDataAdapter1_RowUpdated(ByVal sender As Object, ByVal e As SqlClient.SqlRowUpdatedEventArgs) Handles da.RowUpdated
        Dim xDr As DataRow
        If _idencol Is Nothing Then Exit Sub
        ' Identity

        If e.StatementType = StatementType.Insert Then

            xDr = e.Row

            ' The query uses the same connection and CTR, so inside a transaction it runs in the
            ' same session as the insert it follows.
            Cmd = New SqlCommand("select @@identity", Conn, CTR)
            Try
                ' Any failure here is swallowed and leaves the row's identity column unchanged.
                ' The value is written as a string and converted by the column's type.
                xDr(_idencol.ColumnName) = Cmd.ExecuteScalar.ToString()
            Catch ex As System.Exception
            End Try

            Cmd.Dispose()
            Cmd = Nothing
        End If


    End Sub

    ''' <summary>
    ''' Same identity write-back as the SQL Server handler, for the AsaDataAdapter that Update
    ''' assigns in Sybase mode.
    ''' </summary>
    Private Sub AsaDataAdapter1_RowUpdated(ByVal sender As Object, ByVal e As iAnywhere.Data.AsaClient.AsaRowUpdatedEventArgs) Handles dasy.RowUpdated
        Dim xDr As DataRow
        If _idencol Is Nothing Then Exit Sub
        ' Identity

        If e.StatementType = StatementType.Insert Then

            xDr = e.Row

            cmdsy = New AsaCommand("select @@identity", Connsy, CTRsy)
            Try
                xDr(_idencol.ColumnName) = cmdsy.ExecuteScalar.ToString()
            Catch ex As System.Exception
            End Try

            cmdsy.Dispose()
            cmdsy = Nothing
        End If


    End Sub

    ''' <summary>
    ''' Setting also hands the DataSet to the OrmData instance. Nothing is rejected before either
    ''' field changes.
    ''' </summary>
    Property Dataset() As DataSet
        Get
            Return _ds
        End Get
        Set(ByVal Value As DataSet)
            If Value Is Nothing Then
                Throw New Exception("Object DataSet is Nothing")
            Else
                _ds = Value
            End If
            _orm.Dataset = Value
        End Set
    End Property

    ReadOnly Property AdoCon() As Enm_Db
        Get
            Return _adoCon
        End Get
    End Property

    ''' <summary>
    ''' Returns the cached adapter for the table, or Nothing when CreateAdapter has not registered
    ''' it.
    ''' </summary>
    ReadOnly Property IAdapter(ByVal tbName As String) As IDbDataAdapter
        Get
            tbName = tbName.ToLower
            Return CType(DaList(tbName), System.Data.IDbDataAdapter)
        End Get
    End Property

    ''' <summary>
    ''' Returns the connection that matches _adoCon, in whatever open or closed state the last call
    ''' left it.
    ''' </summary>
    ReadOnly Property IConnection() As IDbConnection
        Get
            Select Case _adoCon
                Case Enm_Db.SqlServer
                    Return Conn
                Case Enm_Db.Sybase
                    Return Connsy
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Lowercasing the name makes "Orders" and "orders" the same key.
    ''' </summary>
    Public Function ContainsKey(ByVal tbName As String) As Boolean
        tbName = tbName.ToLower
        Return DaList.ContainsKey(tbName)
    End Function

    ''' <summary>
    ''' Every call returns the same OrmData instance, pointed at this table's adapter and name. A
    ''' reference kept from an earlier call therefore follows the table asked for most recently.
    ''' When no adapter is registered it returns Nothing and leaves _orm unchanged.
    ''' </summary>
    Public ReadOnly Property Item(ByVal tbName As String) As OrmData
        Get
            tbName = tbName.ToLower
            If DaList(tbName) Is Nothing Then
                Return Nothing
            Else
                _orm.Adapter = CType(DaList(tbName), System.Data.IDbDataAdapter)
                _orm.tbName = tbName
                Return _orm
            End If
        End Get

    End Property

    ''' <summary>
    ''' The setter applies sqlStrFormat only for SQL Server, matching how CreateAdapter stores text,
    ''' so a later CreateAdapter with the same raw SQL compares equal.
    ''' </summary>
    Public Property SelectCommandText(ByVal tbName As String) As String
        Get
            tbName = tbName.ToLower
            Return DaList(tbName).SelectCommand.CommandText
        End Get
        Set(ByVal Value As String)
            tbName = tbName.ToLower
            If _adoCon = Enm_Db.SqlServer Then
                Value = sqlStrFormat(Value)
            End If
            DaList(tbName).SelectCommand.CommandText = Value
        End Set
    End Property

    ''' <summary>
    ''' Registers the table's adapter once, bound to this instance's connection without opening it.
    ''' Calling again with the same SQL does nothing. Calling with different SQL throws, so the text
    ''' of an existing adapter has to be changed through SelectCommandText.
    ''' </summary>
    Public Sub CreateAdapter(ByVal strsql As String, ByVal tbname As String)
        Dim s As String
        tbname = tbname.ToLower
        If DaList.ContainsKey(tbname) Then
            ' The SQL is formatted first because the stored SQL Server text is the formatted one.
            ' String.Equals is an ordinal, case-sensitive comparison that Option Compare Text does
            ' not affect.
            If _adoCon = Enm_Db.SqlServer Then
                strsql = sqlStrFormat(strsql)
            End If
            If Not DaList(tbname).SelectCommand.CommandText.Equals(strsql) Then
                s = "CreateAdapter ซ้ำ โปรดดูวิธีใช้งาน Class ที่ถูกต้อง"
                Debug.Assert(False, "Programmer Error", s)
                Throw New Exception(s)
            End If
            Exit Sub
        End If

        Select Case _adoCon
            Case Enm_Db.SqlServer
                strsql = sqlStrFormat(strsql)
                DaList.Add(tbname, New SqlDataAdapter(strsql, Conn))

            Case Enm_Db.Sybase
                DaList.Add(tbname, New AsaDataAdapter(strsql, Connsy))
        End Select
    End Sub

    ''' <summary>
    ''' Fills the table's column schema, without rows, into dataDS under the lowercase table name.
    ''' If the table has no adapter yet, one is registered from strsql; a blank strsql with no
    ''' adapter throws. Returns the DataSet it was given.
    ''' </summary>
    Public Function GetSchema(ByVal dataDS As DataSet, ByVal tbName As String, Optional ByVal strsql As String = "") As DataSet
        Dim s As String
        tbName = tbName.ToLower
        If Not DaList.ContainsKey(tbName) Then
            If (strsql & String.Empty).Trim.Equals(String.Empty) Then
                s = "ไม่ได้ CreateAdapter หรือส่ง Sql มา"
                Debug.Assert(False, "Programmer Error", s)
                Throw New Exception(s)
            Else
                CreateAdapter(strsql, tbName)
            End If
        End If
        Try
            Select Case _adoCon
                Case Enm_Db.SqlServer
                    DaList(tbName).FillSchema(dataDS, SchemaType.Mapped, tbName)
                Case Enm_Db.Sybase
                    DaList(tbName).FillSchema(dataDS, SchemaType.Mapped, tbName)
            End Select
        Catch ex As Exception
            Throw ex
        End Try
        Return dataDS
    End Function

    ''' <summary>
    ''' One-off fill that neither uses nor registers a cached adapter. The local da and dasy shadow
    ''' the WithEvents fields, so no RowUpdated handler is attached. Fill opens a closed connection
    ''' and closes it again afterwards.
    ''' </summary>
    Public Sub GetDataset(ByVal dataDS As DataSet, ByVal tbName As String, ByVal strsql As String)

        tbName = tbName.ToLower
        Dim da As SqlDataAdapter
        Dim dasy As AsaDataAdapter

        Try
            Select Case _adoCon
                Case Enm_Db.SqlServer
                    da = New SqlDataAdapter(strsql, Conn)
                    da.Fill(dataDS, tbName)
                    da.Dispose()
                    da = Nothing
                Case Enm_Db.Sybase
                    dasy = New AsaDataAdapter(strsql, Connsy)
                    dasy.Fill(dataDS, tbName)
                    dasy.Dispose()
                    dasy = Nothing
            End Select
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Clears the table's existing rows, makes sure an adapter exists, can rebuild a P_ID counter
    ''' column, and then fills through the cached adapter. Columns the query returns are added to
    ''' whatever columns the table already has.
    ''' </summary>
    Public Sub GetDataset(ByVal dataDS As DataSet, ByVal tbName As String, ByVal AutoID As Boolean, Optional ByVal strsql As String = "")
        Dim s As String
        tbName = tbName.ToLower
        Try
            If dataDS.Tables.IndexOf(tbName) >= 0 Then
                dataDS.Tables(tbName).Clear()
            End If
            If Not DaList.ContainsKey(tbName) Then
                If (strsql & String.Empty).Trim.Equals(String.Empty) Then
                    s = "ไม่ได้ CreateAdapter หรือส่ง Sql มา"
                    Debug.Assert(False, "Programmer Error", s)
                    Throw New Exception(s)
                Else
                    CreateAdapter(strsql, tbName)
                End If
            End If
        Catch ex As Exception
            ' Shows the stack trace in a message box, then rethrows.
            MsgBox(ex.StackTrace)
            Throw ex
        End Try

        ' P_ID is removed and added again so its autoincrement seed restarts at 1 on every load.
        ' Example: filling three rows gives P_ID values 1, 2 and 3, even after an earlier load
        ' reached 10. When the table does not exist yet, it is created with only P_ID, and Fill
        ' adds the query's columns.
        If AutoID Then
            ' Any error while building P_ID is swallowed, and the fill still runs.
            Try
                If dataDS.Tables.IndexOf(tbName) >= 0 Then
                    Dim Xd As DataTable
                    Xd = dataDS.Tables(tbName)
                    If Xd.Columns.IndexOf("P_ID") >= 0 Then
                        Xd.Columns.Remove("P_ID")
                    End If
                    Xd.Columns.Add(New DataColumn("P_ID", GetType(Long)))
                    Xd.Columns.Item("P_ID").AutoIncrement = True
                    Xd.Columns.Item("P_ID").AutoIncrementStep = 1
                    Xd.Columns.Item("P_ID").AutoIncrementSeed = 1
                Else
                    Dim Xd As New DataTable(tbName)
                    Xd.Columns.Add(New DataColumn("P_ID", GetType(Long)))
                    Xd.Columns.Item("P_ID").AutoIncrement = True
                    Xd.Columns.Item("P_ID").AutoIncrementStep = 1
                    Xd.Columns.Item("P_ID").AutoIncrementSeed = 1
                    dataDS.Tables.Add(Xd)
                End If
            Catch exw As System.Exception
            End Try
        End If
        Try
            Select Case _adoCon
                Case Enm_Db.SqlServer
                    DaList(tbName).Fill(dataDS, tbName)
                Case Enm_Db.Sybase
                    DaList(tbName).Fill(dataDS, tbName)
            End Select
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Writes the table's pending changes back through a command builder. It returns False on every
    ''' path that returns; a failure surfaces as an exception. With no changes it returns before
    ''' touching the connection or _idencol.
    ''' </summary>
    Public Function Update(ByVal ds As DataSet, ByVal tbName As String, ByVal UseTransaction As Boolean, Optional ByVal IdentityCol As DataColumn = Nothing, Optional ByVal _UpdateSql As String = "") As Boolean
        Dim dt As DataTable
        Dim Cb As SqlCommandBuilder
        Dim Cbsy As AsaCommandBuilder

        tbName = tbName.ToLower
        ' GetChanges returns a copy holding only the changed rows, so updates sent through dt do
        ' not change row states in ds itself.
        dt = ds.Tables(tbName).GetChanges
        If dt Is Nothing Then
            Return False
        End If

        _idencol = IdentityCol

        Select Case _adoCon
            Case Enm_Db.SqlServer
                If Conn.State = ConnectionState.Closed Then
                    Conn.Open()
                End If
                Try
                    If _UpdateSql = String.Empty Then
                        ' Assigning the class-level field attaches the RowUpdated handler. A
                        ' non-empty _UpdateSql builds a one-off adapter instead of using the
                        ' cached one.
                        da = DaList(tbName)
                    Else
                        da = New SqlDataAdapter(_UpdateSql, Conn)
                    End If
                    ' The builder derives insert, update and delete commands from the adapter's
                    ' select command, which therefore has to return the table's key columns.
                    Cb = New SqlCommandBuilder(da)
                    If UseTransaction Then
                        ' The generated commands take their connection and transaction from the
                        ' select command, so attaching CTR here puts every write in the open
                        ' transaction. BeginTransaction must have run before this path.
                        da.SelectCommand.Transaction = CTR
                        If IdentityCol Is Nothing Then
                            ' Without an identity column, the copy's rows go in three passes:
                            ' deletes, then modified rows, then inserts. The transactional path
                            ' never calls AcceptChanges on ds, so its rows stay changed until the
                            ' caller accepts them, for example after Commit.
                            da.Update(dt.Select("", "", DataViewRowState.Deleted))
                            da.Update(dt.Select("", "", DataViewRowState.ModifiedCurrent))
                            da.Update(dt.Select("", "", DataViewRowState.Added))
                        Else
                            ' With an identity column, the original table is updated directly, so
                            ' the handler writes the new keys into ds's own rows.
                            da.Update(ds, tbName)
                        End If

                    Else
                        If IdentityCol Is Nothing Then
                            da.Update(dt)
                        Else
                            da.Update(ds, tbName)
                        End If
                        ' Without a transaction, the original table is accepted here, which marks
                        ' all its rows unchanged after the write.
                        ds.Tables(tbName).AcceptChanges()
                    End If

                    Return False
                Catch Sx As SqlException
                    Throw Sx
                Catch ex As System.Exception
                    Throw ex
                Finally
                    ' Inside a transaction the connection stays open so that Commit or Rollback
                    ' can finish it. Clearing da and _idencol detaches the identity handler until
                    ' the next Update.
                    If UseTransaction = False Then
                        Conn.Close()
                    End If
                    If Not Cb Is Nothing Then
                        Cb.Dispose()
                        Cb = Nothing
                    End If
                    _idencol = Nothing
                    da = Nothing
                End Try
            Case Enm_Db.Sybase

                If Connsy.State = ConnectionState.Closed Then
                    Connsy.Open()
                End If
                Try
                    If _UpdateSql = String.Empty Then
                        dasy = DaList(tbName)
                    Else
                        dasy = New AsaDataAdapter(_UpdateSql, Connsy)
                    End If
                    Cbsy = New AsaCommandBuilder(dasy)
                    ' Same three paths as the SQL Server branch, using CTRsy and the AsaClient
                    ' types.
                    If UseTransaction Then
                        dasy.SelectCommand.Transaction = CTRsy
                        If IdentityCol Is Nothing Then
                            dasy.Update(dt.Select("", "", DataViewRowState.Deleted))
                            dasy.Update(dt.Select("", "", DataViewRowState.ModifiedCurrent))
                            dasy.Update(dt.Select("", "", DataViewRowState.Added))
                        Else
                            dasy.Update(ds, tbName)

                        End If
                    Else
                        If IdentityCol Is Nothing Then
                            dasy.Update(dt)
                        Else
                            dasy.Update(ds, tbName)
                        End If
                        ds.Tables(tbName).AcceptChanges()
                    End If

                    Return False
                Catch sx As AsaException
                    Throw sx
                Catch ex As System.Exception
                    Throw ex
                Finally

                    If UseTransaction = False Then
                        Connsy.Close()
                    End If
                    If Not Cbsy Is Nothing Then
                        Cbsy.Dispose()
                        Cbsy = Nothing
                    End If
                    _idencol = Nothing
                    dasy = Nothing
                End Try

        End Select
    End Function

    ''' <summary>
    ''' Opens the connection if needed and keeps it open. Update, ExecuteNonQuery and ExecuteScalar
    ''' join the transaction only when called with UseTransaction set. Calling this again replaces
    ''' the stored transaction.
    ''' </summary>
    Public Sub BeginTransaction(Optional ByVal IsolationLevel As IsolationLevel = system.Data.IsolationLevel.ReadCommitted)
        Select Case _adoCon
            Case Enm_Db.SqlServer
                If Conn.State = ConnectionState.Closed Then
                    Conn.Open()

                End If
                CTR = Conn.BeginTransaction(IsolationLevel)
            Case Enm_Db.Sybase
                If Connsy.State = ConnectionState.Closed Then
                    Connsy.Open()
                End If
                CTRsy = Connsy.BeginTransaction(IsolationLevel)
        End Select

    End Sub

    ''' <summary>
    ''' Commit and Rollback both close the connection; only Commit clears the stored transaction
    ''' field.
    ''' </summary>
    Public Sub Commit()
        Select Case _adoCon
            Case Enm_Db.SqlServer
                CTR.Commit()
                Conn.Close()
                CTR = Nothing
            Case Enm_Db.Sybase
                CTRsy.Commit()
                Connsy.Close()
                CTRsy = Nothing
        End Select
    End Sub

    Public Sub Rollback()
        Select Case _adoCon
            Case Enm_Db.SqlServer
                CTR.Rollback()
                Conn.Close()
            Case Enm_Db.Sybase
                CTRsy.Rollback()
                Connsy.Close()
        End Select
    End Sub

    ''' <summary>
    ''' Runs ad-hoc SQL on the instance's connection, opening it if it is closed and leaving it open
    ''' afterwards. The command carries no transaction, so it is meant for use outside
    ''' BeginTransaction.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal QueryString As String) As Integer
        Dim xCmd As System.Data.IDbCommand
        If (QueryString & String.Empty).Trim.Equals(String.Empty) Then
            Throw New Exception("ไม่ได้ส่ง QueryString มา")
        End If
        Try
            Select Case _adoCon
                Case Enm_Db.SqlServer
                    xCmd = New SqlCommand(QueryString, Conn)
                Case Enm_Db.Sybase
                    xCmd = New AsaCommand(QueryString, Connsy)
            End Select
            If xCmd.Connection.State = ConnectionState.Closed Then
                xCmd.Connection.Open()
            End If
            Return xCmd.ExecuteNonQuery
        Catch ex As System.Exception
            Throw ex
        Finally
            xCmd.Dispose()
            xCmd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Executes the table adapter's select command as a non-query, with whatever parameters
    ''' AddParameter or EditParameter set, and returns True when it finishes. Without UseTransaction
    ''' the connection is closed afterwards, even if it was already open before the call.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal tbname As String, ByVal UseTransaction As Boolean) As Boolean
        Dim Sc As SqlCommand, xCmd As AsaCommand
        tbname = tbname.ToLower
        Select Case _adoCon
            Case Enm_Db.SqlServer
                Try
                    Sc = CType(DaList(tbname).SelectCommand, SqlCommand)

                    If Conn.State = ConnectionState.Closed Then
                        Conn.Open()
                    End If
                    If UseTransaction Then
                        Sc.Transaction = CTR
                    End If

                    Sc.ExecuteNonQuery()
                    Sc = Nothing
                    Exit Try
                Catch Sx As SqlException
                    Throw Sx
                Finally
                    If Not UseTransaction Then
                        Conn.Close()
                    End If
                End Try
                Return True

            Case Enm_Db.Sybase
                Try
                    xCmd = CType(DaList(tbname).SelectCommand, AsaCommand)

                    If Connsy.State = ConnectionState.Closed Then
                        Connsy.Open()
                    End If
                    If UseTransaction Then
                        xCmd.Transaction = CTRsy
                    End If

                    xCmd.ExecuteNonQuery()
                    xCmd = Nothing
                    Exit Try
                Catch Sy As AsaException
                    Throw Sy
                Finally
                    If Not UseTransaction Then
                        Connsy.Close()
                    End If
                    cmdsy = Nothing
                End Try
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Returns the first column of the first row from the table's select command as a string.
    ''' DBNull gives Nothing, and an empty result set also gives Nothing, because the provider
    ''' returns Nothing and CType keeps it. Example: a count of 5 comes back as "5".
    ''' </summary>
    Public Function ExecuteScalar(ByVal tbname As String, Optional ByVal UseTransaction As Boolean = False) As String
        Dim Sc As SqlCommand, xCmd As AsaCommand
        Dim returnstr As String = String.Empty
        Dim o As Object
        tbname = tbname.ToLower
        Select Case _adoCon
            Case Enm_Db.SqlServer
                Try
                    Sc = CType(DaList(tbname).SelectCommand, SqlCommand)

                    If Conn.State = ConnectionState.Closed Then
                        Conn.Open()
                    End If
                    If UseTransaction Then
                        Sc.Transaction = CTR
                    End If
                    Try
                        o = Sc.ExecuteScalar
                        If TypeOf o Is System.DBNull Then
                            returnstr = Nothing
                        Else
                            returnstr = CType(o, String)
                        End If

                    Catch ex As System.Exception
                        Throw ex
                    End Try
                    Sc = Nothing
                    Return returnstr
                Catch Sx As SqlException
                    Throw Sx

                Finally
                    If Not UseTransaction Then
                        Conn.Close()
                    End If
                End Try

            Case Enm_Db.Sybase
                Try
                    xCmd = CType(DaList(tbname).SelectCommand, AsaCommand)

                    If Connsy.State = ConnectionState.Closed Then
                        Connsy.Open()
                    End If
                    If UseTransaction Then
                        xCmd.Transaction = CTRsy
                    End If

                    Try
                        o = xCmd.ExecuteScalar
                        If TypeOf o Is System.DBNull Then
                            returnstr = Nothing
                        Else
                            returnstr = CType(o, String)
                        End If
                    Catch ex As System.Exception
                        Throw ex
                    End Try
                    xCmd = Nothing
                    Return returnstr
                Catch Sy As AsaException
                    Throw Sy

                Finally
                    If Not UseTransaction Then
                        Connsy.Close()
                    End If
                End Try
        End Select
    End Function

    ''' <summary>
    ''' Builds a list of _Tbl's columns that leaves out binary columns, reading only the reader's
    ''' schema. Example: for table emp with id (int), name (varchar) and photo (image), the result
    ''' is "emp.id,emp.name".
    ''' </summary>
    Public Function GetSelectNoPic(ByVal _Tbl As String) As String
        Dim sb As New StringBuilder
        Dim sql As String
        sql = "select * from " & _Tbl
        Select Case _adoCon
            Case Enm_Db.SqlServer
                Dim SC As SqlCommand
                Dim SQLReader As SqlDataReader
                Try
                    SC = New SqlCommand(sql, Conn)
                    If Conn.State = ConnectionState.Closed Then
                        Conn.Open()
                    End If

                    SQLReader = SC.ExecuteReader()
                    ' In GetSchemaTable the first column is ColumnName, and DataType holds the
                    ' .NET type, which prints as System.Byte[] for binary columns.
                    For Each row As DataRow In SQLReader.GetSchemaTable().Rows
                        If row("datatype").ToString.ToLower <> "system.byte[]" Then 'Column Picture
                            sb.Append(_Tbl + "." + row(0).ToString + ",")
                        End If
                    Next
                    SC = Nothing

                Catch Sx As SqlException
                    Throw Sx
                Finally
                    ' Closing the connection also ends the reader that was left open.
                    If Conn.State = ConnectionState.Open Then

                        Conn.Close()
                    End If
                End Try

            Case Enm_Db.Sybase

                Dim Sc As AsaCommand
                Dim SQLReader As AsaDataReader
                Try
                    Sc = New AsaCommand(sql, Connsy)
                    If Connsy.State = ConnectionState.Closed Then
                        Connsy.Open()
                    End If
                    SQLReader = Sc.ExecuteReader
                    For Each row As DataRow In SQLReader.GetSchemaTable().Rows
                        If row("datatype").ToString.ToLower <> "system.byte[]" Then 'Column Picture
                            sb.Append(_Tbl + "." + row(0).ToString + ",")
                        End If
                    Next
                    Sc = Nothing
                Catch sx As AsaException
                    Throw sx
                Finally
                    If Connsy.State = ConnectionState.Open Then

                        Connsy.Close()
                    End If
                End Try
        End Select
        ' Drops the trailing comma. If every column is binary, nothing was appended, and Remove
        ' with a negative start index throws.
        sb = sb.Remove(sb.Length - 1, 1)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies a row into another table by column name, so _dt must have every column of the source
    ''' row's table. The copy is added with state Added.
    ''' </summary>
    Public Sub AddRow(ByVal _dr As DataRow, ByVal _dt As DataTable)
        Dim dr As DataRow
        Dim dc As DataColumn
        dr = _dt.NewRow
        For Each dc In _dr.Table.Columns
            dr(dc.ColumnName) = _dr(dc)
        Next
        _dt.Rows.Add(dr)
    End Sub

    ''' <summary>
    ''' Reads the server's current time. The Finally block always closes the connection, including
    ''' when a transaction had kept it open.
    ''' </summary>
    Public Function GetDbDate() As Date
        Dim Sc As SqlCommand
        Dim xCmd As AsaCommand
        Dim sqlstr As String = "select CURRENT_TIMESTAMP"
        Dim ldt As Date
        Select Case _adoCon
            Case Enm_Db.SqlServer
                Try
                    Sc = New SqlCommand(sqlstr, Conn)
                    If Conn.State = ConnectionState.Closed Then
                        Conn.Open()
                    End If
                    ldt = CDate(Sc.ExecuteScalar)
                Catch ex As SqlException
                    Throw ex
                Finally
                    Conn.Close()
                End Try
            Case Enm_Db.Sybase
                Try
                    xCmd = New AsaCommand(sqlstr, Connsy)
                    If Connsy.State = ConnectionState.Closed Then
                        Connsy.Open()
                    End If
                    ldt = CDate(xCmd.ExecuteScalar)
                Catch ex As AsaException
                    Throw ex
                Finally
                    Connsy.Close()
                End Try
        End Select
        Return ldt
    End Function

    ''' <summary>
    ''' Returns a detached row of the same table holding the source values; the caller has to add it
    ''' to a table.
    ''' </summary>
    Public Function CopyRow(ByVal _dr As DataRow) As DataRow
        Dim dr As DataRow
        Dim dc As DataColumn
        dr = _dr.Table.NewRow
        For Each dc In _dr.Table.Columns
            dr(dc) = _dr(dc)
        Next
        Return dr
    End Function

    ''' <summary>
    ''' Reports the state of whichever connection _adoCon selects.
    ''' </summary>
    Public ReadOnly Property State() As ConnectionState
        Get
            Select Case _adoCon
                Case Enm_Db.SqlServer
                    Return Conn.State()
                Case Enm_Db.Sybase
                    Return Connsy.State
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Maps the short type codes to provider enums, matching codes in any letter case. SQL Server
    ''' knows nine codes. Sybase has no "NT", maps "NV" to VarChar and maps "NM" to Money. An
    ''' unmatched code falls through and returns Nothing.
    ''' </summary>
    Private Function GetDataType(ByVal ftype As String) As Object
        Select Case _adoCon
            Case Enm_Db.SqlServer
                Select Case ftype
                    Case "D"
                        Return SqlDbType.DateTime
                    Case "C"
                        Return SqlDbType.VarChar
                    Case "I"
                        Return SqlDbType.Int
                    Case "NV"
                        Return SqlDbType.NVarChar
                    Case "NM"
                        Return SqlDbType.Decimal
                    Case "NT"
                        Return SqlDbType.NText
                    Case "B"
                        Return SqlDbType.Bit
                    Case "T"
                        Return SqlDbType.Text
                    Case "IM"
                        Return SqlDbType.Image
                End Select
            Case Enm_Db.Sybase
                Select Case ftype
                    Case "D"
                        Return AsaDbType.TimeStamp
                    Case "C"
                        Return AsaDbType.VarChar
                    Case "I"
                        Return AsaDbType.Integer
                    Case "NV"
                        Return AsaDbType.VarChar
                    Case "NM"
                        Return AsaDbType.Money
                    Case "T"
                        Return AsaDbType.Text
                    Case "B"
                        Return AsaDbType.Bit
                    Case "IM"
                        Return AsaDbType.Image
                End Select
        End Select
    End Function

    Private Sub _orm_m_OnRowUpdated(ByVal sender As Object, ByVal e As OrmEventArgs) Handles _orm.m_OnRowUpdated
        RaiseEvent m_OnRowUpdated(sender, e)
    End Sub

    ''' <summary>
    ''' Delegates to MydataModule. CreateAdapter and SelectCommandText apply it only in SQL Server
    ''' mode.
    ''' </summary>
    Public Function sqlStrFormat(ByVal sqlstr As String) As String
        Return MydataModule.sqlStrFormat(sqlstr)
    End Function

End Class



End Namespace
