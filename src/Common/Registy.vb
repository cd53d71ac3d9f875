' Stores and reads string settings under a key in HKEY_LOCAL_MACHINE, hiding each value with a
' character shift. SetRegisty creates the key and writes every entry of a SortedList through
' _Encode. GetRegisty opens the same key read-only and returns a new SortedList holding the
' _Decode of the stored text for each key of the source list. Both throw when IsEmpty reports the
' path or the list has no entries, and each closes its RegistryKey in Finally.
Option Explicit On
Option Strict On
Imports Microsoft.Win32
Imports System.Windows.Forms

Namespace Common
    Public Module Registy
        Private Const _er1 As String = "ต้องส่งข้อมูล Registy Path มาด้วยครับ"
        Private Const T_Programmer_Error As String = "T_Programmer_Error"

        ''' <summary>
        ''' Reverses _Encode by reading the shift from the first character's code and moving every
        ''' later character down by it. Chr(3) &amp; "def" gives "abc". An empty value, or any
        ''' conversion error such as a first code above a Byte, yields String.Empty.
        ''' </summary>
        Private Function _Decode(ByVal value As String) As String
            Try
                Dim key As Byte = CByte(Asc(value.Chars(0)))
                Dim r As String = ""
                Dim i As Integer
                For i = 1 To value.Length - 1
                    r &= Chr(Asc(value.Chars(i)) - key)
                Next

                Return r
            Catch ex As Exception
                Return String.Empty
            End Try
        End Function
        Private Function _Encode(ByVal value As String) As String
            Dim r As New Random

            ' Blank or Nothing input is stored as an empty string, which _Decode returns as
            ' String.Empty.
            If (value & String.Empty).Trim.Equals(String.Empty) Then Return String.Empty
            value = value.Trim
            Try
                ' The shift is 0 to 9 and is stored as the leading character, so decoding needs no
                ' shared key; "abc" with key 3 becomes Chr(3) & "def".
                Dim key As Byte = CByte(r.Next(10))
                Dim i As Integer
                Dim ret As String = ""
                ret = Chr(key)
                For i = 0 To value.Length - 1
                    ret &= Chr(Asc(value.Chars(i)) + key)
                Next

                Return ret
            Catch ex As Exception
                Return String.Empty
            End Try
        End Function

        Public Function SetRegisty(ByVal regValue As SortedList, ByVal regPath As String) As Boolean
            'Return True or False
            If IsEmpty(regPath) OrElse regValue.Count <= 0 Then
                Debug.Assert(False, T_Programmer_Error, _er1)
                Throw New Exception(_er1)
            End If
            Dim reg As RegistryKey
            Try
                reg = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(regPath)
                If reg Is Nothing Then Throw New Exception            ' เพื่อให้โยน Error


            Catch ex As Exception
                ' A failure to create or open the key reaches the caller as an exception, not as a
                ' False result.
                Throw ex
            End Try
            Try
                Dim pn As String
                With regValue
                    For Each pn In .Keys
                        Try             ' เพื่อให้จะได้บันทึกได้บางตัว
                            reg.SetValue(pn, _Encode(CStr(.Item(pn))))
                        Catch ex As Exception
                        End Try
                    Next
                End With
                ' True even when the inner Catch skipped some values.
                Return True
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            Finally
                Try
                    reg.Close()
                    reg = Nothing
                Catch ex As Exception
                End Try
            End Try
        End Function


        'Return Clone 
        Public Function GetRegisty(ByVal regSource As SortedList, ByVal regPath As String) As SortedList
            If IsEmpty(regPath) OrElse regSource.Count <= 0 Then
                Debug.Assert(False, T_Programmer_Error, _er1)
                Throw New Exception(_er1)
            End If
            Dim reg As RegistryKey
            Try
                reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(regPath)
                If reg Is Nothing Then Throw New Exception            ' เพื่อให้โยน Error

                Dim sll As New SortedList
                Dim key As String, value As String
                For Each key In regSource.Keys
                    ' Only the keys of regSource matter, not its values; a name missing from the
                    ' registry reads as an empty string and decodes to String.Empty.
                    value = _Decode(CStr(reg.GetValue(key, String.Empty)))
                    sll.Add(key, value)
                Next
                Return CType(sll.Clone, SortedList)
            Catch ex As Exception
                Throw ex
            Finally
                Try
                    reg.Close()
                    reg = Nothing
                Catch ex As Exception
                End Try
            End Try
        End Function
    End Module
End Namespace
