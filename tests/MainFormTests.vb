' MainForm lies behind the licence, so it is created directly, with the SettingFile.xml that ships.
Public Class MainFormTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder with a Japanese name; Dispose deletes it with
    ''' everything in it.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "禁則テスト" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The setting file copied next to the test assembly; the expected results need its list to
    ''' hold #, %, &amp;, the full-width space and ~.
    ''' </summary>
    Private ReadOnly SettingFilePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SettingFile.xml")
    ''' <summary>
    ''' Inside the test folder, so the saved form setting is deleted with it and no test sees
    ''' another's.
    ''' </summary>
    Private ReadOnly FormSettingFilePath As String = Path.Combine(Folder, "FormSettingFile.xml")

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Folder, "sub"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    Private Function Check(ByVal form As MainForm) As List(Of String)
        ' The click runs inside Answer, so each message box is recorded and closed instead of
        ' blocking; an empty list means none appeared.
        Return MessageBoxes.Answer(Sub() form.CheckButton.PerformClick())
    End Function

    Private Function Listed(ByVal form As MainForm) As String()
        ' Sorted because Directory.GetFiles gives no set order.
        Return form.ResultListBox.Items.Cast(Of String)().OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Public Sub CheckListsJustTheBadNamesWithAndWithoutSubfolders()
        For Each name As String In {"good.txt", "a#b.txt", "c%&%d.txt", "e　f.txt", "sub/ok.txt", "sub/g~h.txt"}
            File.WriteAllText(Path.Combine(Folder, name), "")
        Next
        Using form As New MainForm(SettingFilePath, FormSettingFilePath)
            ' Shown so that PerformClick, which does nothing on a button that cannot be selected,
            ' really clicks.
            form.Show()
            form.FolderTextBox.Text = Folder

            Assert.Empty(Check(form))
            ' % is listed once for "c%&%d.txt", and sub/g~h.txt stays out until subfolders are
            ' included.
            Assert.Equal({Path.Combine(Folder, "a#b.txt") & "  [#]", Path.Combine(Folder, "c%&%d.txt") & "  [%&]", Path.Combine(Folder, "e　f.txt") & "  [　]"}, Listed(form))

            form.SubFolderCheckBox.Checked = True
            Assert.Empty(Check(form))
            Assert.Contains(Path.Combine(Folder, "sub", "g~h.txt") & "  [~]", Listed(form))
            ' Three top-level names plus sub/g~h.txt; good.txt and sub/ok.txt never appear.
            Assert.Equal(4, Listed(form).Length)
        End Using
    End Sub

    <Fact>
    Public Sub CheckGivesAMessageForABadFolderAndForNoMatch()
        File.WriteAllText(Path.Combine(Folder, "good.txt"), "")
        Using form As New MainForm(SettingFilePath, FormSettingFilePath)
            form.Show()
            ' A leftover entry shows that a failed check still clears the list.
            form.ResultListBox.Items.Add("前回の結果")

            For Each bad As String In {"  ", Path.Combine(Folder, "none")}
                form.FolderTextBox.Text = bad
                Assert.Equal({"ＣＡＤ便利ツール: 対象フォルダを正しく指定してください。"}, Check(form))
                Assert.Empty(form.ResultListBox.Items)
            Next

            form.FolderTextBox.Text = Folder
            ' good.txt has no forbidden characters, so the only box is the no-match message.
            Assert.Equal({"ＣＡＤ便利ツール: 禁則文字を含むファイル名はありません。"}, Check(form))
        End Using
    End Sub

    <Fact>
    Public Sub ClosingSavesTheFolderInShiftJisForTheNextForm()
        Using form As New MainForm(SettingFilePath, FormSettingFilePath)
            form.Show()
            form.FolderTextBox.Text = Folder
            form.SubFolderCheckBox.Checked = True
            ' Close raises FormClosed, which writes the file before Using disposes the form.
            form.Close()
        End Using
        Assert.Contains("<FolderPath>" & Folder & "</FolderPath>", File.ReadAllText(FormSettingFilePath, Encoding.GetEncoding("shift_jis")))

        Using form As New MainForm(SettingFilePath, FormSettingFilePath)
            ' The second form is never shown; New alone restores both values.
            Assert.Equal(Folder, form.FolderTextBox.Text)
            Assert.True(form.SubFolderCheckBox.Checked)
        End Using
    End Sub

    <Fact>
    Public Sub MalformedSettingFileGivesNothingAndAMessage()
        Dim malformed As String = Path.Combine(Folder, "SettingFile.xml")
        File.WriteAllText(malformed, "<SettingFile><ForbiddenChars>#")

        Assert.Null(XmlSerializeUtilityClass.XMLDeserialize(Of SettingFile)(malformed))
        ' The form is only constructed and disposed; the message carries the file path after a
        ' carriage return.
        Assert.Equal({"ＣＡＤ便利ツール: 設定ファイルが読み込めません。" & vbCr & malformed}, MessageBoxes.Answer(Sub() Call New MainForm(malformed, FormSettingFilePath).Dispose()))
    End Sub

End Class
