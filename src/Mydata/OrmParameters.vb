' Converts between the provider-neutral DbType and the SQL Server or Sybase ASA parameter type
' enums, and rewrites ? placeholders into numbered @p names. It also wraps a provider parameter
' collection. OrmParameters gets its backing collection through the Friend Parameters setter and
' builds typed provider parameters in Add with GetDataType. It hands out one shared OrmParameter,
' repointed at whichever parameter was last looked up. OrmParameter forwards its properties to
' that provider parameter and uses GetORMType and GetDataType to read or set its type as a DbType.
' The Enm_Db value fixed at construction picks the provider branch in every switch.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Tiger.Common

Namespace Mydata

    Module MydataModule
        Public Function sqlStrFormat(ByVal sqlstr As String) As String


            ' repare ของ parameter query
            Dim sb As New System.Text.StringBuilder("")
            Dim p As Integer
            Dim m As Match
            ' Only lowercase "@p" followed by digits counts as an existing name; the start number
            ' comes from these matches alone.
            Dim matchs As MatchCollection = Regex.Matches(sqlstr, "(@p[0-9]+)")
            Dim pnum As Integer
            If matchs.Count > 0 Then
                ' Substring(2) strips "@p" from the last match by position, not the highest
                ' number: in "a=@p5 and b=@p2 and c=?" the start is 3, so c becomes @p3.
                pnum = CType(matchs(matchs.Count - 1).Value.Substring(2), Integer) + 1
            Else
                pnum = 1
            End If
            ' p marks the end of the previous ?, so the text between placeholders is copied
            ' verbatim. For "x=? and y=?" with no @p names this yields "x=@p1 and y=@p2".
            For Each m In System.Text.RegularExpressions.Regex.Matches(sqlstr, "[?]")
                sb.Append(sqlstr.Substring(p, m.Index - p) & "@p" & pnum)
                pnum += 1
                p = m.Index + m.Length
            Next
            ' Appends the text after the last ?; with no ? at all, p stays 0 and the input comes
            ' back unchanged.
            Return sb.ToString & sqlstr.Substring(p)

        End Function

        ''' <summary>
        ''' Maps a boxed SqlDbType or AsaDbType, chosen by adocon, to the DbType paired with it in
        ''' GetDataType. objType must be an enum of the provider named by adocon for the CType to
        ''' succeed.
        ''' </summary>
        Public Function GetORMType(ByVal objType As Object, ByVal adocon As Enm_Db) As DbType
            Dim ret As DbType
            Select Case adocon
                Case Enm_Db.SqlServer
                    Select Case CType(objType, System.Data.SqlDbType)
                        Case SqlDbType.DateTime : ret = DbType.DateTime
                        Case SqlDbType.VarChar : ret = DbType.String
                        Case SqlDbType.Decimal : ret = DbType.Decimal
                        Case SqlDbType.Bit : ret = DbType.Boolean
                        Case SqlDbType.Text : ret = DbType.StringFixedLength
                        Case SqlDbType.Image : ret = DbType.Binary
                        Case SqlDbType.TinyInt : ret = DbType.Byte
                        Case SqlDbType.SmallInt : ret = DbType.Int16
                        Case SqlDbType.Int : ret = DbType.Int32
                        Case SqlDbType.BigInt : ret = DbType.Int64
                        Case SqlDbType.Real : ret = DbType.Single
                        Case SqlDbType.Float : ret = DbType.Double
                        ' For an unlisted type the assert fires only in debug builds; ret then
                        ' keeps the DbType default value 0 (DbType.AnsiString). The same result
                        ' comes back when adocon matches neither provider.
                        Case Else
                            Debug.Assert(False, "ไม่พบชนิด " & objType.ToString)
                    End Select
                Case Enm_Db.Sybase
                    Select Case CType(objType, iAnywhere.Data.AsaClient.AsaDbType)
                        Case iAnywhere.Data.AsaClient.AsaDbType.TimeStamp : ret = DbType.DateTime
                        Case iAnywhere.Data.AsaClient.AsaDbType.VarChar : ret = DbType.String
                        Case iAnywhere.Data.AsaClient.AsaDbType.Numeric : ret = DbType.Decimal
                        Case iAnywhere.Data.AsaClient.AsaDbType.Bit : ret = DbType.Boolean
                        Case iAnywhere.Data.AsaClient.AsaDbType.Text : ret = DbType.StringFixedLength
                        Case iAnywhere.Data.AsaClient.AsaDbType.LongBinary : ret = DbType.Binary
                        Case iAnywhere.Data.AsaClient.AsaDbType.TinyInt : ret = DbType.Byte
                        Case iAnywhere.Data.AsaClient.AsaDbType.SmallInt : ret = DbType.Int16
                        Case iAnywhere.Data.AsaClient.AsaDbType.Integer : ret = DbType.Int32
                        Case iAnywhere.Data.AsaClient.AsaDbType.BigInt : ret = DbType.Int64
                        Case iAnywhere.Data.AsaClient.AsaDbType.Real : ret = DbType.Single
                        Case iAnywhere.Data.AsaClient.AsaDbType.Float : ret = DbType.Double
                        Case Else
                            Debug.Assert(False, "ไม่พบชนิด " & objType.ToString)
                    End Select
            End Select
            Return ret
        End Function

        ''' <summary>
        ''' Inverse of GetORMType: each of the twelve pairs is mirrored, so
        ''' GetDataType(GetORMType(x, db), db) returns x for every listed provider type. The result
        ''' is a boxed provider enum, and callers CType it to SqlDbType or AsaDbType.
        ''' </summary>
        Public Function GetDataType(ByVal ftype As DbType, ByVal adocon As Enm_Db) As Object
            Dim ret As Object
            Select Case adocon
                Case Enm_Db.SqlServer
                    Select Case ftype
                        Case DbType.DateTime : ret = SqlDbType.DateTime
                        Case DbType.String : ret = SqlDbType.VarChar
                        Case DbType.Decimal : ret = SqlDbType.Decimal
                        Case DbType.Boolean : ret = SqlDbType.Bit
                        Case DbType.StringFixedLength : ret = SqlDbType.Text
                        Case DbType.Binary : ret = SqlDbType.Image
                        Case DbType.Byte : ret = SqlDbType.TinyInt
                        Case DbType.Int16 : ret = SqlDbType.SmallInt
                        Case DbType.Int32 : ret = SqlDbType.Int
                        Case DbType.Int64 : ret = SqlDbType.BigInt
                        Case DbType.Single : ret = SqlDbType.Real
                        Case DbType.Double : ret = SqlDbType.Float
                        ' An unlisted DbType asserts in debug builds and leaves ret as Nothing,
                        ' which is also the result when adocon matches neither provider.
                        Case Else
                            Debug.Assert(False, "ไม่พบชนิด " & ftype.ToString)
                    End Select

                Case Enm_Db.Sybase
                    Select Case ftype
                        Case DbType.DateTime : ret = iAnywhere.Data.AsaClient.AsaDbType.TimeStamp
                        Case DbType.String : ret = iAnywhere.Data.AsaClient.AsaDbType.VarChar
                        Case DbType.Decimal : ret = iAnywhere.Data.AsaClient.AsaDbType.Numeric
                        Case DbType.Boolean : ret = iAnywhere.Data.AsaClient.AsaDbType.Bit
                        Case DbType.StringFixedLength : ret = iAnywhere.Data.AsaClient.AsaDbType.Text
                        Case DbType.Binary : ret = iAnywhere.Data.AsaClient.AsaDbType.LongBinary
                        Case DbType.Byte : ret = iAnywhere.Data.AsaClient.AsaDbType.TinyInt
                        Case DbType.Int16 : ret = iAnywhere.Data.AsaClient.AsaDbType.SmallInt
                        Case DbType.Int32 : ret = iAnywhere.Data.AsaClient.AsaDbType.Integer
                        Case DbType.Int64 : ret = iAnywhere.Data.AsaClient.AsaDbType.BigInt
                        Case DbType.Single : ret = iAnywhere.Data.AsaClient.AsaDbType.Real
                        Case DbType.Double : ret = iAnywhere.Data.AsaClient.AsaDbType.Float
                        Case Else
                            Debug.Assert(False, "ไม่พบชนิด " & ftype.ToString)
                    End Select
            End Select
            Return ret
        End Function
    End Module

    ''' <summary>
    ''' Parameter collection that forwards to a provider IDataParameterCollection. It adds
    ''' provider-specific typed creation in Add and name normalisation in Add and the Item
    ''' properties.
    ''' </summary>
    Public NotInheritable Class OrmParameters
        Implements System.Data.IDataParameterCollection
        Private _params As System.Data.IDataParameterCollection
        Private _adoConn As Enm_Db
        Private Mydata As Mydata
        Private _param As OrmParameter
        ''' <summary>
        ''' Must be assigned before any member that reads _params is used; the constructor does not
        ''' set it.
        ''' </summary>
        Friend WriteOnly Property Parameters() As IDataParameterCollection
            Set(ByVal value As IDataParameterCollection)
                _params = value
            End Set
        End Property

        ''' <summary>
        ''' Builds the single OrmParameter that every Item lookup reuses.
        ''' </summary>
        Public Sub New(ByVal adoCon As Enm_Db)
            _adoConn = adoCon
            _param = New OrmParameter(adoCon)
        End Sub
        Private Sub ICollection_CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo

        End Sub

        Private ReadOnly Property ICollection_IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
            Get

            End Get
        End Property

        Private ReadOnly Property ICollection_SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
            Get

            End Get
        End Property

        Private Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator

        End Function

        Private ReadOnly Property IList_IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
            Get

            End Get
        End Property

        Private ReadOnly Property IList_IsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
            Get

            End Get
        End Property

        ''' <summary>
        ''' Creates a SqlParameter or AsaParameter according to the connection kind, sets its name,
        ''' its provider type derived from DbType and its value, and appends it to the backing
        ''' collection. When value is omitted, the parameter's Value is Nothing.
        ''' </summary>
        Public Function Add(ByVal paramName As String _
            , ByVal DbType As System.Data.DbType _
            , Optional ByVal value As Object = Nothing) As Object
            ' Names are stored lowercased; the string Item accessors lowercase too, so they find
            ' these parameters whatever case the caller uses.
            paramName = paramName.ToLower
            Select Case _adoConn
                Case Enm_Db.SqlServer
                    Dim p As New System.Data.SqlClient.SqlParameter
                    p.ParameterName = paramName
                    ' GetDataType returns a boxed SqlDbType here, so this CType only unboxes it.
                    p.SqlDbType = CType(GetDataType(DbType, _adoConn), SqlDbType) '  adocon.getDataType(fType)
                    p.Value = value
                    _params.Add(p)

                Case Enm_Db.Sybase
                    Dim p As New iAnywhere.Data.AsaClient.AsaParameter
                    p.ParameterName = paramName
                    p.AsaDbType = CType(GetDataType(DbType, _adoConn), iAnywhere.Data.AsaClient.AsaDbType) '  adocon.getDataType(fType)
                    p.Value = value
                    _params.Add(p)

            End Select

        End Function

        ''' <summary>
        ''' Each get repoints the shared _param at the parameter at index and returns that same
        ''' object. After a = params(0) and then b = params(1), a.Value reads parameter 1, since a
        ''' and b are one instance.
        ''' </summary>
        Default Public Property Item(ByVal index As Integer) As OrmParameter
            Get
                _param.Parameter = CType(_params(index), System.Data.IDbDataParameter)
                Return _param
            End Get
            Set(ByVal Value As OrmParameter)
                ' Stores the wrapped provider parameter, not the OrmParameter, so the backing
                ' collection only ever holds provider objects.
                _params(index) = Value.Parameter
            End Set
        End Property

        Default Public Property Item(ByVal parameterName As String) As OrmParameter
            Get
                ' Lowercasing matches the names written by Add, so "@Id" finds a parameter added
                ' as "@ID".
                parameterName = parameterName.ToLower
                _param.Parameter = CType(_params(parameterName), System.Data.IDbDataParameter)
                Return _param
            End Get
            Set(ByVal Value As OrmParameter)
                parameterName = parameterName.ToLower
                _params(parameterName) = Value.Parameter
            End Set
        End Property
        Public Sub Remove(ByVal value As Object) Implements System.Collections.IList.Remove
            _params.Remove(value)
        End Sub

        Public Sub RemoveAt(ByVal index As Integer) Implements System.Collections.IList.RemoveAt
            _params.RemoveAt(index)
        End Sub

        ''' <summary>
        ''' The name is forwarded as given, unlike in Add and Item, so it is compared without
        ''' lowercasing.
        ''' </summary>
        Public Sub RemoveAt(ByVal parameterName As String) Implements System.Data.IDataParameterCollection.RemoveAt
            _params.RemoveAt(parameterName)
        End Sub

        Public Function Contains(ByVal parameterName As String) As Boolean Implements System.Data.IDataParameterCollection.Contains
            ' Also forwards the name without lowercasing it.
            Return _params.Contains(parameterName)
        End Function

        Public Function Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
            Return _params.Contains(value)
        End Function

        Public Sub Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
            _params.Insert(index, value)
        End Sub

        Public Function Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
            Return _params.Add(value)
        End Function

        Private Property IList_Item(ByVal index As Integer) As Object Implements System.Collections.IList.Item
            Get

            End Get
            Set(ByVal Value As Object)

            End Set
        End Property

        Private Property IDataParameterCollection_Item(ByVal parameterName As String) As Object Implements System.Data.IDataParameterCollection.Item
            Get

            End Get
            Set(ByVal Value As Object)

            End Set
        End Property

        Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
            Get
                Return _params.Count
            End Get
        End Property
        Public Sub Clear() Implements System.Collections.IList.Clear
            _params.Clear()
        End Sub

        Public Function IndexOf(ByVal parameterName As String) As Integer Implements System.Data.IDataParameterCollection.IndexOf
            ' Forwards the name as given, like Contains and RemoveAt by name.
            Return _params.IndexOf(parameterName)
        End Function

        Public Function IndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
            Return _params.IndexOf(value)
        End Function

    End Class

    ''' <summary>
    ''' Wrapper over one provider parameter held in _param. Its members forward to that parameter,
    ''' and DbTypeObject and ORMType cast it to the provider class chosen by _adoConn.
    ''' </summary>
    Public NotInheritable Class OrmParameter
        Inherits MarshalByRefObject
        Implements System.Data.IDbDataParameter

        Private _param As System.Data.IDbDataParameter
        Private _adoConn As Enm_Db
        ''' <summary>
        ''' Reads and writes the provider parameter's own DbType directly, without the GetDataType
        ''' mapping that ORMType uses.
        ''' </summary>
        Private Property DbType() As System.Data.DbType Implements System.Data.IDataParameter.DbType
            Get
                Return _param.DbType
            End Get
            Set(ByVal Value As System.Data.DbType)
                _param.DbType = Value
            End Set
        End Property

        Private Property Direction() As System.Data.ParameterDirection Implements System.Data.IDataParameter.Direction
            Get

            End Get
            Set(ByVal Value As System.Data.ParameterDirection)

            End Set
        End Property

        Private ReadOnly Property IsNullable() As Boolean Implements System.Data.IDataParameter.IsNullable
            Get

            End Get
        End Property

        Private Property Precision() As Byte Implements System.Data.IDbDataParameter.Precision
            Get

            End Get
            Set(ByVal Value As Byte)

            End Set
        End Property

        Private Property Scale() As Byte Implements System.Data.IDbDataParameter.Scale
            Get

            End Get
            Set(ByVal Value As Byte)

            End Set
        End Property

        Private Property Size() As Integer Implements System.Data.IDbDataParameter.Size
            Get

            End Get
            Set(ByVal Value As Integer)

            End Set
        End Property

        ''' <summary>
        ''' Leaves _param unset; OrmParameters assigns it through Parameter before returning this
        ''' object.
        ''' </summary>
        Friend Sub New(ByVal adoCon As Enm_Db)
            _adoConn = adoCon
        End Sub

        ''' <summary>
        ''' Set by OrmParameters.Item on every lookup, and read by its setters, which store this
        ''' provider parameter. Members that read _param fail until this has been assigned.
        ''' </summary>
        Friend Property Parameter() As IDbDataParameter
            Get
                Return _param
            End Get
            Set(ByVal value As IDbDataParameter)
                _param = value
            End Set
        End Property

        Public Property SourceVersion() As System.Data.DataRowVersion Implements System.Data.IDataParameter.SourceVersion
            Get
                Return _param.SourceVersion
            End Get
            Set(ByVal Value As System.Data.DataRowVersion)
                _param.SourceVersion = Value
            End Set
        End Property

        Public Property SourceColumn() As String Implements System.Data.IDataParameter.SourceColumn
            Get
                Return _param.SourceColumn
            End Get
            Set(ByVal Value As String)
                _param.SourceColumn = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the provider enum boxed. The cast throws if _param is not the SqlParameter or
        ''' AsaParameter class matching _adoConn.
        ''' </summary>
        Public ReadOnly Property DbTypeObject() As Object
            Get
                Select Case _adoConn
                    Case Enm_Db.SqlServer
                        Return CType(_param, SqlParameter).SqlDbType
                    Case Enm_Db.Sybase
                        Return CType(_param, iAnywhere.Data.AsaClient.AsaParameter).AsaDbType
                End Select
            End Get

        End Property

        ''' <summary>
        ''' Gets or sets the parameter type as a DbType through GetORMType and GetDataType. Setting
        ''' DbType.Int32 on SQL Server stores SqlDbType.Int, and reading it back gives DbType.Int32
        ''' again.
        ''' </summary>
        Public Property ORMType() As DbType
            Get
                Select Case _adoConn
                    Case Enm_Db.SqlServer : Return GetORMType(CType(_param, SqlParameter).SqlDbType, _adoConn)
                    Case Enm_Db.Sybase : Return GetORMType(CType(_param, iAnywhere.Data.AsaClient.AsaParameter).AsaDbType, _adoConn)
                End Select
            End Get
            Set(ByVal Value As DbType)
                Select Case _adoConn
                    Case Enm_Db.SqlServer
                        ' Assigns the provider-specific type property rather than the generic
                        ' DbType, so the mapping from GetDataType decides the stored type.
                        CType(_param, SqlParameter).SqlDbType = CType(GetDataType(Value, Enm_Db.SqlServer), SqlDbType)
                    Case Enm_Db.Sybase
                        CType(_param, iAnywhere.Data.AsaClient.AsaParameter).AsaDbType = CType(GetDataType(Value, Enm_Db.Sybase), iAnywhere.Data.AsaClient.AsaDbType)
                End Select
            End Set

        End Property

        Public Property ParameterName() As String Implements System.Data.IDataParameter.ParameterName
            Get
                Return _param.ParameterName
            End Get
            Set(ByVal Value As String)
                _param.ParameterName = Value
            End Set
        End Property

        Public Property Value() As Object Implements System.Data.IDataParameter.Value
            Get
                Return _param.Value
            End Get
            Set(ByVal Value As Object)
                _param.Value = Value
            End Set
        End Property

    End Class
End Namespace
