''' <summary>
''' Common and My as a caller's Windows Forms program runs them.
''' </summary>
Public Class CommonTests
    ''' <summary>
    ''' Only the first fourteen items are read, so a strip with fewer makes ts.Items(i) throw; the
    ''' result is the enabled indexes in ascending order.
    ''' </summary>
    Private Shared Function EnabledItems(ByVal ts As ToolStrip) As Integer()
        Return Enumerable.Range(0, 14).Where(Function(i) ts.Items(i).Enabled).ToArray()
    End Function

    <Fact>
    Public Sub ToolsBarADE_sets_the_items_of_each_mode()
        Dim ts As New ToolStrip
        For i As Integer = 0 To 13
            ts.Items.Add(New ToolStripButton("b" & i))
        Next
        ' Every assertion gives the whole set of enabled indexes after that call on the same
        ' strip: Add and AbNORMAL both leave only 3 and 4, NODATA leaves 0 and 13, and NoDataNoADE
        ' leaves only 13.
        Forms.ToolsBarADE(ts, mDBType.Add)
        Assert.Equal({3, 4}, EnabledItems(ts))
        Forms.ToolsBarADE(ts, mDBType.AbNORMAL)
        Assert.Equal({3, 4}, EnabledItems(ts))
        Forms.ToolsBarADE(ts, mDBType.NODATA)
        Assert.Equal({0, 13}, EnabledItems(ts))
        Forms.ToolsBarADE(ts, mDBType.NORMAL)
        Assert.Equal({0, 1, 2, 5, 6, 7, 8, 9, 10, 11, 12, 13}, EnabledItems(ts))
        Forms.ToolsBarADE(ts, mDBType.Edit)
        Assert.Equal({3, 4, 5, 6, 7, 8, 9}, EnabledItems(ts))
        Forms.ToolsBarADE(ts, mDBType.EditOnly)
        Assert.Equal({1, 5, 6, 7, 8, 9, 10, 11, 12, 13}, EnabledItems(ts))
        Forms.ToolsBarADE(ts, mDBType.EditDelete)
        Assert.Equal({1, 2, 5, 6, 7, 8, 9, 10, 11, 12, 13}, EnabledItems(ts))
        Forms.ToolsBarADE(ts, mDBType.NoDataNoADE)
        Assert.Equal({13}, EnabledItems(ts))
    End Sub

    <Fact>
    Public Sub Currency_binding_parses_and_formats()
        ' The culture is saved and put back in Finally because "1,234,567.50" and the parse of
        ' "$1,234.50" depend on en-US group separators and currency sign; leaving it changed would
        ' carry into later tests on this thread.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Try
            Dim src As New DataTable
            src.Columns.Add("amount", GetType(Decimal))
            src.Rows.Add(1234567.5D)
            Dim tb As New TextBox
            Dim f As New Form
            f.Controls.Add(tb)
            f.Show()
            Dim b As New Binding("Text", src, "amount")
            ' Format shows 1234567.5 with group separators and two decimals, and Parse turns
            ' "$1,234.50", sign and comma included, back into 1234.5.
            AddHandler b.Parse, AddressOf Forms.CurrencyStringToDecimal
            AddHandler b.Format, AddressOf Forms.DecimalToCurrencyString
            tb.DataBindings.Add(b)
            Assert.Equal("1,234,567.50", tb.Text)
            tb.Text = "$1,234.50"
            ' WriteValue pushes Text through the Parse handler into the row at once, without
            ' waiting for the box to be validated.
            b.WriteValue()
            Assert.Equal(1234.5D, CDec(src.Rows(0)("amount")))
            f.Close()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    ''' <summary>
    ''' TextBox_KeyPress refuses a key by setting Handled, so a key passes when Handled is still
    ''' False afterwards.
    ''' </summary>
    Private Shared Function Passes(ByVal tb As TextBox, ByVal c As Char) As Boolean
        Dim e As New KeyPressEventArgs(c)
        Forms.TextBox_KeyPress(tb, e)
        Return Not e.Handled
    End Function

    <Fact>
    Public Sub Numeric_text_box_lets_only_its_keys_through()
        Dim tb As New TextBox
        ' On an empty box the digits, backspace (8) and enter (13) pass, a minus passes, and a dot
        ' and letters are refused.
        For Each c As Char In "0123456789" & ChrW(8) & ChrW(13)
            Assert.True(Passes(tb, c))
        Next
        Assert.True(Passes(tb, "-"c))
        Assert.False(Passes(tb, "."c))
        Assert.False(Passes(tb, "a"c))
        ' With "12" and the caret at the end, a minus is refused but a comma passes; with "-1,2"
        ' and the caret at 0, a second minus and a second comma are both refused.
        tb.Text = "12"
        tb.SelectionStart = 2
        Assert.False(Passes(tb, "-"c))
        Assert.True(Passes(tb, ","c))
        tb.Text = "-1,2"
        tb.SelectionStart = 0
        Assert.False(Passes(tb, "-"c))
        Assert.False(Passes(tb, ","c))
    End Sub

    <Fact>
    Public Sub Navigation_moves_and_finds()
        Dim ds As New DataSet
        Dim t As DataTable = ds.Tables.Add("emp")
        ' The auto-increment column seeded at 1 fills P_ID with 1, 2 and 3 for ann, bob and cid
        ' when Rows.Add gets Nothing for it.
        t.Columns.Add("P_ID", GetType(Long)).AutoIncrement = True
        t.Columns("P_ID").AutoIncrementSeed = 1
        t.Columns.Add("name")
        For Each n As String In {"ann", "bob", "cid"}
            t.Rows.Add(Nothing, n)
        Next
        Dim f As New Form
        ' Position is read from the form's BindingContext for the pair (ds, "emp"), the same pair
        ' every DS_ call here is given.
        Dim pos As Func(Of Integer) = Function() f.BindingContext(ds, "emp").Position
        ' From 0, one MoveNext lands on bob; MoveLast then MoveNext stays at 2, and MoveFirst then
        ' DS_MovePervious stays at 0, so moves past either end stop at the edge.
        Forms.DS_MoveNext(f, ds, "emp")
        Assert.Equal("bob", Forms.DS_GetColumn(f, ds, "name", "emp"))
        Forms.DS_MoveLast(f, ds, "emp")
        Forms.DS_MoveNext(f, ds, "emp")
        Assert.Equal(2, pos())
        Forms.DS_MoveFirst(f, ds, "emp")
        Forms.DS_MovePervious(f, ds, "emp")
        Assert.Equal(0, pos())
        ' Finding "cid" in column name moves to row 2; "zed", not in the table, leaves the
        ' position where it was.
        Forms.FindNavigation(f, "cid", "name", "emp", ds)
        Assert.Equal(2, pos())
        Forms.FindNavigation(f, "zed", "name", "emp", ds)
        Assert.Equal(2, pos())
    End Sub

    ''' <summary>
    ''' Stands for a caller's grid: the two members Janus calls late bound.
    ''' </summary>
    Public Class Grid
        ''' <summary>
        ''' Layout is the text the grid writes and reads, so the test can see which layout a call
        ''' left in place.
        ''' </summary>
        Public Layout As String
        Public Sub SaveLayoutFile(ByVal s As IO.Stream)
            ' The writer is flushed rather than disposed, because disposing a StreamWriter also
            ' closes the stream it was handed.
            Dim w As New IO.StreamWriter(s)
            w.Write(Layout)
            w.Flush()
        End Sub
        Public Sub LoadLayoutFile(ByVal s As IO.Stream)
            Layout = New IO.StreamReader(s).ReadToEnd()
        End Sub
    End Class

    <Fact>
    Public Sub Layouts_are_saved_loaded_switched_off_and_cleared()
        ' Saved layouts are expected in a Layout folder under the program's startup path.
        Dim folder As String = IO.Path.Combine(Application.StartupPath, "Layout")
        Janus.SaveLayout(New Grid With {.Layout = "columns: a b"}, "g.xml")
        Dim g As New Grid With {.Layout = "default"}
        Janus.LoadSavedLayout(g, "g.xml")
        Assert.Equal("columns: a b", g.Layout)
        ' MM_AllowLoadSaveLayout is shared, so it is set back in Finally; while it is off,
        ' SaveLayout writes no file and LoadSavedLayout leaves the grid's layout alone even though
        ' g.xml exists.
        Janus.MM_AllowLoadSaveLayout = False
        Try
            Janus.SaveLayout(New Grid With {.Layout = "x"}, "off.xml")
            Assert.False(IO.File.Exists(IO.Path.Combine(folder, "off.xml")))
            g.Layout = "default"
            Janus.LoadSavedLayout(g, "g.xml")
            Assert.Equal("default", g.Layout)
        Finally
            Janus.MM_AllowLoadSaveLayout = True
        End Try
        ' ClearLayout removes the whole folder, g.xml included.
        Janus.ClearLayout()
        Assert.False(IO.Directory.Exists(folder))
    End Sub

    ''' <summary>
    ''' Stands for a caller's multi-column combo: the members Janus reads late bound.
    ''' </summary>
    Public Class Combo
        Public DataSource As DataSet
        ''' <summary>
        ''' These defaults point the combo at table emp, with id as its value and name as its
        ''' display, matching the table built in Combo_lookups.
        ''' </summary>
        Public DataMember As String = "emp"
        Public ValueMember As String = "id"
        Public DisplayMember As String = "name"
        Public Value As Object
        Public Text As String = ""
        Public Focused As Boolean
        ''' <summary>
        ''' Focus only records the call, so the test can check that ChkJCombo moves focus to an
        ''' empty combo.
        ''' </summary>
        Public Sub Focus()
            Focused = True
        End Sub
    End Class

    <Fact>
    Public Sub Combo_lookups()
        Dim ds As New DataSet
        Dim t As DataTable = ds.Tables.Add("emp")
        t.Columns.Add("id", GetType(Integer))
        t.Columns.Add("name")
        t.Columns.Add("dept")
        t.Rows.Add(1, "ann", "sales")
        t.Rows.Add(2, "o'neil", "stock")
        ' Value 2 selects the o'neil row, so GetJValue gives its dept, "stock"; Value 9 has no row
        ' and gives Nothing.
        Dim c As New Combo With {.DataSource = ds, .Value = 2}
        Assert.Equal("stock", Janus.GetJValue(c, "dept"))
        c.Value = 9
        Assert.Null(Janus.GetJValue(c, "dept"))
        ' With True the result is Complete even though Value 9 has no row; with False it follows
        ' Text: empty gives Empty and focuses the combo, "o'neil", which holds a single quote,
        ' gives Complete, and "zed" gives NotList.
        Assert.Equal(Enm_JCombo.Complete, Janus.ChkJCombo(c, True))
        Assert.Equal(Enm_JCombo.Empty, Janus.ChkJCombo(c, False))
        Assert.True(c.Focused)
        c.Text = "o'neil"
        Assert.Equal(Enm_JCombo.Complete, Janus.ChkJCombo(c, False))
        c.Text = "zed"
        Assert.Equal(Enm_JCombo.NotList, Janus.ChkJCombo(c, False))
    End Sub

    <Fact>
    Public Sub Value_helpers()
        ' Two places round 1234.567 to 1234.57, no places to 1235, both as Decimal; asking for
        ' five places is expected to throw.
        Assert.Equal(1234.57D, MyVb.Round(1234.567, 2))
        Assert.Equal(1235D, MyVb.Round(1234.567))
        Assert.ThrowsAny(Of Exception)(Function() MyVb.Round(1.5, 5))
        ' The time of day is dropped, and the date comes back in year-month-day order inside
        ' single quotes.
        Assert.Equal("'1999-11-15'", MyVb.ConvertDate(#11/15/1999 2:30:00 PM#))
        ' A blank string and DBNull both count as empty, and IsDBNull also treats Nothing as null;
        ' IsDate refuses a number and an empty string.
        Assert.True(MyVb.IsEmpty(" ") AndAlso MyVb.IsEmpty(DBNull.Value) AndAlso MyVb.IsDBNull(Nothing))
        Assert.True(MyVb.IsNumeric("12") AndAlso Not MyVb.IsNumeric("x") AndAlso Not MyVb.IsDate(5))
        Assert.True(MyVb.IsDate(#1/2/2020#) AndAlso Not MyVb.IsDate(""))
    End Sub

    <Fact>
    Public Sub IsValue_compares_each_condition()
        Assert.True(MyVb.IsValue(5, Enm_Condition._เท่ากับ, 5))
        Assert.True(MyVb.IsValue("6", Enm_Condition._มากกว่า, 5))
        Assert.False(MyVb.IsValue(5, Enm_Condition._มากกว่าเท่ากับ, 6))
        Assert.True(MyVb.IsValue(#1/1/2020#, Enm_Condition._น้อยกว่า, #1/2/2020#))
        Assert.True(MyVb.IsValue(#1/2/2020#, Enm_Condition._น้อยกว่าเท่ากับ, #1/2/2020#))
        ' "BOB" falls between "ann" and "cid" only if case is ignored, since an ordinal comparison
        ' sorts capital B before a; "dan" lies past "cid".
        Assert.True(MyVb.IsValue("BOB", Enm_Condition._ระหว่าง, "ann", "cid"))
        Assert.False(MyVb.IsValue("dan", Enm_Condition._ระหว่าง, "ann", "cid"))
        ' Nothing counts below -1000 and "" below "a", so an empty value sorts under these bounds;
        ' _Empty on "a" is False.
        Assert.True(MyVb.IsValue(Nothing, Enm_Condition._น้อยกว่า, -1000))
        Assert.True(MyVb.IsValue("", Enm_Condition._น้อยกว่า, "a"))
        Assert.False(MyVb.IsValue("a", Enm_Condition._Empty, "a"))
        Assert.True(MyVb.IsValue(True, Enm_Condition._เท่ากับ, True))
        Assert.False(MyVb.IsValue(False, Enm_Condition._เท่ากับ, True))
        ' _ระหว่าง given only one bound, and a Nothing compare value, are expected to throw rather
        ' than return False.
        Assert.ThrowsAny(Of Exception)(Function() MyVb.IsValue(5, Enm_Condition._ระหว่าง, 1))
        Assert.ThrowsAny(Of Exception)(Function() MyVb.IsValue(5, Enm_Condition._เท่ากับ, Nothing))
    End Sub

    <Fact>
    Public Sub IsChanges_follows_the_table()
        Dim ds As New DataSet
        ds.Tables.Add("emp").Columns.Add("name")
        ds.Tables("emp").Rows.Add("ann")
        ' An added row counts as a change until AcceptChanges; a table name the DataSet lacks
        ' gives False instead of throwing.
        Assert.True(MyVb.IsChanges(ds, "emp"))
        ds.AcceptChanges()
        Assert.False(MyVb.IsChanges(ds, "emp"))
        Assert.False(MyVb.IsChanges(ds, "none"))
    End Sub

    <Fact>
    Public Sub Asc_and_Chr_round_trip_ascii_and_the_code_page()
        ' Each printable ASCII code from 32 to 126 must survive Chr then Asc, whether Asc gets the
        ' Char or a one-letter String.
        For i As Integer = 32 To 126
            Assert.Equal(i, MyVb.Asc(MyVb.Chr(i)))
            Assert.Equal(i, MyVb.Asc(CStr(MyVb.Chr(i))))
        Next
        ' 233 maps to ChrW(233) both ways; 65536, just above the Char range, and -32769, just
        ' below Short, are expected to throw.
        Assert.Equal(233, MyVb.Asc(ChrW(233)))
        Assert.Equal(ChrW(233), MyVb.Chr(233))
        Assert.ThrowsAny(Of Exception)(Function() MyVb.Chr(65536))
        Assert.ThrowsAny(Of Exception)(Function() MyVb.Chr(-32769))
    End Sub

    <Fact>
    Public Sub PriorProcess_is_Nothing_for_one_copy()
        ' With a single copy of the test host running, no earlier process is found.
        Assert.Null(MyVb.PriorProcess())
    End Sub

    <Fact>
    Public Sub Temp_folder_is_emptied_once_and_names_are_free()
        ' _TempPath is reset through reflection so that Path.GetTempPath repeats its first-call
        ' work; otherwise a value cached by an earlier test would skip the clean-up under test.
        GetType(Path).GetField("_TempPath", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "TempTS")
        IO.Directory.CreateDirectory(folder)
        IO.File.WriteAllText(IO.Path.Combine(folder, "old.txt"), "x")
        ' The first call returns TempTS under the system temp folder and empties it, so old.txt is
        ' gone; the second returns the same folder without emptying it again, so new.txt stays.
        Assert.Equal(folder, Path.GetTempPath())
        Assert.False(IO.File.Exists(IO.Path.Combine(folder, "old.txt")))
        IO.File.WriteAllText(IO.Path.Combine(folder, "new.txt"), "x")
        Assert.Equal(folder, Path.GetTempPath())
        Assert.True(IO.File.Exists(IO.Path.Combine(folder, "new.txt")))
        ' The extension is accepted with or without its dot, and the name starts with "tmp" unless
        ' a prefix is given; the file must not exist yet.
        For Each name As String In {Path.GetTempFile("pdf"), Path.GetTempFile(".pdf", "rep")}
            Assert.Equal(folder, IO.Path.GetDirectoryName(name))
            Assert.Matches("^(tmp|rep)\d+\.pdf$", IO.Path.GetFileName(name))
            Assert.False(IO.File.Exists(name))
        Next
    End Sub

    <Fact>
    Public Sub Registry_settings_are_stored_encoded()
        ' A fresh GUID subkey under HKLM keeps runs apart and is deleted at the end; writing there
        ' needs rights to that hive.
        Dim keyPath As String = "SOFTWARE\TigerTests\" & Guid.NewGuid().ToString("N")
        Dim values As New SortedList From {{"Server", "  db1 "}, {"User", "sa"}}
        Assert.True(Registy.SetRegisty(values, keyPath))
        Dim stored As Object = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyPath).GetValue("User")
        ' The stored value differs from the plain "sa", so only GetRegisty gives the text back.
        Assert.NotEqual("sa", CStr(stored), StringComparer.Ordinal)
        ' GetRegisty fills the keys of the list it is given: "Server" comes back without its outer
        ' spaces, and "Port", never written, stays "".
        Dim back As SortedList = Registy.GetRegisty(New SortedList From {{"Server", ""}, {"User", ""}, {"Port", ""}}, keyPath)
        Assert.Equal("db1", back("Server"))
        Assert.Equal("sa", back("User"))
        Assert.Equal("", back("Port"))
        ' The round trip of "xyz~" is repeated twenty times to show that it holds on every write,
        ' not only the first.
        For i As Integer = 1 To 20
            Registy.SetRegisty(New SortedList From {{"Path", "xyz~"}}, keyPath)
            Assert.Equal("xyz~", Registy.GetRegisty(New SortedList From {{"Path", ""}}, keyPath)("Path"))
        Next
        ' An empty key path is expected to throw.
        Assert.ThrowsAny(Of Exception)(Function() Registy.GetRegisty(values, ""))
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(keyPath)
    End Sub

    <Fact>
    Public Sub Labels_and_messages_in_each_language()
        ' One property name gives the Thai text for Thai and the English text for English; T_Error
        ' stays "Error" even in Thai.
        Assert.Equal("เพิ่ม", New Stc_Status(Enm_Language.Thai).เพิ่ม)
        Assert.Equal("Add", New Stc_Status(Enm_Language.English).เพิ่ม)
        Assert.Equal("ไม่สามารถเปิดไฟล์ได้", New Stc_Msg(Enm_Language.Thai).ไม่สามารถเปิดไฟล์ได้)
        Assert.Equal("Cannot Open File.", New Stc_Msg(Enm_Language.English).ไม่สามารถเปิดไฟล์ได้)
        Assert.Equal("Error", New Stc_Msg(Enm_Language.Thai).T_Error)
    End Sub

    <Fact>
    Public Sub Login_text()
        ' ToString puts the company ID and the language name after fixed Thai labels and leaves
        ' out the user name and password.
        Dim l As New Tiger.My.Login With {.CompanyID = 5, .Language = Enm_Language.English, .UserName = "u", .Password = "p"}
        Assert.Equal("บริษัท : 5 ภาษา : English", l.ToString())
    End Sub

    ''' <summary>
    ''' Mono cannot start a viewer for a document, so OpenPic shows its message box on its own
    ''' thread; the test closes that box itself.
    ''' </summary>
    <Fact>
    Public Sub OpenPic_writes_the_picture_before_starting_the_viewer()
        ' The 300 bytes cycle through 0 to 255 and then 0 to 43, so the written file can be
        ' compared byte for byte.
        Dim bytes As Byte() = Enumerable.Range(0, 300).Select(Function(i) CByte(i Mod 256)).ToArray()
        ' The new file is found as the one name missing from this earlier list, which assumes
        ' nothing else writes to the folder during the test.
        Dim before As String() = IO.Directory.GetFiles(Path.GetTempPath())
        Call New Tiger.My.Picture(Enm_Language.English).OpenPic(bytes, "png")
        Dim box As Form = Nothing
        ' Polls up to 100 times, 100 ms apart (about ten seconds), for the message box, found by
        ' its form type name.
        For i As Integer = 1 To 100
            box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
            If box IsNot Nothing Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.NotNull(box)
        ' Close goes through Invoke because the box belongs to the thread that created it.
        box.Invoke(New MethodInvoker(AddressOf box.Close))
        ' Single fails if OpenPic wrote no file or more than one.
        Dim written As String = IO.Directory.GetFiles(Path.GetTempPath()).Except(before).Single()
        Assert.Matches("^tmp\d+\.png$", IO.Path.GetFileName(written))
        Assert.Equal(bytes, IO.File.ReadAllBytes(written))
    End Sub
End Class
