' Supplies user-facing captions and message texts in Thai or English. Each Stc_Status or Stc_Msg
' instance is fixed to one Enm_Language value at construction, and every localized property picks
' its text from that value on each read. Texts ending in a colon and space leave room for appended
' detail, while a few properties return the same text whatever the language. For a language value
' other than Thai or English, the localized properties return Nothing because ret is never
' assigned.
Option Explicit On

Namespace Common
    ''' <summary>
    ''' Short captions for record actions and states, plus a selection prompt and two data notes.
    ''' </summary>
    Public Class Stc_Status
        ''' <summary>
        ''' Set only by the constructor; being Protected, a derived class can read or replace it.
        ''' </summary>
        Protected ID_Lang As Enm_Language

        ''' <summary>
        ''' Each text is a key word framed by asterisks; this class does not read them itself.
        ''' </summary>
        Public Const L_unique As String = "*unique*"
        Public Const L_null As String = "*null*"
        Public Const L_correctformat As String = "*correct format*"
        Public Const L_object_reference As String = "*object reference not*"
        Public Const L_foreign_key As String = "*reference*"

        ''' <summary>
        ''' Declaring only this constructor removes the parameterless one, so every instance must be
        ''' given a language.
        ''' </summary>
        Sub New(ByVal Lang As Enm_Language)
            ID_Lang = Lang
        End Sub
        ''' <summary>
        ''' Property names are the Thai captions themselves; the English value here is Add.
        ''' </summary>
        Public ReadOnly Property เพิ่ม() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "เพิ่ม"
                    Case Enm_Language.English
                        ret = "Add"
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' One of the three action captions beside เพิ่ม and ลบ; English Edit.
        ''' </summary>
        Public ReadOnly Property แก้ไข() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "แก้ไข"
                    Case Enm_Language.English
                        ret = "Edit"
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' English Delete; like the other Stc_Status captions it carries no trailing separator.
        ''' </summary>
        Public ReadOnly Property ลบ() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "ลบ"
                    Case Enm_Language.English
                        ret = "Delete"
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' State caption, Normal in English.
        ''' </summary>
        Public ReadOnly Property ปกติ() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "ปกติ"
                    Case Enm_Language.English
                        ret = "Normal"
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Bare prompt; Stc_Msg.โปรดเลือก_ returns the same wording followed by a colon separator.
        ''' </summary>
        Public ReadOnly Property โปรดเลือก() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "โปรดเลือก"
                    Case Enm_Language.English
                        ret = "Please Select."
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Stand-alone form; Stc_Msg.E_ข้อมลูผิดพลาด_ adds a separator and E_ข้อมลูผิดพลาดEsc adds
        ''' a hint about the Esc key.
        ''' </summary>
        Public ReadOnly Property ข้อมลูผิดพลาด() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "ข้อมลูผิดพลาด"
                    Case Enm_Language.English
                        ret = "Invalid Data."
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' The English text is the shorter "From data list.", while the Thai text also says an
        ''' entry must be added first when none exists.
        ''' </summary>
        Public ReadOnly Property จากข้อมูลที่มีอยู่ถ้าไม่มีต้องเพิ่มก่อน() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "จากข้อมูลที่มีอยู่ถ้าไม่มีต้องเพิ่มก่อน"
                    Case Enm_Language.English
                        ret = "From data list."
                End Select
                Return ret
            End Get
        End Property

    End Class
    ''' <summary>
    ''' Message-box texts: titles, confirmations, validation errors, file and report notices and
    ''' database notices, chosen by the instance language just as in Stc_Status.
    ''' </summary>
    Public Class Stc_Msg
        ''' <summary>
        ''' Stc_Msg and Stc_Status share no base type, so each class keeps its own copy of this
        ''' field.
        ''' </summary>
        Protected ID_Lang As Enm_Language
        Sub New(ByVal Lang As Enm_Language)
            ID_Lang = Lang
        End Sub
        ''' <summary>
        ''' Ends in two spaces, a colon and a space in Thai, and in ". : " in English, so
        ''' concatenated text follows the colon.
        ''' </summary>
        Public ReadOnly Property โปรดเลือก_() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "โปรดเลือก  : "
                    Case Enm_Language.English
                        ret = "Please Select. : "
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Both texts end in trailing spaces, which separate any text concatenated after them.
        ''' </summary>
        Public ReadOnly Property Save_บันทึกสำเร็จ() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "บันทึกสำเร็จ  "
                    Case Enm_Language.English
                        ret = "Save complete. "
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Counterpart of Save_บันทึกสำเร็จ with the same trailing spacing.
        ''' </summary>
        Public ReadOnly Property Save_บันทึกไม่สำเร็จ() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "บันทึกไม่สำเร็จ  "
                    Case Enm_Language.English
                        ret = "Save not complete. "
                End Select
                Return ret
            End Get
        End Property

        ''' <summary>
        ''' Returns the same English text without consulting ID_Lang.
        ''' </summary>
        Public ReadOnly Property T_Programmer_Error() As String
            Get
                Return "Programmer Error"
            End Get
        End Property
        ''' <summary>
        ''' Thai text for every language, saying the passed data was empty.
        ''' </summary>
        Public ReadOnly Property T_ข้อมูลที่ส่งมาว่าง() As String
            Get
                Return "ข้อมูลที่ส่งมาว่าง"
            End Get
        End Property
        ''' <summary>
        ''' Thai text for every language, saying not all required parameters were passed; ID_Lang is
        ''' ignored.
        ''' </summary>
        Public ReadOnly Property T_Parameter_ไม่ครบ() As String
            Get
                Return "ส่ง Parameter ที่ต้องการมา ไม่ครบ"
            End Get
        End Property
        ''' <summary>
        ''' Ends with a separator; the English text says the data is in use.
        ''' </summary>
        Public ReadOnly Property ข้อมูลนี้ได้นำไปใช้แล้ว_() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "ข้อมูลนี้ได้นำไปใช้แล้ว  : "
                    Case Enm_Language.English
                        ret = "Data is using. : "
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Same wording as Stc_Status.ข้อมลูผิดพลาด followed by spaces and a colon separator.
        ''' </summary>
        Public ReadOnly Property E_ข้อมลูผิดพลาด_() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "ข้อมลูผิดพลาด  : "
                    Case Enm_Language.English
                        ret = "Invalid Data. : "
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Longer variant that names the Esc key as the way to clear the entered data.
        ''' </summary>
        Public ReadOnly Property E_ข้อมลูผิดพลาดEsc() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "ข้อมลูผิดพลาด  กดปุ่ม Esc เพื่อ Clear ข้อมูล"
                    Case Enm_Language.English
                        ret = "Invalid Data Press button key Esc for clear data."
                End Select
                Return ret
            End Get

        End Property
        ''' <summary>
        ''' No separator; English No Picture.
        ''' </summary>
        Public ReadOnly Property ไม่มีรูปภาพ() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "ไม่มีรูปภาพ"
                    Case Enm_Language.English
                        ret = "No Picture."
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Ends in a colon followed by two spaces in both languages.
        ''' </summary>
        Public ReadOnly Property โปรดตั้ง_สิทธิ์การเขียนข้อมูลใน_Folder_() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "โปรดตั้ง สิทธิ์การเขียนข้อมูล ใน Folder  :  "
                    Case Enm_Language.English
                        ret = "Please Permission Secure in Folder.  :  "
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' The Thai text ends in two spaces while the English one has none.
        ''' </summary>
        Public ReadOnly Property กำลังเปิดรูปภาพอื่นอยู่() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "กำลังเปิดรูปภาพอื่นอยู่  "
                    Case Enm_Language.English
                        ret = "Now You is Open Other Picture."
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Plain sentence with no separator; English Cannot Open File.
        ''' </summary>
        Public ReadOnly Property ไม่สามารถเปิดไฟล์ได้() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "ไม่สามารถเปิดไฟล์ได้"
                    Case Enm_Language.English
                        ret = "Cannot Open File."
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Prompt to pick the rows to delete.
        ''' </summary>
        Public ReadOnly Property โปรดเลือกรายการที่ต้องการลบ() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "โปรดเลือกรายการที่ต้องการลบ"
                    Case Enm_Language.English
                        ret = "Please Select Delete Data."
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Two-line message: vbNewLine puts the start-before-end rule on its own line, and both
        ''' languages end with a colon separator.
        ''' </summary>
        Public ReadOnly Property ข้อมูลวันที่ไม่ถูกต้อง_วันที่เริ่มต้นต้องน้อยกว่าวันที่สิ้นสุด() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "ข้อมูลวันที่ไม่ถูกต้อง" & vbNewLine & _
                            "วันที่เริ่มต้นต้องน้อยกว่าวันที่สิ้นสุด  :  "
                    Case Enm_Language.English
                        ret = "Invalid Date" & vbNewLine & _
                            " Start date must befor end date. : "
                End Select
                Return ret
            End Get
        End Property

        ''' <summary>
        ''' Fixed English title for any language.
        ''' </summary>
        Public ReadOnly Property T_Error() As String
            Get
                Return "Error"
            End Get
        End Property
        ''' <summary>
        ''' Title text; the English form is upper case with a period.
        ''' </summary>
        Public ReadOnly Property T_ยืนยัน() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "ยืนยัน"
                    Case Enm_Language.English
                        ret = "CONFIRM."
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Fixed English title, period included, for any language.
        ''' </summary>
        Public ReadOnly Property T_Information() As String
            Get
                Return "Information."
            End Get
        End Property
        ''' <summary>
        ''' The English text starts in lower case and ends with a period.
        ''' </summary>
        Public ReadOnly Property เรียบร้อยแล้ว() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "เรียบร้อยแล้ว"
                    Case Enm_Language.English
                        ret = "complete."
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Warning title, CAUTION. in English.
        ''' </summary>
        Public ReadOnly Property T_คำเตือน() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "คำเตือน"
                    Case Enm_Language.English
                        ret = "CAUTION."
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Each Ask_ property returns a yes/no question ending in a question mark; this one
        ''' confirms a delete.
        ''' </summary>
        Public ReadOnly Property Ask_คุณต้องการที่จะลบข้อมูลใช่หรือไม่() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "คุณต้องการที่จะลบข้อมูลใช่หรือไม่ ?"
                    Case Enm_Language.English
                        ret = "Are You Sure Delete Data ?"
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Confirms leaving the program.
        ''' </summary>
        Public ReadOnly Property Ask_คุณต้องการออกจากระบบใช่หรือไม่() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "คุณต้องการออกจากระบบ ใช่หรือไม่ ?"
                    Case Enm_Language.English
                        ret = "Are you sure exit ?"
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Confirms saving edits.
        ''' </summary>
        Public ReadOnly Property Ask_คุณต้องการที่จะบันทึกการแก้ไขใช่หรือไม่() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "คุณต้องการที่จะบันทึกการแก้ไขใช่หรือไม่ ?"
                    Case Enm_Language.English
                        ret = "Are You Sure Update Data ?"
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Validation text for values that must be above zero; ends with a colon separator.
        ''' </summary>
        Public ReadOnly Property ข้อมูลต้องมากกว่า_0_() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "ข้อมูลต้องมากกว่า 0 : "
                    Case Enm_Language.English
                        ret = "Plaese insert data more zero. : "
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Companion rule that allows zero but not negative values.
        ''' </summary>
        Public ReadOnly Property ข้อมูลห้ามน้อยกว่า_0_() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "ข้อมูลห้ามน้อยกว่า 0 : "
                    Case Enm_Language.English
                        ret = "Plaese data not less than zero. : "
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Asks the user to save before continuing.
        ''' </summary>
        Public ReadOnly Property โปรดบันทึกข้อมูลก่อน() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "โปรดบันทึกข้อมูลก่อน"
                    Case Enm_Language.English
                        ret = "Please save data first."
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Range text for 0 through 100, ending with a colon separator.
        ''' </summary>
        Public ReadOnly Property ข้อมูลต้องอยู่ในช่วง_0_100_() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "ข้อมูลต้องอยู่ในช่วง 0 - 100 : "
                    Case Enm_Language.English
                        ret = "Data must 0 - 100. : "
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Thai text asks for fresh input after invalid data; English keeps only the re-entry
        ''' request.
        ''' </summary>
        Public ReadOnly Property ข้อมูลไม่ถูกต้อง_กรุณาใส่ข้อมูลใหม่_() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "ข้อมูลไม่ถูกต้อง กรุณาใส่ข้อมูลใหม่ : "
                    Case Enm_Language.English
                        ret = "Plaese Insert Again. : "
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Prompt for a required entry, followed by a separator.
        ''' </summary>
        Public ReadOnly Property โปรดใส่ข้อมูล_() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "โปรดใส่ข้อมูล : "
                    Case Enm_Language.English
                        ret = "Please Insert Data. : "
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Duplicate-value message with a colon separator.
        ''' </summary>
        Public ReadOnly Property ข้อมูลซ้ำ_() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "ข้อมูลซ้ำ : "
                    Case Enm_Language.English
                        ret = "Duplicate Data. : "
                End Select
                Return ret
            End Get
        End Property

        ''' <summary>
        ''' Shown when the chosen file is not an image.
        ''' </summary>
        Public ReadOnly Property โปรดเลือก_ไฟล์ที่เป็นประเภทรูปภาพ() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "โปรดเลือก ไฟล์ ที่เป็นประเภทรูปภาพ"
                    Case Enm_Language.English
                        ret = "Please select image file."
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Asks for search criteria.
        ''' </summary>
        Public ReadOnly Property โปรดเลือกข้อมูลที่ต้องการค้นหา() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "โปรดเลือกข้อมูลที่ต้องการค้นหา"
                    Case Enm_Language.English
                        ret = "Please select data for find."
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Asks the user to pick an item from a list.
        ''' </summary>
        Public ReadOnly Property โปรดเลือกรายการที่ต้องการ() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "โปรดเลือกรายการที่ต้องการ"
                    Case Enm_Language.English
                        ret = "Please select list."
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' The English text "Data not found." matches ไม่พบข้อมูลสำหรับออกรายงาน, so the two differ
        ''' only in Thai.
        ''' </summary>
        Public ReadOnly Property ไม่พบข้อมูลที่จะทำการ_Save() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "ไม่พบข้อมูลที่จะทำการ  Save"
                    Case Enm_Language.English
                        ret = "Data not found."
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Report variant of the not-found text.
        ''' </summary>
        Public ReadOnly Property ไม่พบข้อมูลสำหรับออกรายงาน() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "ไม่พบข้อมูลสำหรับออกรายงาน"
                    Case Enm_Language.English
                        ret = "Data not found."
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Ends with a colon separator in both languages.
        ''' </summary>
        Public ReadOnly Property ไม่พบไฟล์รายงาน_() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "ไม่พบไฟล์รายงาน  : "
                    Case Enm_Language.English
                        ret = "Report File not found. : "
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' General not-found text with a colon separator, unlike the two report and save variants.
        ''' </summary>
        Public ReadOnly Property ไม่พบข้อมูล_() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "ไม่พบข้อมูล  : "
                    Case Enm_Language.English
                        ret = "Data not found. : "
                End Select
                Return ret
            End Get
        End Property


        ''' <summary>
        ''' Database login failure; the English text speaks of the connection.
        ''' </summary>
        Public ReadOnly Property DB_ไม่สามารถเข้าสู่ระบบได้() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "ไม่สามารถเข้าสู่ระบบได้"
                    Case Enm_Language.English
                        ret = "Can not connect to database."
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Asks for the database connection to be checked.
        ''' </summary>
        Public ReadOnly Property DB_ตรวจสอบการติดต่อฐานข้อมูลก่อน() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "ตรวจสอบการติดต่อฐานข้อมูลก่อน"
                    Case Enm_Language.English
                        ret = "Please validate database connect."
                End Select
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Shown after a save, telling the user to enter the program again.
        ''' </summary>
        Public ReadOnly Property DB_บันทึกเสร็จเรียบร้อย_เข้าโปรแกรมใหม่() As String
            Get
                Dim ret As String
                Select Case ID_Lang
                    Case Enm_Language.Thai
                        ret = "บันทึกเสร็จเรียบร้อย เข้าโปรแกรมใหม่"
                    Case Enm_Language.English
                        ret = "Save success please come agian."
                End Select
                Return ret
            End Get
        End Property
    End Class
End Namespace
