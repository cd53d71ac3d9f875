Option Explicit On
Option Strict On
Imports Tiger.Common
Namespace My
    ''' <summary>
    ''' Holds the signed-in user, company and language, with no checks on the values. It sits in the
    ''' My namespace, so the type is My.Login. The password is kept exactly as given.
    ''' </summary>
    Public Class Login
        ''' <summary>
        ''' Backs Language and is read directly by ToString; until Language is set it holds the
        ''' enum's zero value, which ToString prints by name if such a member exists, or else as a
        ''' number.
        ''' </summary>
        Dim _Language As Enm_Language
        ''' <summary>
        ''' Backs CompanyID and is read directly by ToString, so the number shown there always
        ''' matches the property.
        ''' </summary>
        Dim _CompanyID As Integer
        ''' <summary>
        ''' Neither this nor _CompanyNameE takes part in ToString, and both stay Nothing until their
        ''' properties are set.
        ''' </summary>
        Dim _CompanyNameT As String
        Dim _CompanyNameE As String
        ''' <summary>
        ''' Stays Nothing until Password is set, and is never placed in any text this class builds.
        ''' </summary>
        Dim _Password As String
        Dim _UserName As String
        ''' <summary>
        ''' Reads and writes the field directly, so a value read back is the same string reference
        ''' that was last assigned.
        ''' </summary>
        Public Property Password() As String
            Get
                Try
                    Return _Password
                Catch ex As Exception
                    Throw ex
                End Try
            End Get
            Set(ByVal Value As String)
                Try
                    _Password = Value
                Catch ex As Exception
                    Throw ex
                End Try
            End Set
        End Property
        ''' <summary>
        ''' UserName is plain storage: setting it does not touch the company or language fields.
        ''' </summary>
        Public Property UserName() As String
            Get
                Try
                    Return _UserName
                Catch ex As Exception
                    Throw ex
                End Try
            End Get
            Set(ByVal Value As String)
                Try
                    _UserName = Value
                Catch ex As Exception
                    Throw ex
                End Try
            End Set
        End Property

        ''' <summary>
        ''' CompanyNameE and CompanyNameT are kept apart, so setting one leaves the other as it was.
        ''' </summary>
        Public Property CompanyNameE() As String
            Get
                Try
                    Return _CompanyNameE
                Catch ex As Exception
                    Throw ex
                End Try
            End Get
            Set(ByVal Value As String)
                Try
                    _CompanyNameE = Value
                Catch ex As Exception
                    Throw ex
                End Try
            End Set
        End Property
        Public Property CompanyNameT() As String
            Get
                Try
                    Return _CompanyNameT
                Catch ex As Exception
                    Throw ex
                End Try
            End Get
            Set(ByVal Value As String)
                Try
                    _CompanyNameT = Value
                Catch ex As Exception
                    Throw ex
                End Try
            End Set
        End Property
        ''' <summary>
        ''' An enum variable can hold any value of its underlying type, so this setter also accepts
        ''' a value that has no named member, and ToString then shows that value as a number.
        ''' </summary>
        Public Property Language() As Enm_Language
            Get
                Try
                    Return _Language
                Catch ex As Exception
                    Throw ex
                End Try
            End Get
            Set(ByVal Value As Enm_Language)
                Try
                    _Language = Value
                Catch ex As Exception
                    Throw ex
                End Try
            End Set
        End Property
        ''' <summary>
        ''' Stays 0 until set.
        ''' </summary>
        Public Property CompanyID() As Integer
            Get
                Try
                    Return _CompanyID
                Catch ex As Exception
                    Throw ex
                End Try
            End Get
            Set(ByVal Value As Integer)
                Try
                    _CompanyID = Value
                Catch ex As Exception
                    Throw ex
                End Try
            End Set
        End Property
        ''' <summary>
        ''' Example: company 5 gives "บริษัท : 5 ภาษา : " followed by the enum member name. The user
        ''' name and password never appear in this text.
        ''' </summary>
        Public Overrides Function ToString() As String
            ' The & operator turns _CompanyID into text itself, so Option Strict On needs no
            ' explicit conversion here; an unset company gives "บริษัท : 0" at the start.
            Return "บริษัท : " & _CompanyID & " ภาษา : " & _Language.ToString
        End Function
    End Class
End Namespace
