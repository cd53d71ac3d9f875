' Holds a connection together with a transaction begun on it, refusing to be built without both.
' Close disposes the transaction and clears the two references.
Imports System.Data


Namespace Mydata
    Public Class OrmTransection

        Private tr As System.Data.IDbTransaction
        Private cn As System.Data.IDbConnection
        Public Sub New(ByVal c As IDbConnection, ByVal t As IDbTransaction)
            If c Is Nothing OrElse t Is Nothing Then
                Dim msg As String = "ข้อมูลสำหรับ สร้าง Transcetion ห้ามเป็น nothing"
                Debug.Assert(False, msg)
                Throw New Exception(msg)
            End If
            tr = t
            cn = c
        End Sub

        Public ReadOnly Property Connnection() As IDbConnection
            Get
                Return cn

            End Get
        End Property

        Public ReadOnly Property Transaction() As IDbTransaction
            Get
                Return tr

            End Get
        End Property
        ''' <summary>
        ''' Disposes only the transaction, ignoring any error it raises. The connection is left
        ''' open; afterwards both properties return Nothing.
        ''' </summary>
        Public Sub Close()
            Try
                tr.Dispose()
            Catch ex As Exception

            End Try

            tr = Nothing
            cn = Nothing
        End Sub

    End Class
End Namespace
