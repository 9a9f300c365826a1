''' <summary>
''' The settings window's jobs, through its own handlers; a timer answers the message boxes.
''' </summary>
<Collection("registry")>
Public Class FormTests
    Implements IDisposable

    Private Const KeyName As String = "Software\EmSlideAct"

    Public Sub New()
        ' Starting from a missing key gives each test empty settings; passing False lets the
        ' delete succeed when no key exists yet.
        Registry.CurrentUser.DeleteSubKeyTree(KeyName, False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removing the key again after each test keeps values saved or deleted here from reaching
        ' later tests that share this key.
        Registry.CurrentUser.DeleteSubKeyTree(KeyName, False)
    End Sub

    ''' <summary>
    ''' The start test shows that opening the form fills its fields from the key, so the registry
    ''' must be set before this call.
    ''' </summary>
    Private Shared Function Open() As EmSlideActSetting.Form
        Dim form As New EmSlideActSetting.Form()
        form.Show()
        Return form
    End Function

    Private Shared Function Field(form As Object, name As String) As Object
        ' Reads a non-public instance field by reflection; a wrong name returns no field, and the
        ' call then fails with a null reference.
        Return form.GetType().GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form)
    End Function

    Private Shared Function Text(form As EmSlideActSetting.Form, name As String) As String
        ' The form's text boxes are reached through fields named with a leading underscore, so
        ' "txt_ViewStyle" reads "_txt_ViewStyle".
        Return CType(Field(form, "_" & name), TextBox).Text
    End Function

    ''' <summary>Runs a handler, answering its message boxes in order; returns their texts.</summary>
    Private Shared Function Click(form As EmSlideActSetting.Form, handler As String, ParamArray answers As DialogResult()) As List(Of String)
        Using boxes As New MessageBoxes(answers)
            ' Calls the handler directly with the form as sender. The message boxes it opens block
            ' this call until the timer in MessageBoxes answers them, so Texts is complete once
            ' Invoke returns.
            form.GetType().GetMethod(handler, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form, {form, EventArgs.Empty})
            Return boxes.Texts
        End Using
    End Function

    Private Shared Sub Save(ParamArray values As String())
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(KeyName)
            ' The values are read as three program and option pairs and must number six: Save("a",
            ' "", "", "", "", "") writes Program0 "a", and writes every other value as an empty
            ' string.
            For i As Integer = 0 To 2
                key.SetValue("Program" & i, values(2 * i))
                key.SetValue("Option" & i, values(2 * i + 1))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub StartShowsTheSavedValuesOrEmptyFields()
        Dim empty As EmSlideActSetting.Form = Open()
        ' With no key, each field opens empty.
        Assert.Equal("", Text(empty, "txt_ViewStyle"))
        empty.Close()
        ' The first form is closed before saving, and a new form is opened, because the values are
        ' shown when a form opens.
        Save("\a.exe", "-a", "\b.exe", "-b", "\c.exe", "-c")
        Dim form As EmSlideActSetting.Form = Open()
        Assert.Equal({"\a.exe", "-a", "\b.exe", "-b", "\c.exe", "-c"},
            {Text(form, "txt_ViewStyle"), Text(form, "txt_ViewStyleParam"), Text(form, "txt_ControlStyle"),
             Text(form, "txt_ControlStyleParam"), Text(form, "txt_InputStyle"), Text(form, "txt_InputStyleParam")})
        form.Close()
    End Sub

    <Fact>
    Public Sub SaveStoresTheTrimmedFieldsThenAsksToClose()
        Dim form As EmSlideActSetting.Form = Open()
        ' The padding on both sides checks that the saved value is trimmed.
        CType(Field(form, "_txt_ViewStyle"), TextBox).Text = "  \Windows\app.exe "
        CType(Field(form, "_txt_InputStyleParam"), TextBox).Text = " -x"
        ' OK answers the success box and Cancel refuses the close question, so the form must stay
        ' open.
        Assert.Equal({"正常に設定されました", "設定を終了します。よろしいですか？"}, Click(form, "btn_Setting_Click", DialogResult.OK, DialogResult.Cancel))
        Assert.False(form.IsDisposed)
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(KeyName)
            Assert.Equal("\Windows\app.exe", key.GetValue("Program0"))
            Assert.Equal("-x", key.GetValue("Option2"))
            ' A field left untouched is still stored, as an empty string.
            Assert.Equal("", key.GetValue("Program1"))
        End Using
        ' Answering OK to the close question this time disposes the form.
        Click(form, "btn_Setting_Click", DialogResult.OK, DialogResult.OK)
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub CancelCloses()
        Dim form As EmSlideActSetting.Form = Open()
        Click(form, "btn_Cancel_Click")
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub UninstallDeletesTheSettingsWhenAsked()
        Dim form As EmSlideActSetting.Form = Open()
        ' With no key, only the not-found box appears and nothing is asked.
        Assert.Equal({"設定が存在しません"}, Click(form, "btn_Uninstall_Click", DialogResult.OK))
        Save("a", "", "", "", "", "")
        ' Cancel at the confirmation leaves the key in place.
        Assert.Equal({"設定を削除します。よろしいですか？"}, Click(form, "btn_Uninstall_Click", DialogResult.Cancel))
        Assert.NotNull(Registry.CurrentUser.OpenSubKey(KeyName))
        ' OK confirms, OK dismisses the notice, and Cancel refuses to close, so the key is gone
        ' while the form stays open.
        Assert.Equal({"設定を削除します。よろしいですか？", "設定を削除しました", "設定を終了します。よろしいですか？"},
            Click(form, "btn_Uninstall_Click", DialogResult.OK, DialogResult.OK, DialogResult.Cancel))
        Assert.Null(Registry.CurrentUser.OpenSubKey(KeyName))
        Assert.False(form.IsDisposed)
        form.Close()
    End Sub

    <Theory>
    <InlineData("btn_ViewStyle_Click", "txt_ViewStyle")>
    <InlineData("btn_ControlStyle_Click", "txt_ControlStyle")>
    <InlineData("btn_InputStyle_Click", "txt_InputStyle")>
    Public Sub BrowsePutsTheChosenProgramIntoItsFieldAndCancelKeepsIt(handler As String, box As String)
        ' A real empty app.exe gives the file dialog an existing file to accept.
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "emslideact-browse")
        IO.Directory.CreateDirectory(folder)
        Dim program As String = IO.Path.Combine(folder, "app.exe")
        IO.File.WriteAllText(program, "")
        Dim form As EmSlideActSetting.Form = Open()
        Dim shown As String = Nothing
        Using boxes As New MessageBoxes()
            ' The browse dialog is a modal form that is not a message box, so MessageBoxes hands
            ' it to OnDialog. Setting the name box and invoking the dialog's accept handler
            ' selects the file.
            boxes.OnDialog = Sub(dialog As System.Windows.Forms.Form)
                                 Dim types As ComboBox = CType(Field(dialog, "FileTypeSelector"), ComboBox)
                                 ' Records the dialog's type name and its file-type filter so the
                                 ' test can check them.
                                 shown = dialog.GetType().Name & " " & types.Text
                                 CType(Field(dialog, "FileNameDisplay"), TextBox).Text = program
                                 dialog.GetType().GetMethod("MenuAction_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(dialog, {dialog, EventArgs.Empty})
                             End Sub
            Click(form, handler)
            ' Browsing again and cancelling keeps the field.
            boxes.OnDialog = Sub(dialog As System.Windows.Forms.Form) dialog.GetType().GetMethod("MenuCancel_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(dialog, {dialog, EventArgs.Empty})
            ' The second browse is cancelled, so the field must still hold the program from the
            ' first browse.
            Click(form, handler)
        End Using
        Assert.Equal("OpenFileDialogPPC プログラム(*.exe)", shown)
        Assert.Equal(program, Text(form, box))
        form.Close()
    End Sub

    <Fact>
    Public Sub ErrorsAreShownAndLoggedWhenTheLogExists()
        Dim form As EmSlideActSetting.Form = Open()
        ' The log path comes from a form instance, which is closed before the log file is created.
        Dim log As String = IO.Path.Combine(form.GetAssemblyDirectory(), "errorlog.txt")
        form.Close()
        IO.File.WriteAllText(log, "")
        Try
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(KeyName)
                ' A byte array under Program0 makes opening fail, and the error box is answered
                ' OK.
                key.SetValue("Program0", New Byte() {1, 2})
            End Using
            Using boxes As New MessageBoxes(DialogResult.OK)
                Open().Close()
                Assert.Equal({"エラーが発生しました"}, boxes.Texts)
            End Using
            ' The logged text is read as Shift-JIS; it must end with the message and be longer
            ' than it, so something is written before the message.
            form.ErrorLog("ログ")
            Dim logged As String = IO.File.ReadAllText(log, System.Text.Encoding.GetEncoding("Shift-JIS"))
            Assert.EndsWith("ログ", logged)
            Assert.True(logged.Length > 2)
        Finally
            ' Deleting the log in Finally keeps a failed assertion from leaving the file behind.
            IO.File.Delete(log)
        End Try
    End Sub
End Class
