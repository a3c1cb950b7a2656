Module AddinModule
    ' コレクションキットのメニュー (ライセンス返却・残期間表示) をこのアドインが追加したか (1: 追加した)
    Public g_AddinMenuSW As Integer
End Module
