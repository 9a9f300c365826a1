' Edits three program-and-option pairs stored as string values under the current user's
' Software\EmSlideAct registry key. Loading the form reads Program0–2 and Option0–2 into six text
' boxes. The browse buttons fill the program paths from a file dialog, and the setting button
' writes all six trimmed values back in one pass. The uninstall button deletes the whole key after
' confirmation. Every handler catches exceptions, shows an error box and passes the message to
' ErrorLog, which appends it to errorlog.txt beside the executable.
Imports Microsoft.Win32
Imports SybeVo.Windows.Forms
Imports System.Text
Imports System.IO

Public Class Form

    Private Sub Form_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' レジストリキーを開く
            Dim reg As RegistryKey
            ' Opened read-only; a missing key means nothing has been saved yet, so the boxes keep
            ' their designer values and the form still opens.
            reg = Registry.CurrentUser.OpenSubKey("Software\EmSlideAct", False)
            If reg Is Nothing Then
                Return
            End If

            'レジストリのデータを表示
            txt_ViewStyle.Text = reg.GetValue("Program0")
            ' GetValue returns Nothing for an absent name, and assigning that to Text leaves the
            ' box empty, so a key holding only some of the six values still loads.
            txt_ViewStyleParam.Text = reg.GetValue("Option0")
            txt_ControlStyle.Text = reg.GetValue("Program1")
            txt_ControlStyleParam.Text = reg.GetValue("Option1")
            txt_InputStyle.Text = reg.GetValue("Program2")
            txt_InputStyleParam.Text = reg.GetValue("Option2")


            'レジストリキーを閉じる
            reg.Close()

        Catch ex As Exception
            MessageBox.Show("エラーが発生しました", "ロード失敗", _
                    MessageBoxButtons.OK, _
                    MessageBoxIcon.Error, _
                    MessageBoxDefaultButton.Button1)
            ErrorLog(ex.Message)
        End Try
    End Sub

    Private Sub btn_Setting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Setting.Click
        Try

            Dim reg As RegistryKey
            ' CreateSubKey opens the key for writing, or creates it if absent, so the first save
            ' and later saves take the same path.
            reg = Registry.CurrentUser.CreateSubKey("Software\EmSlideAct")
            ' Index N pairs ProgramN with OptionN for the view (0), control (1) and input (2)
            ' boxes, the same names the load handler reads; Trim drops surrounding blanks, so "
            ' \a.exe " is stored as "\a.exe".
            reg.SetValue("Program0", txt_ViewStyle.Text.Trim)
            reg.SetValue("Option0", txt_ViewStyleParam.Text.Trim)
            reg.SetValue("Program1", txt_ControlStyle.Text.Trim)
            reg.SetValue("Option1", txt_ControlStyleParam.Text.Trim)
            reg.SetValue("Program2", txt_InputStyle.Text.Trim)
            reg.SetValue("Option2", txt_InputStyleParam.Text.Trim)
            reg.Close()

            ' Reached only when all six writes and Close succeed; if a write throws, the values
            ' written before it stay stored and the error box is shown instead.
            MessageBox.Show("正常に設定されました", "設定完了", _
                    MessageBoxButtons.OK, _
                    MessageBoxIcon.Information, _
                    MessageBoxDefaultButton.Button1)


            ' Choosing Cancel keeps the form open with the values just saved.
            If MessageBox.Show("設定を終了します。よろしいですか？", "確認", _
                    MessageBoxButtons.OKCancel, _
                    MessageBoxIcon.Warning, _
                    MessageBoxDefaultButton.Button1) = DialogResult.OK Then
                Me.Dispose()
                Me.Close()
            End If

        Catch ex As Exception
            MessageBox.Show("エラーが発生しました", "設定失敗", _
                    MessageBoxButtons.OK, _
                    MessageBoxIcon.Error, _
                    MessageBoxDefaultButton.Button1)
            ErrorLog(ex.Message)
        End Try
    End Sub

    Private Sub btn_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Cancel.Click
        ' Closes without writing, so edits made since loading or since the last save are
        ' discarded.
        Me.Dispose()
        Me.Close()
    End Sub

    Private Sub btn_Uninstall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Uninstall.Click
        Try
            Dim reg As RegistryKey
            ' Opened only to test that the key exists, then closed before asking, so no handle is
            ' held when the tree is deleted.
            reg = Registry.CurrentUser.OpenSubKey("Software\EmSlideAct", False)
            If reg Is Nothing Then
                MessageBox.Show("設定が存在しません", "確認", _
                    MessageBoxButtons.OK, _
                    MessageBoxIcon.Error, _
                    MessageBoxDefaultButton.Button1)
                Return
            End If
            reg.Close()

            If MessageBox.Show("設定を削除します。よろしいですか？", "削除確認", _
                    MessageBoxButtons.OKCancel, _
                    MessageBoxIcon.Warning, _
                    MessageBoxDefaultButton.Button1) = DialogResult.OK Then
                ' DeleteSubKeyTree removes the key with all its values and subkeys; the text boxes
                ' are not cleared, so pressing the setting button afterwards recreates the key
                ' from what is still shown.
                Registry.CurrentUser.DeleteSubKeyTree("Software\EmSlideAct")
                MessageBox.Show("設定を削除しました", "削除完了", _
                    MessageBoxButtons.OK, _
                    MessageBoxIcon.Information, _
                    MessageBoxDefaultButton.Button1)

                If MessageBox.Show("設定を終了します。よろしいですか？", "確認", _
                        MessageBoxButtons.OKCancel, _
                        MessageBoxIcon.Warning, _
                        MessageBoxDefaultButton.Button1) = DialogResult.OK Then
                    Me.Dispose()
                    Me.Close()
                End If

            End If
        Catch ex As Exception
            MessageBox.Show("エラーが発生しました", "削除失敗", _
                   MessageBoxButtons.OK, _
                   MessageBoxIcon.Error, _
                   MessageBoxDefaultButton.Button1)
            ErrorLog(ex.Message)
        End Try
    End Sub

    Private Sub btn_ViewStyle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_ViewStyle.Click
        Try
            ' The chosen path only goes into the text box; nothing reaches the registry until the
            ' setting button is pressed.
            Dim ofd As OpenFileDialog = FileDialogFactory.MakeOpenFileDialog()

            ofd.InitialDirectory = "\"
            ofd.FileName = ""
            ofd.Filter = "プログラム(*.exe)|*.exe|All files (*.*)|*.*"
            ' FilterIndex is 1-based, so 1 selects the first pair in Filter, the .exe entry.
            ofd.FilterIndex = 1
            ofd.ReadFolder = True
            ofd.IconVisible = True

            If ofd.ShowDialog = DialogResult.OK Then
                txt_ViewStyle.Text = ofd.FileName
            End If

            ofd.Dispose()
        Catch ex As Exception
            MessageBox.Show("エラーが発生しました", "参照失敗", _
                   MessageBoxButtons.OK, _
                   MessageBoxIcon.Error, _
                   MessageBoxDefaultButton.Button1)
            ErrorLog(ex.Message)
        End Try
    End Sub

    Private Sub btn_ControlStyle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_ControlStyle.Click
        Try
            ' Same steps as the view-style browse handler, but the result fills txt_ControlStyle.
            Dim ofd As OpenFileDialog = FileDialogFactory.MakeOpenFileDialog()

            ofd.InitialDirectory = "\"
            ofd.FileName = ""
            ofd.Filter = "プログラム(*.exe)|*.exe|All files (*.*)|*.*"
            ofd.FilterIndex = 1
            ofd.ReadFolder = True
            ofd.IconVisible = True

            If ofd.ShowDialog = DialogResult.OK Then
                txt_ControlStyle.Text = ofd.FileName
            End If

            ofd.Dispose()
        Catch ex As Exception
            MessageBox.Show("エラーが発生しました", "参照失敗", _
                  MessageBoxButtons.OK, _
                  MessageBoxIcon.Error, _
                  MessageBoxDefaultButton.Button1)
            ErrorLog(ex.Message)
        End Try
    End Sub

    Private Sub btn_InputStyle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_InputStyle.Click
        Try
            ' Same steps as the view-style browse handler, but the result fills txt_InputStyle.
            Dim ofd As OpenFileDialog = FileDialogFactory.MakeOpenFileDialog()

            ofd.InitialDirectory = "\"
            ofd.FileName = ""
            ofd.Filter = "プログラム(*.exe)|*.exe|All files (*.*)|*.*"
            ofd.FilterIndex = 1
            ofd.ReadFolder = True
            ofd.IconVisible = True

            If ofd.ShowDialog = DialogResult.OK Then
                txt_InputStyle.Text = ofd.FileName
            End If

            ofd.Dispose()
        Catch ex As Exception
            MessageBox.Show("エラーが発生しました", "参照失敗", _
                   MessageBoxButtons.OK, _
                   MessageBoxIcon.Error, _
                   MessageBoxDefaultButton.Button1)
            ErrorLog(ex.Message)
        End Try
    End Sub

    Public Sub ErrorLog(ByVal mes As String)
        ' The log sits in the folder of the running assembly, as returned by GetAssemblyDirectory.
        Dim fileName As String = Me.GetAssemblyDirectory + "\errorlog.txt"

        ' Messages are logged only when the file already exists; otherwise they are dropped, so
        ' creating an empty errorlog.txt turns logging on.
        If File.Exists(fileName) Then
            ' Shift-JIS is used so the text, which may contain Japanese, is stored in that
            ' encoding.
            Dim encode As Encoding = Encoding.GetEncoding("Shift-JIS")
            Dim FileStream As New FileStream(fileName, FileMode.OpenOrCreate, FileAccess.ReadWrite)
            Dim FileWriter As New StreamWriter(FileStream, encode)

            ' OpenOrCreate does not truncate, and seeking to the end makes each write append after
            ' the existing contents.
            FileWriter.BaseStream.Seek(0, SeekOrigin.End)
            ' Write adds no line break, so consecutive messages run together in the file.
            FileWriter.Write(mes)
            FileWriter.Flush()
            FileWriter.Close()
            FileStream.Close()
        End If
    End Sub

    ''' <summary>
    ''' アセンブリの実行ファイルのフォルダを取得する
    ''' </summary>
    Public Function GetAssemblyDirectory() As String
        'アセンブリの読み込み
        Dim executingAssembly As System.Reflection.Assembly = _
            System.Reflection.Assembly.GetExecutingAssembly
        '実行中のアセンブリの場所を取得する
        Dim executingPath As String = _
            System.IO.Path.GetDirectoryName(executingAssembly.Location)
        ' For a location of \Apps\Tool\Tool.exe, GetDirectoryName yields \Apps\Tool, with no
        ' trailing separator, which is why ErrorLog prefixes a backslash to the file name.
        Return executingPath
    End Function
End Class
