' Wraps one data adapter, either a SqlDataAdapter or an AsaDataAdapter chosen by the Enm_Db value
' taken from Mydata, together with the DataSet and table name it serves. Fill loads or reloads
' that table through the adapter's select command. Update sends only the changed rows back, in the
' order deleted, modified, added, through a command builder, optionally inside a caller's
' OrmTransection. While Update runs, the adapter sits in a WithEvents field, so its RowUpdated
' handlers raise m_OnRowUpdated for each row, reading @@identity after inserts. Adapter, Dataset
' and tbName must be assigned before Fill or Update; _OT and the WithEvents fields hold state only
' for the length of one Update call.
Option Strict On
Option Explicit On
Option Infer Off
Imports System.Data
Imports System.Data.SqlClient
Imports iAnywhere.Data.AsaClient
Imports Tiger.Common

Namespace Mydata

    Public NotInheritable Class OrmData
#Region "ตัวแปร"
        ''' <summary>
        ''' Assigned only inside Update and set back to Nothing in its Finally; because it is
        ''' WithEvents, RowUpdated is handled only while it holds the adapter, so Fill never raises
        ''' m_OnRowUpdated.
        ''' </summary>
        Dim WithEvents da As SqlDataAdapter
        Dim WithEvents dasy As AsaDataAdapter
        ''' <summary>
        ''' Raised once per written row, with the tbName field as sender; for inserts the args also
        ''' carry the identity read back.
        ''' </summary>
        Friend Event m_OnRowUpdated(sender As Object, e As OrmEventArgs)
        ''' <summary>
        ''' Must be a SqlDataAdapter or AsaDataAdapter matching _adoCon; the CType casts in Fill and
        ''' Update throw otherwise, and every I-property reads its SelectCommand.
        ''' </summary>
        Friend Adapter As IDbDataAdapter
        ''' <summary>
        ''' Table name used by Fill() and Update(OrmTransection); the row handlers send this field,
        ''' not Update's tbName parameter, as the event sender.
        ''' </summary>
        Friend tbName As String
        Friend Dataset As DataSet

        Private _adoCon As Enm_Db
        Private ReadOnly _ORMParameters As OrmParameters
        Private ReadOnly _Cmd_id As New SqlCommand("select @@identity")
        Private ReadOnly _Cmdsy_id As New AsaCommand("select @@identity")
        ''' <summary>
        ''' Set by Update only when a valid caller transaction is given, and cleared in its Finally;
        ''' the RowUpdated handlers read it to choose the identity command's connection and
        ''' transaction.
        ''' </summary>
        Private _OT As OrmTransection
#End Region
        ''' <summary>
        ''' Only the provider kind and the parameter wrapper are set here; Adapter, Dataset and
        ''' tbName stay Nothing until assigned.
        ''' </summary>
        Public Sub New(ByVal mydata As Mydata)
            _adoCon = mydata.AdoCon
            _ORMParameters = New OrmParameters(_adoCon)
        End Sub
#Region "Properties"
        Public ReadOnly Property IAdapter As IDbDataAdapter
            Get
                Return Adapter
            End Get
        End Property
        ''' <summary>
        ''' ถ้าตั้งค่าเป็น Nothing หมายถึง Tran นั้นยุติแล้ว ดูจาก adapter.SelectCommand.Transaction.Connection
        ''' เพราะ บางทีอาจจะไม่เป็น Nothing
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ITransection As IDbTransaction
            Get
                Return Adapter.SelectCommand.Transaction
            End Get
        End Property


        ''' <summary>
        ''' ถ้าตั้งค่า Nothing หมายถึง ประกาศให้ Connection ว่าง ให้ ORM สามารถ เชือมต่อ Connection ที่ตัวเอง เก็บไว้
        ''' ได้ แล้ว อ่านค่าจาก adapter.selectcommand.connection ใหม่
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IConnection As IDbConnection
            Get
                Return Adapter.SelectCommand.Connection
            End Get
        End Property

        Public ReadOnly Property ICommand As IDbCommand
            Get
                Return Adapter.SelectCommand
            End Get
        End Property

        Public ReadOnly Property IParameters As OrmParameters
            Get
                ' Rebinds the single wrapper to the current select command's parameters on every
                ' read, so it follows a replaced SelectCommand.
                _ORMParameters.Parameters = Adapter.SelectCommand.Parameters
                Return _ORMParameters
            End Get
        End Property
        ''' <summary>
        ''' คืน Transaction ของ  adapter.SelectCommand.Transaction  ถ้า connection เป็น Nothing คืน Nothing ด้วย
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property OrmTransection As OrmTransection
            Get
                Try
                    ' Builds a new wrapper on each read; any exception, for example from a Nothing
                    ' Adapter, gives Nothing instead.
                    Return New OrmTransection(Adapter.SelectCommand.Connection, Adapter.SelectCommand.Transaction)
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
            Set(ByVal value As OrmTransection)
                ' A replacement is accepted only while the select command already has both a
                ' connection and a transaction.
                If Adapter.SelectCommand.Connection Is Nothing OrElse Adapter.SelectCommand.Transaction Is Nothing Then
                    Throw New Exception("conection หรือ Transaction มีค่าเป็น  Nothing")
                End If
                Try
                    Adapter.SelectCommand.Connection = value.Connnection
                    Adapter.SelectCommand.Transaction = value.Transaction

                Catch ex As Exception
                    Throw ex
                End Try

            End Set
        End Property

