' Message boxes and the registry are shared: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' SwAddin as SolidWorks (and regasm) call it; the licence stand-in always refuses.
Public Class SwAddinTests
    ''' <summary>
    ''' Current-user key that ConnectToSW writes a value "99" into when it refuses a revision.
    ''' </summary>
    Private Const CkitKey As String = "Software\CKIT\BTKIT0010100SWCK2010"

    <Fact>
    Public Sub RegisterWritesBothKeysAndUnregisterRemovesThem()
        Dim t As Type = GetType(SwAddin)
        ' Both keys are named by the add-in type's GUID, one under the local machine and one under
        ' the current user.
        Dim machineKey As String = "SOFTWARE\SolidWorks\Addins\{" & t.GUID.ToString() & "}"
        Dim userKey As String = "Software\SolidWorks\AddInsStartup\{" & t.GUID.ToString() & "}"

        Assert.Empty(MessageBoxes.Answer(Sub() SwAddin.RegisterFunction(t)))
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(machineKey)
            ' The default value is 0 in the machine key and 1 in the user key.
            Assert.Equal(0, key.GetValue(Nothing))
            Assert.Equal("RentaVel description", key.GetValue("Description"))
            Assert.Equal("RentaVel", key.GetValue("Title"))
        End Using
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(userKey)
            Assert.Equal(1, key.GetValue(Nothing))
        End Using

        Assert.Empty(MessageBoxes.Answer(Sub() SwAddin.UnregisterFunction(t)))
        Assert.Null(Registry.LocalMachine.OpenSubKey(machineKey))
        Assert.Null(Registry.CurrentUser.OpenSubKey(userKey))

        ' A key that is not there reaches the general Catch.
        Dim shown As String = Assert.Single(MessageBoxes.Answer(Sub() SwAddin.UnregisterFunction(t)))
        ' The second unregister finds no keys; the message has an empty title before the colon.
        Assert.StartsWith(": There was a problem unregistering this dll: ", shown)
        Assert.DoesNotContain("SWattr", shown)
    End Sub

    <Fact>
    Public Sub UnsupportedRevisionIsRefusedWithOneMessageAndARepeatSilently()
        ' Deleted first, so the first refusal below shows its message however earlier runs left
        ' the registry.
        Registry.CurrentUser.DeleteSubKeyTree(CkitKey, False)
        Dim loaded As Boolean = True

        Dim shown As String = Assert.Single(MessageBoxes.Answer(Sub() loaded = New SwAddin().ConnectToSW(New SldWorks("33.0.0"), 1)))
        Assert.False(loaded)
        Assert.Equal("ＣＡＤ便利ツール: 現在、使用中のツールはSolidWorks2024対応版です。" & vbCr & vbCr & "SolidWorks2025は、未対応バージョンのため、組込を中止します。", shown)
        Assert.NotNull(Registry.CurrentUser.OpenSubKey(CkitKey).GetValue("99"))

        ' After more than a second, a second connect at the same revision still refuses but shows
        ' nothing.
        Threading.Thread.Sleep(1100)
        loaded = True
        Assert.Empty(MessageBoxes.Answer(Sub() loaded = New SwAddin().ConnectToSW(New SldWorks("33.0.0"), 1)))
        Assert.False(loaded)
    End Sub

    <Fact>
    Public Sub SupportedRevisionIsRefusedByTheLicenceWithoutMenuItems()
        Dim swApp As New SldWorks("31.0.0")
        Dim loaded As Boolean = True

        ' The revision passes, the licence stub refuses, and ConnectToSW returns False silently
        ' without adding menu items.
        Assert.Empty(MessageBoxes.Answer(Sub() loaded = New SwAddin().ConnectToSW(swApp, 1)))
        Assert.False(loaded)
        Assert.Empty(swApp.MenuItems)
    End Sub

    <Theory>
    <InlineData("RentaVel", "ライセンスの取得ができないため実行できません。")>
    <InlineData("PririmexLkcheck", "ライセンスの取得ができないため、残期間を表示できません。")>
    <InlineData("PririmexLHenkyaku", "ライセンスの取得ができないため、返却できません。")>
    Public Sub MenuCallbacksEndInTheLicenceRefusal(ByVal callback As String, ByVal message As String)
        Dim addin As New SwAddin()

        ' Each callback is called by name, as the host would from a menu, and ends in exactly one
        ' licence message.
        Assert.Equal({"ＣＡＤ便利ツール: " & message}, MessageBoxes.Answer(Sub() CallByName(addin, callback, CallType.Method)))
    End Sub

End Class
