' Shared helpers: rounding through a format string, character-code conversion through the
' Encoding.Default code page, quoted SQL date text, a DataSet change check, condition tests that
' tolerate empty input, emptiness/number/date tests, and a check for a second running copy of the
' program. IsValue picks a type with IsDate, IsNumeric and IsEmpty, then hands off to Condition,
' and IsEmpty builds on IsDBNull. Asc(Char) delegates to Asc(String), and Chr reverses Asc's
' codes, negative double-byte values included. The module fields en and CIen are shared by every
' caller. Option Compare Text makes every string comparison here case-insensitive.
Option Compare Text
Imports System.Text

Namespace Common
Public Module MyVb
    ''' <summary>
    ''' ตัดหลัง decimal
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="digits">ไม่เกิน 4</param>
    ''' <returns></returns>
    ''' <remarks>ไม่ต้องใส่ค่ามา จะแปลงเลข 0 ตัวหลัง</remarks>
    Public Function Round(ByVal value As Double, Optional ByVal digits As Byte = 0) As Decimal
        If (value & "").Trim.Equals("") Then Return 0
        Try
            If digits > 4 Then
                digits = 4
                Throw New Exception("_decimal ต้องไม่เกิน 4")
            End If
            ' The digit count sets the format: 0 gives "#,##0" and 2 gives "#,##0.00". Formatting
            ' does the rounding, and the grouped text is then parsed back. With a comma group
            ' separator, 1234.567 at 2 digits becomes "1,234.57" and then 1234.57.
            Dim sdot As String = (".").PadRight(digits + 1, "0"c)
            If sdot.Equals(".") Then sdot = "#,##0" Else sdot = "#,##0" + sdot
            Return Convert.ToDecimal(value.ToString(sdot))
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#Region " Asc, Chr "
    ' อักษร 1 ตัวหาค่า
    Private en As System.Text.ASCIIEncoding
    ''' <summary>
    ''' The string overload is tried first. Only when it throws does ASCII encoding take over, and
    ''' that path accepts a character only if it encodes to exactly one byte.
    ''' </summary>
    Public Function Asc(ByVal c As Char) As Integer

        Try
            Return Asc(Convert.ToString(c))
        Catch ex As Exception

        End Try

        Dim ac() As Byte
        Try
            en = New System.Text.ASCIIEncoding
            ac = en.GetBytes(c)
            If ac.Length = 1 Then
                Return ac(0)
            Else
                Throw New Exception("Convert ไม่ได้")
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ac = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Only the first character of c is read, and its code comes from the Encoding.Default code
    ''' page, not from Unicode.
    ''' </summary>
    Public Function Asc(ByVal c As String) As Integer
        Try
            Dim byteString(0) As Byte
            ' Select alphabet for encoding.
            Dim enc As Encoding = Encoding.Default

            Dim charSet(0) As Char
            charSet(0) = CType(c, Char)


            '   Get single-byte array.
            If (enc.GetMaxByteCount(1) = 1) Then
                enc.GetBytes(charSet, 0, 1, byteString, 0)
                Return byteString(0)
            End If

            '   Get double-byte array.
            byteString = New [Byte]() {0, 0}
            ' count tells whether the character needed one byte or a lead and trail byte pair.
            Dim count As Integer = enc.GetBytes(charSet, 0, 1, byteString, 0)

            If (count = 1) Then
                Return byteString(0)
            Else
                ' The lead byte must become the high byte. Bytes 0x88, 0x9F are swapped to 0x9F,
                ' 0x88, and ToInt16 reads them as 0x889F, which is -30561 because Int16 is signed.
                If (BitConverter.IsLittleEndian) Then
                    Dim temp As Byte = byteString(0)
                    byteString(0) = byteString(1)
                    byteString(1) = temp
                End If
                Return BitConverter.ToInt16(byteString, 0)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ' รหัสสามารถหาค่าตัวอักษรได้
    ''' <summary>
    ''' แปลงค่าไบต์เป็นอักษร
    ''' </summary>
    ''' <param name="CharCode">รับได้เฉพาะ -32768 ถึง 65535 เท่านั้น</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Chr(ByVal CharCode As Int32) As Char
        Dim s As String = "Convert ไม่ได้"
        ' The accepted range covers both the negative double-byte codes Asc returns and the
        ' unsigned 0 to 65535 form.
        If CharCode < -32768 OrElse CharCode > 65535 Then
            Throw (New Exception(s))
        End If

        'CharCode must be between -32768 and 65535.
        If CharCode >= 0 AndAlso CharCode <= 127 Then
            Return Convert.ToChar(CharCode)
        Else
            Try
                ' Get encoding and do preliminary check.
                Dim enc As Encoding = Encoding.Default
                ' A single-byte code page has no two-byte codes, so only 0 to 255 can be decoded
                ' there.
                If (enc.GetMaxByteCount(1) = 1) Then
                    If (CharCode < &H0 OrElse CharCode > &HFF) Then
                        Throw (New Exception(s))
                    End If
                End If

                Dim arrA() As Char = New [Char](1) {}
                Dim byteA() As Byte = New [Byte](1) {}
                Dim dec As Decoder = enc.GetDecoder()
                If (CharCode >= &H0 AndAlso CharCode <= &HFF) Then
                    byteA(0) = CType((CharCode And &HFF), Byte)
                    dec.GetChars(byteA, 0, 1, arrA, 0)
                Else
                    ' The high byte becomes the lead byte. For -30561 (0xFFFF889F as Int32), And
                    ' &HFF00 gives 0x8800, and dividing by 256 gives 0x88. The trail byte is 0x9F,
                    ' which undoes Asc's example.
                    byteA(0) = CType(((CharCode And &HFF00) / &H100), Byte)
                    byteA(1) = CType((CharCode And &HFF), Byte)
                    dec.GetChars(byteA, 0, 2, arrA, 0)
                End If
                ' Only the first decoded character is returned.
                Return arrA(0)
            Catch ex As Exception
                Throw ex
            End Try
        End If
    End Function
