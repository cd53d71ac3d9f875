' Hands out a per-process scratch folder and unused file names inside it. On its first call
' GetTempPath picks the folder: it empties or creates TempTS under the system temp path, or under
' the starting working directory if that fails. It then caches the answer in _TempPath, so later
' calls skip the cleanup. GetTempFile draws random names in that folder until one does not exist
' yet.
Option Explicit On
Option Strict On
Imports System.IO
Imports System.Windows.Forms
Imports System.Reflection
Namespace Common
    Public Module Path
        Private _TempPath As String = Nothing
        ''' <summary>
        ''' Captured when the module is first accessed, so later changes to the working directory do
        ''' not move the fallback folder.
        ''' </summary>
        Private _curentpath As String = Environment.CurrentDirectory
        Public Function GetTempPath() As String
            If Not _TempPath Is Nothing Then Return _TempPath

            Dim ret As String
            ret = System.IO.Path.Combine(System.IO.Path.GetTempPath, "TempTS")
            Dim dir As New DirectoryInfo(ret)
            Dim fi As FileInfo
            Try
                If dir.Exists Then
                    'Delete File in Folder
                    For Each fi In dir.GetFiles
                        Try
                            fi.Delete()
                        Catch ex As Exception
                            ' Replacing the attributes with Temporary drops flags such as ReadOnly
                            ' before the retry; a second failure leaves the loop and switches to
                            ' the fallback folder.
                            fi.Attributes = FileAttributes.Temporary
                            fi.Delete()
                        End Try
                    Next
                Else
                    Directory.CreateDirectory(ret)
                End If
            Catch ex As Exception
                Try
                    ret = System.IO.Path.Combine(_curentpath, "TempTS")
                    dir = New DirectoryInfo(ret)
                    If dir.Exists Then
                        'Delete File in Folder
                        For Each fi In dir.GetFiles
                            Try
                                fi.Delete()
                            Catch ex2 As Exception
                                fi.Attributes = FileAttributes.Temporary
                                fi.Delete()
                            End Try
                        Next
                    Else
                        Directory.CreateDirectory(ret)
                    End If
                Catch ex2 As Exception
                    ' Last resort is the working directory itself, which is not emptied.
                    ret = _curentpath
                End Try
            End Try
            _TempPath = ret
            Return ret
        End Function

        Public Function GetTempFile(ByVal Exten As String, Optional ByVal preName As String = "tmp") As String
            Dim fn, fp As String, r As New Random
            Do
                ' Example: Exten "txt" or ".txt" with r.Next() = 42 both give tmp42.txt.
                If Exten.StartsWith(".") Then
                    fn = preName & r.Next() & Exten
                Else
                    fn = preName & r.Next() & "." & Exten
                End If
                fp = System.IO.Path.Combine(GetTempPath, fn)
            Loop While System.IO.File.Exists(fp)
            Return fp
        End Function


    End Module
End Namespace
