''' <summary>
''' 設定ファイル (SettingFile.xml)
''' </summary>
Public Class SettingFile
    ''' <summary>ファイル名に使えない文字 (1文字ずつ)</summary>
    Public ForbiddenChars As String
End Class

''' <summary>
''' 画面設定ファイル (FormSettingFile.xml)
''' </summary>
Public Class FormSettingFile
    ''' <summary>前回の対象フォルダ</summary>
    Public FolderPath As String
    ''' <summary>サブフォルダも含めるか</summary>
    Public IncludeSubFolders As Boolean
End Class