#End Region
    ''' <summary>
    ''' Created on the first ConvertDate call and reused for every later one.
    ''' </summary>
    Private CIen As Globalization.CultureInfo
    ''' <summary>
    ''' ใส่ single quote เพื่อเตรียม save
    ''' เป็น '1999-11-15'
    ''' </summary>
    ''' <param name="d1"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConvertDate(ByVal d1 As Date) As String
        Try
            If CIen Is Nothing Then
                CIen = New Globalization.CultureInfo("en-US")
            End If
            ' en-US formatting writes the Gregorian year whatever the current culture's calendar
            ' is. The quotes let the result drop straight into SQL text.
            Return "'" + d1.ToString("yyyy-MM-dd", CIen) + "'"
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Function
    ''' <summary>
    ''' ds is late-bound and only needs a Tables collection indexable by name.
    ''' </summary>
    Public Function IsChanges(ByVal ds As Object, ByVal tblname As String) As Boolean
        Dim dt As DataTable
        Try
            ' A missing table, a Nothing ds or an object without Tables all end here as False.
            dt = ds.Tables(tblname).GetChanges
        Catch ex As Exception
            Return False
        End Try

        Try
            ' ถ้าเป็น Nothing แสดงว่าไม่เปลี่ยน
            If Not dt Is Nothing Then
                Return True
            End If
            Return False
        Catch ex As Exception
            dt = Nothing
        End Try

    End Function
    ''' <summary>
    ''' ตรวจสอบค่าให้มีเงื่อนไข
    ''' </summary>
    ''' <param name="Obj"></param>
    ''' <param name="_con"></param>
    ''' <param name="_value1"></param>
    ''' <param name="_value2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsValue(ByVal Obj As Object, _
        ByVal _con As Enm_Condition, _
        ByVal _value1 As Object, Optional ByVal _value2 As Object = Nothing) As Boolean
        ' _value1 is required because its kind decides how Obj is converted.
        If _value1 Is Nothing Then
            Dim s As String = "ไม่ได้ส่งข้อมูลของ _value1 มา"
            Debug.Assert(False, s)
            Throw New Exception(s)
        End If
        Try
            Dim s As String
            ' An empty Obj stands in as the lowest value of that kind. For example, empty Obj
            ' tested greater than 5 becomes Double.MinValue > 5, which is False.
            If IsEmpty(Obj) Then
                ' Order matters. Dates are tested first, and Boolean comes before numeric because
                ' Convert.ToDecimal(True) succeeds, so IsNumeric would claim it.
                If IsDate(_value1) Then
                    Return Condition(Date.MinValue, _con, _value1, _value2)
                ElseIf TypeOf _value1 Is Boolean Then
                    Return Condition(False, _con, _value1, _value2)
                ElseIf IsNumeric(_value1) Then
                    Return Condition(Double.MinValue, _con, _value1, _value2)
                ElseIf TypeOf _value1 Is String Then
                    Return Condition(String.Empty, _con, _value1, _value2)
                Else
                    s = "ตรวจสอบไม่ได้"
                    Debug.Assert(False, s)
                    Throw New Exception(s)
                End If
            Else
                If IsDate(_value1) Then
                    Return Condition(Convert.ToDateTime(Obj), _con, _value1, _value2)
                ElseIf TypeOf _value1 Is Boolean Then
                    Return Condition(Convert.ToBoolean(Obj), _con, _value1, _value2)
                ElseIf IsNumeric(_value1) Then
                    ' Numbers compare as Decimal. A text Obj that will not convert throws, and the
                    ' error is rethrown to the caller.
                    Return Condition(Convert.ToDecimal(Obj), _con, _value1, _value2)
                ElseIf TypeOf _value1 Is String Then
                    Return Condition(Obj.ToString, _con, _value1, _value2)
                Else
                    s = "ตรวจสอบไม่ได้"
                    Debug.Assert(False, s)
                    Throw New Exception(s)
                End If
            End If
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function
    Private Function Condition(ByVal Obj As Object, _
        ByVal _con As Enm_Condition, _
        ByVal _value1 As Object, Optional ByVal _value2 As Object = Nothing) As Boolean
        Try
            ' Comparisons are late-bound on the converted values. A _con not listed here falls out
            ' of the Select, and the function returns False.
            Select Case _con
                Case Enm_Condition._เท่ากับ
                    Return Obj = _value1
                Case Enm_Condition._น้อยกว่า
                    Return Obj < _value1
                Case Enm_Condition._น้อยกว่าเท่ากับ
                    Return Obj <= _value1
                Case Enm_Condition._มากกว่า
                    Return Obj > _value1
                Case Enm_Condition._มากกว่าเท่ากับ
                    Return Obj >= _value1
                Case Enm_Condition._ระหว่าง
                    If IsEmpty(_value2) Then
                        Dim s As String = "ไม่ได้ส่งข้อมูลของ _value2 มา"
                        Debug.Assert(False, s)
                        Throw New Exception(s)
                    End If
                    ' Between is inclusive at both ends, and only this case needs _value2.
                    Return _value1 <= Obj AndAlso Obj <= _value2
            End Select
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function
    ''' <summary>
    ''' True whenever Convert.ToDecimal accepts the value. "12.5" and True pass, while "" and
    ''' Nothing fail.
    ''' </summary>
    Public Function IsNumeric(ByVal Obj As Object) As Boolean
        If Not IsEmpty(Obj) Then
            Try
                Convert.ToDecimal(Obj)
                Return True
            Catch ex As Exception
            End Try
        End If
        Return False
    End Function
    Public Function IsEmpty(ByVal Obj As Object) As Boolean
        Try
            ' Nothing, DBNull and text that is blank after trimming all count as empty. A value
            ' that cannot be turned into text is also treated as empty.
            If IsDBNull(Obj) OrElse (Obj & String.Empty).Trim.Equals(String.Empty) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Debug.Assert(False, ex.Message)
            Return True
        End Try
    End Function
    Public Function IsDBNull(ByVal Obj As Object) As Boolean
        Try
            ' Nothing counts as DBNull here, so callers need not test for both.
            If Obj Is Nothing OrElse TypeOf Obj Is DBNull Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Besides Date instances, accepts anything Convert.ToDateTime can parse under the current
    ''' culture.
    ''' </summary>
    Public Function IsDate(ByVal Obj As Object) As Boolean
        If Not IsEmpty(Obj) Then
            If TypeOf Obj Is Date Then
                Return True
            End If
            Try
                Convert.ToDateTime(Obj)
                Return True
            Catch ex As Exception
            End Try
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns the current process name when another process with the same name and main module is
    ''' running; otherwise returns Nothing.
    ''' </summary>
    Public Function PriorProcess() As String
        Dim oCurrent As Process = Process.GetCurrentProcess()
        Dim oProcesslist() As Process
        Try
            Try
                ' Any exception, such as being denied a process's MainModule, ends the whole
                ' search with Nothing.
                oProcesslist = Process.GetProcessesByName(oCurrent.ProcessName)
                ' Loop through the running processes in with the same name
                For Each oProcess As Process In oProcesslist
                    ' Ignore the current process
                    If oProcess.Id <> oCurrent.Id Then
                        ' Make sure that the process is running from the exe file.
                        If oProcess.MainModule.ModuleName = oCurrent.MainModule.ModuleName Then

                            ' Return the process name.
                            Return oCurrent.ProcessName
                        End If
                    End If
                Next
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        Finally
            oCurrent = Nothing
            oProcesslist = Nothing
        End Try
    End Function
End Module
End Namespace
