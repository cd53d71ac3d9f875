' Carries one written row, its statement type and, for inserts, the identity text from OrmData to
' m_OnRowUpdated listeners; all three values are fixed at construction and exposed read-only.
Option Strict On
Option Explicit On
Option Infer Off
Imports System.Data
Imports System.Data.SqlClient
' ReSharper disable once CheckNamespace
Namespace Mydata
    Public Class OrmEventArgs
        Inherits EventArgs
        Dim _row As DataRow
        Dim _st As System.Data.StatementType
        Dim _newId As String
        Public ReadOnly Property m_Row As DataRow
            Get
                Return _row
            End Get
        End Property
        Public ReadOnly Property m_NewID As String
            Get
                Return _newId
            End Get
        End Property
        Public ReadOnly Property m_StatementType As System.Data.StatementType
            Get
                Return _st
            End Get
        End Property
        ''' <summary>
        ''' newId defaults to an empty string, which update and delete events keep.
        ''' </summary>
        Public Sub New(row As DataRow, updateType As StatementType, Optional newId As String = "")
            _row = row
            _st = updateType
            _newId = newId
        End Sub
    End Class
End Namespace
