' Displays a picture held as bytes by writing it to a temporary file and opening that file through
' the shell on a separate thread. OpenPic hands each request to a copy of the object, so requests
' do not share byte or type fields. _OpenPic writes the file, marks it temporary and starts it.
' Failures reach the user as message boxes in the constructor's language, not as exceptions.
Option Compare Text
Namespace My
Public Class Picture
    Private _Msg As Tiger.Common.Stc_Msg
    Private _objByte() As Byte = Nothing
    Private _type As String
    Public Sub New(ByVal Lang As Tiger.Common.Enm_Language)
        _Msg = New Tiger.Common.Stc_Msg(Lang)
    End Sub
    Public Sub OpenPic(ByVal ArrByte() As Byte, Optional ByVal Type As String = "bmp")
        ' Each call works on its own copy, so a second call cannot change or clear the picture of
        ' a thread that is still running.
        Dim oPic As Picture = CType(MemberwiseClone(), Picture)
        ' The copy is shallow, so _Msg is shared with the original object.
        oPic._type = Type
        oPic._objByte = ArrByte
        Dim oTh As New Threading.Thread(AddressOf oPic._OpenPic)
        oTh.Start()
    End Sub
    ''' <summary>
    ''' Runs on its own thread with no caller waiting, so every failure ends in a message box and an
    ''' early exit.
    ''' </summary>
    Private Sub _OpenPic()
        If _objByte Is Nothing Then
            Debug.Assert(False, "ไม่ได้ส่งรูปภาพมา")
            Exit Sub
        End If
        Dim _AS As IO.MemoryStream
        Try
            _AS = New IO.MemoryStream(_objByte)
        Catch ex As Exception
            _objByte = Nothing
            System.Windows.Forms.MessageBox.Show(_Msg.ไม่สามารถเปิดไฟล์ได้ + vbCrLf + ex.Message)
            Exit Sub
        End Try

        ' Path comes from Tiger.Common.Path.GetTempFile with the requested type.
        Dim spath As String = Tiger.Common.Path.GetTempFile(_type, "tmp")
        Try
            Using Stream As New IO.FileStream(spath, IO.FileMode.Create, IO.FileAccess.Write)
                Stream.Write(_objByte, 0, _objByte.Length)
                Stream.Flush()
            End Using
        Catch ex As Security.SecurityException
            _objByte = Nothing
            System.Windows.Forms.MessageBox.Show(_Msg.โปรดตั้ง_สิทธิ์การเขียนข้อมูลใน_Folder_ + vbCrLf + Tiger.Common.Path.GetTempPath)
            Exit Sub
        Catch ex As Exception
            _objByte = Nothing
            System.Windows.Forms.MessageBox.Show(_Msg.ไม่สามารถเปิดไฟล์ได้ + vbCrLf + ex.Message)
            Exit Sub
        End Try

        Try
            ' The temporary attribute is set before Process.Start passes the path to the shell to
            ' open.
            IO.File.SetAttributes(spath, IO.FileAttributes.Temporary)
            Process.Start(spath)
        Catch ex As Exception
            _objByte = Nothing
            System.Windows.Forms.MessageBox.Show(_Msg.ไม่สามารถเปิดไฟล์ได้ + vbCrLf + ex.Message)
        Finally
            ' Runs on every path through this block, so the bytes are released whether or not the
            ' open succeeded.
            _objByte = Nothing
        End Try
    End Sub
End Class
End Namespace
