Option Compare Text
Imports System.Windows.Forms
Imports System.Data

Namespace Common
Public Module Forms

#Region "Tối giản  ToolsBar"
  ''' <summary>
  ''' Items are addressed by index 0 to 13, so the toolbar must hold at least 14 items in this
  ''' order. Any failure, such as a missing item, is only shown in a message box.
  ''' </summary>
  Private Sub SetToolsBar(ByVal tlb As Object, ByVal A1 As Boolean, ByVal A2 As Boolean, _
            ByVal A3 As Boolean, ByVal A4 As Boolean, ByVal A5 As Boolean, ByVal A6 As Boolean, _
            ByVal A7 As Boolean, ByVal A8 As Boolean, ByVal A9 As Boolean, ByVal A10 As Boolean, _
            ByVal A11 As Boolean, ByVal A12 As Boolean, ByVal A13 As Boolean, ByVal A14 As Boolean)

    Try
      tlb.Items(0).Enabled = A1 'Phan trang
      tlb.Items(1).Enabled = A2 'Search
      tlb.Items(2).Enabled = A3 'S in
      tlb.Items(3).Enabled = A4 ' line space
      tlb.Items(4).Enabled = A5 ' Add
      tlb.Items(5).Enabled = A6 ' Edit
      tlb.Items(6).Enabled = A7 ' Delete
      tlb.Items(7).Enabled = A8 ' Cau Hinh he thong
      tlb.Items(8).Enabled = A9 ' cau hinh database
      tlb.Items(9).Enabled = A10
      tlb.Items(10).Enabled = A11 ' Backup
      tlb.Items(11).Enabled = A12 ' Restore
      tlb.Items(12).Enabled = A13 ' Setup Reporting Server
      tlb.Items(13).Enabled = A14 ' Exit

    Catch ex As Exception
      MessageBox.Show(ex.Message)
    End Try
  End Sub
  ''' <summary>
  ''' Each mode sets all 14 items at once. A mode not listed here leaves the toolbar as it is.
  ''' </summary>
  Public Sub ToolsBarADE(ByVal tlb As Object, ByVal stCase As mDBType)
    Select Case stCase
      Case mDBType.Add
        ' While adding, only items 3 and 4 stay enabled.
        SetToolsBar(tlb, False, False, False, True, True, False, False, False, False, False, _
                False, False, False, False)
      Case mDBType.Edit
        SetToolsBar(tlb, False, False, False, True, True, True, True, True, True, True, _
                False, False, False, False)
      Case mDBType.NORMAL
        'He thong
        SetToolsBar(tlb, True, True, True, False, False, True, True, True, True, _
                True, True, True, True, True)
      Case mDBType.EditOnly
        SetToolsBar(tlb, False, True, False, False, False, True, True, True, True, _
                True, True, True, True, True)
      Case mDBType.EditDelete
        SetToolsBar(tlb, False, True, True, False, False, True, True, True, True, _
                True, True, True, True, True)

      Case mDBType.NODATA
        SetToolsBar(tlb, True, False, False, False, False, False, False, False, False, _
                False, False, False, False, True)
      Case mDBType.NoDataNoADE
        SetToolsBar(tlb, False, False, False, False, False, False, False, False, False, _
                False, False, False, False, True)
    End Select
  End Sub
#End Region
  ''' <summary>
  ''' Parse handler for a binding. The null provider means the current culture, so under en-US
  ''' "$1,234.50" becomes 1234.5. Text that is not a number throws.
  ''' </summary>
  Public Sub CurrencyStringToDecimal(ByVal sender As Object, ByVal e As System.Windows.Forms.ConvertEventArgs)
    'Kiểm tra xem đây có phải sự kiện chuyển đổi chuỗi tiền tệ thành số hay không?
    If e.DesiredType IsNot GetType(Decimal) Then Exit Sub

    e.Value = Decimal.Parse(e.Value.ToString(), Globalization.NumberStyles.Currency, Nothing)
  End Sub
  Public Sub DecimalToCurrencyString(ByVal sender As Object, ByVal e As System.Windows.Forms.ConvertEventArgs)
    'Tule set data type in designer = decimal cho control can binding
    'thi tu dong convert gia tri giua chuoi va so, ex: 1.000.000 (chuoi) thanh 1000000 (so)
    If e.DesiredType IsNot GetType(String) Then Exit Sub
    ' Always shows two decimals with group separators, e.g. 1234567.5 shows as "1,234,567.50"
    ' under en-US.
    e.Value = CDec(e.Value).ToString("##,##0.00")
  End Sub

  Public Sub TextBox_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)

    ' Luu y
    ' Khi sử dụng máy tính để nhập nếu ứng dụng sử dụng "." làm dấu phân cách thì do bộ gõ nhận bàn
    ' phím của máy tính sử dụng "," làm dấu phân cách nên chương trình sẽ mặc nhiên chuyển "," thành "."
    Dim mAsc As Integer = Asc(e.KeyChar)
    Dim tb As TextBox = CType(sender, TextBox)
    ' A new NumberFormatInfo holds culture-independent settings, so the group separator here is
    ' always "," whatever the machine culture.
    Dim nfi As Globalization.NumberFormatInfo = New System.Globalization.NumberFormatInfo()

    Dim iKyTuPhanCachSo As Integer = Asc(nfi.NumberGroupSeparator)

    ' Digits, Backspace (8) and Enter (13) pass unchanged.
    If mAsc >= 48 AndAlso mAsc <= 57 _
    OrElse mAsc = 8 _
    OrElse mAsc = 13 Then

    ElseIf mAsc = 45 Then
      ' do not allow minus sign unless at 1st position
      If tb.Text.IndexOf("-") >= 0 Then mAsc = 0
      If tb.SelectionStart <> 0 Then mAsc = 0

    ElseIf mAsc = iKyTuPhanCachSo Then
      'Kiểm tra ký tựu phân cách số thập phân ,000.000.000,00
      If tb.Text.IndexOf(",") >= 0 Then mAsc = 0  'Nếu trong ô chứa giá trị đã có "," thì không được nhập
    Else
      ' Every other key, including ".", is swallowed.
      mAsc = 0
    End If

    ' Handled = True stops the character from reaching the text box.
    If mAsc = 0 Then
      e.Handled = True
    Else
      e.Handled = False
    End If

  End Sub

  Public Function DS_GetColumn(ByVal M As Form, ByVal Ds As Data.DataSet, ByVal xColum As String, Optional ByVal tbName As String = "table1") As Object
    Dim LuId As Integer
    ' The current binding position is used as an index into Rows. With an empty table it is -1 and
    ' the lookup throws.
    LuId = M.BindingContext(Ds, tbName).Position
    Return Ds.Tables(tbName).Rows(LuId).Item(xColum)
  End Function
  Public Sub DS_MoveNext(ByVal M As Form, ByVal Ds As DataSet, Optional ByVal tbName As String = "table1")
    ' The binding manager clamps Position to the row range, so stepping past either end stays on
    ' the first or last record.
    M.BindingContext(Ds, tbName).Position += 1
  End Sub
  Public Sub DS_MovePervious(ByVal M As Form, ByVal Ds As DataSet, Optional ByVal tbName As String = "table1")
    M.BindingContext(Ds, tbName).Position -= 1
  End Sub
  Public Sub DS_MoveFirst(ByVal M As Form, ByVal Ds As DataSet, Optional ByVal tbName As String = "table1")
    M.BindingContext(Ds, tbName).Position = 0
  End Sub
  Public Sub DS_MoveLast(ByVal M As Form, ByVal Ds As DataSet, Optional ByVal tbName As String = "table1")
    M.BindingContext(Ds, tbName).Position = Ds.Tables(tbName).Rows.Count - 1
  End Sub
  Public Sub FindNavigation(ByVal M As Form, ByVal sFind As String, ByVal colName As String, _
              ByVal tblTable As String, ByVal ds_Navigation As DataSet)

    Dim dvFind As New DataView(ds_Navigation.Tables(tblTable))
    Try
      ' Find needs the view sorted on the searched column. It returns -1 when nothing matches, and
      ' the position is then left alone.
      dvFind.Sort = colName
      Dim xRowIndex As Integer = dvFind.Find(sFind)
      If xRowIndex >= 0 Then
        ' P_ID must be 1-based and follow row order, so a match with P_ID 5 moves to position 4.
        ' Errors here are ignored.
        M.BindingContext(ds_Navigation, tblTable).Position = dvFind(xRowIndex)("P_ID") - 1
      End If
    Catch ex As Exception

    Finally
      dvFind.Dispose()
      dvFind = Nothing
    End Try

  End Sub

End Module
End Namespace
