''' <summary>
''' ファイル名禁則文字チェック画面
''' </summary>
Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Path the last folder and subfolder flag are read from in New and written back to on
    ''' FormClosed.
    ''' </summary>
    Private ReadOnly FormSettingFilePath As String
    Private ReadOnly ForbiddenChars As String = ""

    ''' <summary>
    ''' The anchors keep the text box stretching and the buttons pinned to the right edge when the
    ''' form is resized.
    ''' </summary>
    Friend WithEvents FolderTextBox As New TextBox With {.Location = New Point(100, 12), .Width = 370, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
    Friend WithEvents BrowseButton As New Button With {.Text = "参照...", .Location = New Point(480, 10), .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
    Friend WithEvents SubFolderCheckBox As New CheckBox With {.Text = "サブフォルダも含める", .Location = New Point(100, 40), .AutoSize = True}
    Friend WithEvents CheckButton As New Button With {.Text = "チェック", .Location = New Point(480, 38), .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
    ''' <summary>
    ''' The horizontal scroll bar is needed because each entry is a full path plus the found
    ''' characters, which can be wider than the box.
    ''' </summary>
    Friend WithEvents ResultListBox As New ListBox With {.Location = New Point(12, 70), .Size = New Size(543, 280), .HorizontalScrollbar = True, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
    Friend WithEvents CloseButton As New Button With {.Text = "閉じる", .Location = New Point(480, 360), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}

    '---------------------------------------------------------------------
    '--------　関数  :  New
    '--------　機能  :  画面作成・設定ファイル読込
    '--------　戻り値:  
    '--------　備考  :  禁則文字は SettingFilePath、前回のフォルダは FormSettingFilePath から
    '---------------------------------------------------------------------
    Public Sub New(ByVal SettingFilePath As String, ByVal FormSettingFilePath As String)
        ' Kept for MainForm_FormClosed, which saves to this same file.
        Me.FormSettingFilePath = FormSettingFilePath

        Text = "ファイル名禁則文字チェック"
        ClientSize = New Size(567, 395)
        Controls.AddRange({New Label With {.Text = "対象フォルダ", .Location = New Point(12, 15), .AutoSize = True},
                           FolderTextBox, BrowseButton, SubFolderCheckBox, CheckButton, ResultListBox, CloseButton})

        '禁則文字の読込
        Dim setting As SettingFile = Nothing
        ' A missing file and one that XMLDeserialize gives Nothing for both lead to the message
        ' below; the form still opens.
        If File.Exists(SettingFilePath) Then
            setting = XmlSerializeUtilityClass.XMLDeserialize(Of SettingFile)(SettingFilePath)
        End If
        ' Also catches a file that parses but has no ForbiddenChars element; ForbiddenChars then
        ' keeps its initial value.
        If setting Is Nothing OrElse setting.ForbiddenChars Is Nothing Then
            MsgBox("設定ファイルが読み込めません。" & vbCr & SettingFilePath, MsgBoxStyle.Exclamation, "ＣＡＤ便利ツール")
        Else
            ForbiddenChars = setting.ForbiddenChars
        End If

        '前回のフォルダ・サブフォルダ指定の読込
        If File.Exists(FormSettingFilePath) Then
            ' Unlike the setting file, a missing or unreadable form setting gives no message, and
            ' the controls keep their defaults.
            Dim formSetting As FormSettingFile = XmlSerializeUtilityClass.XMLDeserialize(Of FormSettingFile)(FormSettingFilePath)
            If formSetting IsNot Nothing Then
                FolderTextBox.Text = formSetting.FolderPath
                SubFolderCheckBox.Checked = formSetting.IncludeSubFolders
            End If
        End If
    End Sub

    '---------------------------------------------------------------------
    '--------　関数  :  BrowseButton_Click
    '--------　機能  :  フォルダ選択
    '--------　戻り値:  
    '--------　備考  :  
    '---------------------------------------------------------------------
    Private Sub BrowseButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BrowseButton.Click
        ' The dialog opens at the folder already typed, and the text box changes only on OK.
        Using dialog As New FolderBrowserDialog With {.SelectedPath = FolderTextBox.Text}
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                FolderTextBox.Text = dialog.SelectedPath
            End If
        End Using
    End Sub

    '---------------------------------------------------------------------
    '--------　関数  :  CheckButton_Click
    '--------　機能  :  禁則文字チェック
    '--------　戻り値:  
    '--------　備考  :  禁則文字を含むファイルを、含む文字とともに一覧に表示
    '---------------------------------------------------------------------
    Private Sub CheckButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CheckButton.Click
        ' Cleared first, so a failed folder check below also leaves no earlier result on show.
        ResultListBox.Items.Clear()
        Dim folder As String = FolderTextBox.Text.Trim()
        ' Because of the Trim, a blank-only entry such as "  " counts as empty.
        If folder = "" OrElse Not Directory.Exists(folder) Then
            MsgBox("対象フォルダを正しく指定してください。", MsgBoxStyle.Exclamation, "ＣＡＤ便利ツール")
            Exit Sub
        End If

        Dim searchOption As SearchOption = If(SubFolderCheckBox.Checked, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)
        For Each filePath As String In Directory.GetFiles(folder, "*", searchOption)
            ' Only the file name is tested, not its folders; Distinct keeps each character once,
            ' in first-seen order, so "c%&%d.txt" with % and & forbidden gives "%&".
            Dim found As String = String.Concat(Path.GetFileName(filePath).Where(Function(c) ForbiddenChars.IndexOf(c) >= 0).Distinct())
            If found <> "" Then
                ' Entry format is the full path, two spaces, then the found characters in
                ' brackets, such as "...\a#b.txt  [#]".
                ResultListBox.Items.Add(filePath & "  [" & found & "]")
            End If
        Next

        ' Shown only when nothing was listed, which includes a folder with no files at all.
        If ResultListBox.Items.Count = 0 Then
            MsgBox("禁則文字を含むファイル名はありません。", MsgBoxStyle.Information, "ＣＡＤ便利ツール")
        End If
    End Sub

    '---------------------------------------------------------------------
    '--------　関数  :  CloseButton_Click
    '--------　機能  :  閉じる
    '--------　戻り値:  
    '--------　備考  :  
    '---------------------------------------------------------------------
    Private Sub CloseButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CloseButton.Click
        Close()
    End Sub

    '---------------------------------------------------------------------
    '--------　関数  :  MainForm_FormClosed
    '--------　機能  :  フォルダ・サブフォルダ指定の保存
    '--------　戻り値:  
    '--------　備考  :  
    '---------------------------------------------------------------------
    Private Sub MainForm_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        ' Runs on every close, whether from CloseButton or the window itself, and saves the folder
        ' text as typed, untrimmed and unchecked.
        XmlSerializeUtilityClass.XMLSerialize(FormSettingFilePath, New FormSettingFile With {.FolderPath = FolderTextBox.Text, .IncludeSubFolders = SubFolderCheckBox.Checked})
    End Sub

End Class
