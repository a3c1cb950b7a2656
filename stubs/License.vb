' Stand-in for the licence service, which can't be had here. It always refuses: no licence is ever
' granted, and nothing sets it to grant.

Public Module License

    '---------------------------------------------------------------------
    '--------　関数  :  LicCheck
    '--------　機能  :  ライセンスチェック
    '--------　戻り値:  False (ライセンスは取得できない)
    '--------　備考  :  
    '---------------------------------------------------------------------
    Public Function LicCheck(ByVal StartUp As Boolean) As Boolean
        Return False
    End Function

    '---------------------------------------------------------------------
    '--------　関数  :  Lkcheck
    '--------　機能  :  残期間表示
    '--------　戻り値:  
    '--------　備考  :  ライセンスが取得できない旨を表示
    '---------------------------------------------------------------------
    Public Sub Lkcheck()
        MsgBox("ライセンスの取得ができないため、残期間を表示できません。", MsgBoxStyle.Exclamation, "ＣＡＤ便利ツール")
    End Sub

    '---------------------------------------------------------------------
    '--------　関数  :  Henkyaku
    '--------　機能  :  ライセンス返却
    '--------　戻り値:  
    '--------　備考  :  ライセンスが取得できない旨を表示
    '---------------------------------------------------------------------
    Public Sub Henkyaku()
        MsgBox("ライセンスの取得ができないため、返却できません。", MsgBoxStyle.Exclamation, "ＣＡＤ便利ツール")
    End Sub

End Module
