' Saves and restores grid layouts as files in a Layout folder under the application startup
' folder, and checks a combo's value or text against rows of its bound DataTable. Layout saving
' and loading do nothing while MM_AllowLoadSaveLayout is False. GetJValue and ChkJCombo share the
' module fields dt and dra, and the grid and combo arguments are resolved by late binding at run
' time.
Option Compare Text
Option Explicit On
Imports System
Imports System.Data
Imports System.Drawing
Imports System.IO

Namespace Common
Public Module Janus

#Region "Layout GridEX"
  Private dt As DataTable
  Private dra() As DataRow
  Private _AllowLoadSaveLayout As Boolean = True
  ''' <summary>
  ''' Computed once, when the module is first used; every layout file name is combined with this
  ''' folder.
  ''' </summary>
  Private strLayoutPath As String = System.IO.Path.Combine(Windows.Forms.Application.StartupPath, "Layout")

  Public Property MM_AllowLoadSaveLayout() As Boolean
    Get
      Return _AllowLoadSaveLayout
    End Get
    Set(ByVal Value As Boolean)
      _AllowLoadSaveLayout = Value
    End Set
  End Property

  Public Sub ClearLayout()
    Dim dirInfo As New DirectoryInfo(strLayoutPath)
    Try
      If Not dirInfo.Exists Then
        dirInfo.Create()
      Else
        ' Delete(True) removes the folder with all saved layouts, and a missing folder is created
        ' instead.
        dirInfo.Delete(True)
      End If
    Catch ex As Exception

    Finally
      dirInfo = Nothing
    End Try

  End Sub
  Public Sub SaveLayout(ByVal gridex1 As Object, ByVal filestr As String)
    If Not _AllowLoadSaveLayout Then Exit Sub
    Dim dirInfo As New DirectoryInfo(strLayoutPath)
    Try
      If Not dirInfo.Exists Then
        dirInfo.Create()
      End If
    Catch ex As Exception

    Finally
      dirInfo = Nothing
    End Try

    Try
      ' FileMode.Create overwrites an earlier layout of the same name; any failure is ignored.
      Dim filestream As New FileStream(System.IO.Path.Combine(strLayoutPath, filestr), FileMode.Create)

      gridex1.SaveLayoutFile(filestream)

      filestream.Close()
      filestream = Nothing
    Catch
    End Try


  End Sub
  Public Sub LoadSavedLayout(ByVal gridex1 As Object, ByVal filestr As String)
    If Not _AllowLoadSaveLayout Then Exit Sub
    Dim dirInfo As New DirectoryInfo(strLayoutPath)
    Try
      If Not dirInfo.Exists Then
        dirInfo.Create()
        ' A folder that has just been created holds no layout, so there is nothing to load.
        Exit Sub
      End If
    Catch ex As Exception

    Finally
      dirInfo = Nothing
    End Try

    Dim fileInfo As New FileInfo(System.IO.Path.Combine(strLayoutPath, filestr))
    If fileInfo.Exists Then
      Try
        ' Using closes the file even when the grid rejects its contents.
        Using filestream As New FileStream(fileInfo.FullName, FileMode.Open)
          gridex1.LoadLayoutFile(filestream)
        End Using
      Catch ex As Exception
      End Try
    End If

  End Sub
#End Region

  Public Function GetJValue(ByVal MCC As Object, ByVal Col As String) As Object

    dt = DirectCast((MCC.DataSource.tables(MCC.DataMember)), System.Data.DataTable)
    dra = Nothing
    Try
      ' Quotes are doubled so a value like O'Brien becomes 'O''Brien' in the filter, and appending
      ' String.Empty turns a Nothing value into "".
      dra = dt.Select(MCC.ValueMember & "='" & (MCC.Value & String.Empty).Replace("'", "''") & "'")
      ' Only the first matching row is read; with no match the result is Nothing.
      If dra.Length >= 1 Then
        Return dra(0)(Col)
      End If
      Return Nothing

    Catch ex As Exception
      Throw ex
    Finally
      dra = Nothing
    End Try
  End Function

  ''' <summary>
  ''' Empty text gives Complete only when AllowNull is True; text with no DisplayMember match gives
  ''' NotList, and both failures put focus back on the combo.
  ''' </summary>
  Public Function ChkJCombo(ByVal MCC As Object, ByVal AllowNull As Boolean) As Enm_JCombo

    If MCC.Text.Trim.ToString = String.Empty Then
      If AllowNull Then
        Return Enm_JCombo.Complete
      Else
        MCC.Focus()
        Return Enm_JCombo.Empty
      End If
    Else
      dt = DirectCast((MCC.DataSource.tables(MCC.DataMember)), System.Data.DataTable)
      dra = Nothing
      Dim txt As String = MCC.Text.ToString
      dra = dt.Select(MCC.DisplayMember & "='" & txt.Replace("'", "''") & "'")
      Try
        If dra.Length = 0 Then
          MCC.Focus()
          Return Enm_JCombo.NotList
        Else
          Return Enm_JCombo.Complete
        End If

      Catch ex As Exception
      Finally
        dt = Nothing
        dra = Nothing
      End Try
    End If

  End Function


End Module
End Namespace