#End Region
#Region "DML"

        Public Sub Fill(newDs As DataSet, newTbName As String)
            Try
                ' Clearing first drops rows from an earlier load instead of appending to them; a
                ' missing table returns Nothing here, and the resulting exception is swallowed so
                ' Fill can create the table.
                newDs.Tables(newTbName).Clear()
            Catch ex As Exception
            End Try
            Try
                Select Case _adoCon
                    Case Enm_Db.SqlServer
                        CType(Adapter, SqlDataAdapter).Fill(newDs, newTbName)
                    Case Enm_Db.Sybase
                        CType(Adapter, AsaDataAdapter).Fill(newDs, newTbName)
                End Select
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Does not clear anything first, and without a table name the adapter uses its default
        ''' mapping (Table, Table1, and so on).
        ''' </summary>
        Public Sub Fill(newDs As DataSet)
            Try
                Select Case _adoCon
                    Case Enm_Db.SqlServer
                        CType(Adapter, SqlDataAdapter).Fill(newDs)
                    Case Enm_Db.Sybase
                        CType(Adapter, AsaDataAdapter).Fill(newDs)
                End Select
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' ใช้ Fill ตาม Query ที่ใส่ใน SelectCommand.Txt
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Fill()
            Try
                ' Needs Dataset and tbName set beforehand.
                Fill(Me.Dataset, tbName)
            Catch ex As Exception
                Throw ex
            End Try

        End Sub
        Private Sub _RowInsert(ByVal curRow As DataRow, ByVal cmd As IDbCommand)
            Dim _newId As String = ""
            Try
                ' Executes select @@identity on the connection and transaction the caller put on
                ' cmd; a NULL identity comes back as DBNull, whose text is an empty string, while
                ' a failed query is rethrown with the reason added.
                _newId = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                Throw New Exception("ไม่สามารถหา Identity ได้ เนื่องจาก" & vbNewLine & ex.Message)
            End Try
            ' Raised only after the id is read, so listeners receive the identity the database
            ' assigned to this row.
            RaiseEvent m_OnRowUpdated(tbName, New OrmEventArgs(curRow, StatementType.Insert, _newId))
        End Sub
        ''' <summary>
        ''' สำหรับ Sql Server หลัง Update แล้ว เรียกใช้ event ของแต่ละ Table
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub SqlDataAdapter_RowUpdated(sender As Object, e As System.Data.SqlClient.SqlRowUpdatedEventArgs) Handles da.RowUpdated
            ' Runs once for each row during da.Update; updates and deletes only raise the event,
            ' while inserts first query the identity.
            If e.StatementType = StatementType.Insert Then
                ' @@identity is read on the same connection and transaction as the insert, right
                ' after that row, so the value belongs to it. Without a transaction that is the
                ' adapter's own connection.
                _Cmd_id.Connection = CType(If(_OT Is Nothing, IConnection, _OT.Connnection), SqlConnection)
                _Cmd_id.Transaction = CType(If(_OT Is Nothing, Nothing, _OT.Transaction), SqlTransaction)
                _RowInsert(e.Row, _Cmd_id)
            ElseIf e.StatementType = StatementType.Update Then
                RaiseEvent m_OnRowUpdated(tbName, New OrmEventArgs(e.Row, StatementType.Update))

            ElseIf e.StatementType = StatementType.Delete Then
                RaiseEvent m_OnRowUpdated(tbName, New OrmEventArgs(e.Row, StatementType.Delete))
            End If
        End Sub
        ''' <summary>
        ''' สำหรับ Asa Sql Server หลัง Update แล้ว เรียกใช้ event ของแต่ละ Table
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub AsaDataAdapter_RowUpdated(sender As Object, e As iAnywhere.Data.AsaClient.AsaRowUpdatedEventArgs) Handles dasy.RowUpdated
            ' Same flow as the SQL Server handler, using the Asa identity command and provider
            ' types.
            If e.StatementType = StatementType.Insert Then
                _Cmdsy_id.Connection = CType(If(_OT Is Nothing, IConnection, _OT.Connnection), AsaConnection)
                _Cmdsy_id.Transaction = CType(If(_OT Is Nothing, Nothing, _OT.Transaction), AsaTransaction)
                _RowInsert(e.Row, _Cmdsy_id)
            ElseIf e.StatementType = StatementType.Update Then
                RaiseEvent m_OnRowUpdated(tbName, New OrmEventArgs(e.Row, StatementType.Update))

            ElseIf e.StatementType = StatementType.Delete Then
                RaiseEvent m_OnRowUpdated(tbName, New OrmEventArgs(e.Row, StatementType.Delete))
            End If
        End Sub

        ''' <summary>
        ''' True : มีการเปลี่ยนแปลง  False : ไม่มีการเปลี่ยนแปลง 
        ''' </summary>
        ''' <returns> 
        ''' True : มีการเปลี่ยนแปลง  False : ไม่มีการเปลี่ยนแปลง 
        ''' </returns>
        Public Function Update(ormTransection As OrmTransection) As Boolean
            ' Debug.Assert stops only debug builds; otherwise a Nothing transaction goes on, and
            ' Update opens and closes the adapter's own connection.
            If ormTransection Is Nothing Then
                Debug.Assert(False, "Transection ห้ามเป็น Nothing")
            End If
            Return Update(Me.Dataset, tbName, ormTransection)
        End Function
        ''' <summary>
        ''' True : มีการเปลี่ยนแปลง  False : ไม่มีการเปลี่ยนแปลง 
        ''' </summary>
        ''' <returns> 
        ''' True : มีการเปลี่ยนแปลง  False : ไม่มีการเปลี่ยนแปลง 
        ''' </returns>
        ''' <remarks></remarks>
        Public Function Update(ds As DataSet, tbName As String, Transaction As OrmTransection, Optional UpdateSql As String = "") As Boolean

            ' Only the parameter is lowercased; the tbName field used as the event sender stays as
            ' it was.
            tbName = tbName.ToLower

            Dim tbChanges As DataTable

            'เช็คว่า Connection หรือ Transaction Opened ถ้าไม่_Retrun
            Try
                ' GetChanges returns Nothing when no row is added, modified or deleted, so the
                ' method returns False without touching the connection; a missing table throws
                ' here and is rethrown.
                tbChanges = ds.Tables(tbName).GetChanges
                If tbChanges Is Nothing Then
                    Return False
                End If
                ' A given transaction must be begun and its connection open; otherwise debug
                ' builds assert and the method returns True without writing.
                If Not Transaction Is Nothing Then
                    If Transaction.Transaction Is Nothing OrElse
                       Transaction.Connnection.State <> ConnectionState.Open Then
                        Debug.Assert(False, "ต้องทำการ เปิด Connection หรือ BeginTransection ก่อน")
                        Return True
                    End If
                    _OT = Transaction
                Else
                    ' Without a transaction the adapter's own connection is opened here if closed
                    ' and is closed again in Finally.
                    If IConnection.State = ConnectionState.Closed Then IConnection.Open()
                End If
            Catch ex As Exception
                Throw ex
            End Try

            ' ในกรณีมี Connect ใหม่
            Select Case _adoCon
                Case Enm_Db.SqlServer
                    Dim temcon As IDbConnection
                    Dim temtr As IDbTransaction
                    Dim cb As SqlCommandBuilder
                    Try

                        ' An empty UpdateSql reuses Adapter and its select command to build the
                        ' write commands; otherwise a temporary adapter is built from UpdateSql on
                        ' the transaction's connection or, without one, the adapter's connection.
                        If UpdateSql Is Nothing OrElse UpdateSql.Trim.Equals(String.Empty) Then
                            If Transaction Is Nothing OrElse Transaction.Connnection Is Adapter.SelectCommand.Connection Then
                                da = CType(Me.Adapter, SqlDataAdapter)
                            Else
                                ' The caller's transaction runs on another connection, so the
                                ' select command is pointed at it for the write. The original
                                ' connection and transaction are restored in Finally from temcon
                                ' and temtr.
                                temcon = Adapter.SelectCommand.Connection
                                temtr = Adapter.SelectCommand.Transaction
                                Adapter.SelectCommand.Connection = Transaction.Connnection
                                da = CType(Me.Adapter, SqlDataAdapter)
                            End If
                        Else
                            da = New SqlDataAdapter(UpdateSql, CType(If(Transaction Is Nothing, IConnection, Transaction.Connnection), SqlConnection))

                        End If
                        ' The builder derives INSERT, UPDATE and DELETE from the select command's
                        ' schema, so that select must return one table with its key columns.
                        cb = New SqlCommandBuilder(da)
                        If Not Transaction Is Nothing Then
                            ' The builder takes the connection and transaction for its generated
                            ' commands from the select command, so setting the transaction here
                            ' enlists every write.
                            da.SelectCommand.Transaction = CType(Transaction.Transaction, SqlTransaction)
                        End If

                        ' Deletes go first, then modifications, then inserts, so a key removed and
                        ' added again doesn't collide; with 1 deleted, 2 modified and 3 added rows
                        ' the handler fires 1, then 2, then 3 times. The rows belong to the
                        ' GetChanges copy, so e.Row is a copy row and ds keeps its own row states.
                        With tbChanges
                            da.Update(.Select("", "", DataViewRowState.Deleted))
                            da.Update(.Select("", "", DataViewRowState.ModifiedCurrent))
                            da.Update(.Select("", "", DataViewRowState.Added))
                        End With

                        ' A successful write returns False even though rows changed; True comes
                        ' only from the failed-precondition path above.
                        Return False

                    Catch ex As SqlException
                        Throw (ex)

                    Catch ex As Exception
                        Throw (ex)

                    Finally
                        ' Runs on success and on error: it closes a connection Update opened
                        ' itself, restores a swapped connection and transaction, disposes the
                        ' builder, and clears da and _OT so no handler fires after the call.
                        If Transaction Is Nothing Then
                            IConnection.Close()
                        End If
                        If Not temcon Is Nothing Then
                            Adapter.SelectCommand.Connection = temcon
                            Adapter.SelectCommand.Transaction = temtr
                        End If
                        If Not cb Is Nothing Then cb.Dispose()
                        da = Nothing
                        _OT = Nothing
                    End Try
                ' Same sequence as the SQL Server branch, with the Asa adapter, builder and
                ' exception types.
                Case Enm_Db.Sybase
                    Dim temcon As IDbConnection
                    Dim temtr As IDbTransaction
                    Dim cbsy As AsaCommandBuilder
                    Try

                        If UpdateSql Is Nothing OrElse UpdateSql.Trim.Equals(String.Empty) Then
                            If Transaction Is Nothing OrElse Transaction.Connnection Is Adapter.SelectCommand.Connection Then
                                dasy = CType(Me.Adapter, AsaDataAdapter)
                            Else
                                temcon = Adapter.SelectCommand.Connection
                                temtr = Adapter.SelectCommand.Transaction
                                Adapter.SelectCommand.Connection = Transaction.Connnection
                                dasy = CType(Me.Adapter, AsaDataAdapter)
                            End If
                        Else
                            dasy = New AsaDataAdapter(UpdateSql, CType(If(Transaction Is Nothing, IConnection, Transaction.Connnection), AsaConnection))
                        End If
                        cbsy = New AsaCommandBuilder(dasy)
                        If Not Transaction Is Nothing Then
                            dasy.SelectCommand.Transaction = CType(Transaction.Transaction, AsaTransaction)
                        End If

                        With tbChanges
                            dasy.Update(.Select("", "", DataViewRowState.Deleted))
                            dasy.Update(.Select("", "", DataViewRowState.ModifiedCurrent))
                            dasy.Update(.Select("", "", DataViewRowState.Added))
                        End With

                        Return False

                    Catch ex As AsaException
                        Throw (ex)

                    Catch ex As Exception
                        Throw (ex)

                    Finally
                        If Transaction Is Nothing Then
                            IConnection.Close()
                        End If
                        If Not temcon Is Nothing Then
                            Adapter.SelectCommand.Connection = temcon
                            Adapter.SelectCommand.Transaction = temtr
                        End If
                        ' Disposing the builder and clearing dasy and _OT mirror the SQL Server
                        ' branch, detaching the Asa RowUpdated handler.
                        If Not cbsy Is Nothing Then cbsy.Dispose()
                        dasy = Nothing
                        _OT = Nothing
                    End Try
            End Select
        End Function

#End Region
    End Class
End Namespace
