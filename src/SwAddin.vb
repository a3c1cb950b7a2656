' Connects the add-in to SolidWorks, registers it for discovery, and provides the menu callbacks.
' ConnectToSW stores the application object and cookie, then refuses to load unless the major
' revision is between 30 and 32 and LicCheck(True) succeeds. After that it adds the utility menu
' item, builds the two settings-file paths, and may add the two kit menu items. It uses the global
' flag g_AddinMenuSW to record whether it added those kit items, so DisconnectFromSW removes only
' what this add-in added. The RentaVel, PririmexLkcheck and PririmexLHenkyaku subs run when their
' menu items are clicked, because the menu calls name them as strings.
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swpublished
Imports System.Runtime.InteropServices
Imports SolidWorksTools


''' <summary>
''' RegisterFunction and UnregisterFunction read this Guid through t.GUID and use it, in braces, as
''' the registry key name for the add-in.
''' </summary>
<Guid("23CCF37C-A161-4FC7-BB8A-019E260915F6"), ComVisible(True)>
<SwAddinAttribute(
  Description:="RentaVel description",
  Title:="RentaVel",
  LoadAtStartup:=True
  )>
Public Class SwAddin
    Implements SolidWorks.Interop.swpublished.SwAddin

    ''' <summary>
    ''' Set from the object passed to ConnectToSW and released in DisconnectFromSW; every menu call
    ''' between the two goes through it.
    ''' </summary>
    Private WithEvents iSwApp As SldWorks
    Private addinID As Integer
    Private Const SettingFilename As String = "SettingFile.xml"
    Private Const FormSettingFilename As String = "FormSettingFile.xml"

    ''' <summary>
    ''' Both paths are empty until ConnectToSW fills them from the assembly's folder, and RentaVel
    ''' passes them to MainForm.
    ''' </summary>
    Private SettingFilePath As String
    Private FormSettingFilePath As String

#Region "Local Variables"
    Public ReadOnly Property SwApp As SldWorks
        Get
            Return iSwApp
        End Get
    End Property

#End Region

#Region "SolidWorks Registration"

    ''' <summary>
    ''' COM registration calls this hook, which writes the machine-wide entry that lists the add-in
    ''' and the per-user entry that controls loading at startup.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal t As Type)

#Region "Get Custom Attribute: SwAddinAttribute"
        Dim SWattr As SwAddinAttribute = Nothing
        ' The title, description and startup flag come from the SwAddinAttribute on this class; if
        ' the attribute is absent, SWattr stays Nothing and the first use below raises the
        ' NullReferenceException caught at the end.
        Dim aNames() = System.Attribute.GetCustomAttributes(GetType(SwAddin), GetType(SwAddinAttribute))
        If aNames.Length > 0 Then
            SWattr = CType(aNames(0), SwAddinAttribute)
        End If
#End Region

        Try
            Dim KeyM As Microsoft.Win32.RegistryKey
            Dim KeyU As Microsoft.Win32.RegistryKey
            Dim sKey As String

            KeyM = Microsoft.Win32.Registry.LocalMachine
            KeyU = Microsoft.Win32.Registry.CurrentUser

            sKey = "SOFTWARE\SolidWorks\Addins\{" & t.GUID.ToString & "}"
            Dim addinkey As Microsoft.Win32.RegistryKey = KeyM.CreateSubKey(sKey)
            ' Passing Nothing as the name sets the key's default value.
            addinkey.SetValue(Nothing, 0)

            addinkey.SetValue("Description", SWattr.Description)
            addinkey.SetValue("Title", SWattr.Title)

            sKey = "Software\SolidWorks\AddInsStartup\{" & t.GUID.ToString & "}"
            Dim userkey As Microsoft.Win32.RegistryKey = KeyU.CreateSubKey(sKey)
            ' The per-user value is written as a DWORD from the attribute's LoadAtStartup setting.
            userkey.SetValue(Nothing, SWattr.LoadAtStartup, Microsoft.Win32.RegistryValueKind.DWord)

        Catch nirEx As NullReferenceException
            Console.WriteLine("There was a problem registering this dll: SWattr is null.\n " & nirEx.Message)
            System.Windows.Forms.MessageBox.Show("There was a problem registering this dll: SWattr is null.\n" & nirEx.Message)
        Catch ex As Exception
            Console.WriteLine("There was a problem registering this dll: " & ex.Message)
            System.Windows.Forms.MessageBox.Show("There was a problem registering this dll: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' This deletes both keys created at registration; if a key does not exist, DeleteSubKey
    ''' throws, and the general handler reports the error.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal t As Type)
        Try
            Dim KeyM As Microsoft.Win32.RegistryKey
            Dim KeyU As Microsoft.Win32.RegistryKey
            Dim sKey As String

            KeyM = Microsoft.Win32.Registry.LocalMachine
            KeyU = Microsoft.Win32.Registry.CurrentUser

            sKey = "SOFTWARE\SolidWorks\Addins\{" & t.GUID.ToString() & "}"
            KeyM.DeleteSubKey(sKey)

            sKey = "Software\SolidWorks\AddInsStartup\{" & t.GUID.ToString() & "}"
            KeyU.DeleteSubKey(sKey)

        Catch nirEx As NullReferenceException
            Console.WriteLine("There was a problem unregistering this dll: SWattr is null.\n " & nirEx.Message)
            System.Windows.Forms.MessageBox.Show("There was a problem unregistering this dll: SWattr is null.\n" & nirEx.Message)
        Catch ex As Exception
            Console.WriteLine("There was a problem unregistering this dll: " & ex.Message)
            System.Windows.Forms.MessageBox.Show("There was a problem unregistering this dll: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "ISwAddin Implementation"

    ''' <summary>
    ''' The order matters: SetAddinCallbackInfo must run before any AddMenuItem call so the callback
    ''' names resolve to this instance's public subs. Each early Return False happens before any
    ''' menu item is added.
    ''' </summary>
    Public Function ConnectToSW(ByVal ThisSW As Object, ByVal Cookie As Integer) As Boolean Implements SolidWorks.Interop.swpublished.SwAddin.ConnectToSW


        iSwApp = CType(ThisSW, SldWorks)

        addinID = Cookie

        Dim LC_DATE As Date = CDate("2010/03/01") 'ライセンスチェック日付
        '----------------------------------------------------------------------------------------
        'ﾗｲｾﾝｽﾁｪｯｸ
        '----------------------------------------------------------------------------------------
        iSwApp.SetAddinCallbackInfo(0, Me, addinID)

        Dim RT As String = iSwApp.RevisionNumber
        ' Only the first two characters of RevisionNumber are used; for example, a revision of
        ' "31.2.0" gives Val("31") = 31, which passes the range check below.
        Dim revInt As Double = Val(Left(RT, 2))


        ' Any major revision outside 30 to 32 rejects the connection.
        If (revInt < 30 Or revInt > 32) Then
            Dim LC_CHK_DATE As String '前回ライセンスチェック日付
            'ツール起動チェック
            Dim PririmexCMNKey As Microsoft.Win32.RegistryKey
            PririmexCMNKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010", True)
            If PririmexCMNKey Is Nothing = False Then
                ' The "99" value holds the time of the last rejection; if it is missing, the
                ' current time is used, so the difference below is near zero and the message is
                ' shown.
                LC_CHK_DATE = PririmexCMNKey.GetValue("99", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))

                LC_DATE = CDate(LC_CHK_DATE)
                Dim LC_SA As TimeSpan = CDate(Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss")) - LC_DATE

                ' If the last rejection was between 0.5 and 30 seconds ago (for example, 10
                ' seconds), the add-in refuses silently, so repeated load attempts show the
                ' message only once.
                If LC_SA.TotalSeconds >= 0.5 And LC_SA.TotalSeconds <= 30 Then
                    PririmexCMNKey.Close()
                    Return False
                End If
            End If
            Dim strMsg As String = "現在、使用中のツールはSolidWorks2024対応版です。" & vbCr & vbCr
            ' Revision 33 gets its own message text; every other rejected revision gets the
            ' generic one.
            If revInt = 33 Then
                strMsg = strMsg & "SolidWorks2025は、未対応バージョンのため、組込を中止します。"
            Else
                strMsg = strMsg & "未対応バージョンのため、組込を中止します。"
            End If

            MsgBox(strMsg, MsgBoxStyle.Exclamation, "ＣＡＤ便利ツール")
            'レジストリ書き込み
            If PririmexCMNKey Is Nothing = False Then
                ' The rejection time is stored here, creating the key if needed, and the 30-second
                ' check above reads it.
                PririmexCMNKey.SetValue("99", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                PririmexCMNKey.Close()
            Else
                Dim NwKey As Microsoft.Win32.RegistryKey
                NwKey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\CKIT\BTKIT0010100SWCK2010")
                NwKey.SetValue("99", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                NwKey.Close()
            End If
            Return False
        End If
        '================================================
        ' License Check
        '================================================
        If LicCheck(True) = False Then
            ' When the license check fails, the connection is refused with no menus added.
            Return False
        End If

        ' The text after "@" is the parent menu. Callback "RentaVel" is the Sub of that name.
        iSwApp.AddMenuItem4(0, addinID, "ファイル名禁則文字チェック@ﾕｰﾃｨﾘﾃｨ", 0, "RentaVel", "", "ファイル名禁則文字チェック", "")

        ' The settings files are expected next to the add-in DLL.
        Dim currentPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        SettingFilePath = currentPath + "\" + SettingFilename
        FormSettingFilePath = currentPath + "\" + FormSettingFilename

        Dim COMMON_KEY As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010", True)
        Dim ADDIN_LIST As String = COMMON_KEY.GetValue("30", "")
        ' Value "30" stores the menu caption and the DLL path joined by a comma; it is rewritten
        ' only when the stored text differs.
        If ADDIN_LIST <> "ファイル名禁則文字チェック," + My.Application.Info.DirectoryPath + "\RentaVel.dll" Then
            COMMON_KEY.SetValue("30", "ファイル名禁則文字チェック," + My.Application.Info.DirectoryPath + "\RentaVel.dll")
        End If
        ' A value of 1 means this add-in will add the kit menu items; either check below can clear
        ' it.
        g_AddinMenuSW = 1
        Dim kitSubMenuCount As Integer, i As Integer
        kitSubMenuCount = iSwApp.Frame.GetSubMenuCount(swDocumentTypes_e.swDocNONE, "ｺﾚｸｼｮﾝｷｯﾄ")
        If kitSubMenuCount > 0 Then
            Dim KitMenuSubName As Object = iSwApp.Frame.GetSubMenus(swDocumentTypes_e.swDocNONE, "ｺﾚｸｼｮﾝｷｯﾄ")
            For i = 0 To kitSubMenuCount - 1 Step 1
                ' If the kit submenu already contains this item, it came from elsewhere, so the
                ' add-in skips adding it again.
                If KitMenuSubName(i) = "ライセンス返却" Then
                    g_AddinMenuSW = 0
                    Exit For
                End If
            Next
        End If

        If g_AddinMenuSW = 1 Then
            Dim sKeyName As String
            sKeyName = COMMON_KEY.GetValue("06", "")
            ' An empty "06" value means no kit folder is recorded, so the items are added
            ' unconditionally.
            If (sKeyName = "") Then
                iSwApp.AddMenuItem3(0, addinID, "ライセンス返却@ｺﾚｸｼｮﾝｷｯﾄ", -1, "PririmexLHenkyaku", "", "コレクションキットツール", "")
                iSwApp.AddMenuItem3(0, addinID, "残期間表示@ｺﾚｸｼｮﾝｷｯﾄ", -1, "PririmexLkcheck", "", "コレクションキットツール", "")
            Else
                ' If the folder in value "06" holds PririmexSWCKit.dll, this add-in does not add
                ' the kit items.
                If Dir(sKeyName & "\PririmexSWCKit.dll") = "" Then
                    iSwApp.AddMenuItem3(0, addinID, "ライセンス返却@ｺﾚｸｼｮﾝｷｯﾄ", -1, "PririmexLHenkyaku", "", "コレクションキットツール", "")
                    iSwApp.AddMenuItem3(0, addinID, "残期間表示@ｺﾚｸｼｮﾝｷｯﾄ", -1, "PririmexLkcheck", "", "コレクションキットツール", "")
                Else
                    g_AddinMenuSW = 0
                End If
            End If
        End If
        ' The key stays open through the menu checks because value "06" is read from it.
        COMMON_KEY.Close()
        Return True
    End Function

    ''' <summary>
    ''' This removes the utility menu item, then removes the kit items only when g_AddinMenuSW is
    ''' still 1.
    ''' </summary>
    Public Function DisconnectFromSW() As Boolean Implements SolidWorks.Interop.swpublished.SwAddin.DisconnectFromSW
        iSwApp.RemoveMenu(0, "ファイル名禁則文字チェック@ﾕｰﾃｨﾘﾃｨ", "")

        If g_AddinMenuSW = 1 Then
            Dim sKeyName As String
            Dim PririmexCMNKey As Microsoft.Win32.RegistryKey
            PririmexCMNKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010", True)
            sKeyName = PririmexCMNKey.GetValue("06", "")
            PririmexCMNKey.Close()
            ' This repeats the DLL check made on connect. When it matches, the kit items are left
            ' in place.
            If sKeyName <> "" Then
                ' The same DLL test as on connect runs again, so if the DLL has appeared since
                ' loading, the kit items are left in place.
                If Dir(sKeyName & "\PririmexSWCKit.dll") <> "" Then
                    g_AddinMenuSW = 0
                End If
            End If
            If g_AddinMenuSW = 1 Then
                iSwApp.RemoveMenu(0, "ライセンス返却@ｺﾚｸｼｮﾝｷｯﾄ", "")
                iSwApp.RemoveMenu(0, "残期間表示@ｺﾚｸｼｮﾝｷｯﾄ", "")
            End If
        End If
        '--- added iSwApp Release pattern rev. 1
        Marshal.ReleaseComObject(iSwApp)
        ' Releasing the COM reference and collecting twice, with finalizers in between, drops the
        ' runtime wrappers so SolidWorks can unload the add-in.
        iSwApp = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        '---
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Return True
    End Function


#End Region


    '---------------------------------------------------------------------
    '--------　関数  :  RentaVel
    '--------　機能  :  実行
    '--------　戻り値:  
    '--------　備考  :  
    '---------------------------------------------------------------------
    Public Sub RentaVel()
        'ライセンスチェック
        If LicCheck(False) = False Then
            ' The license check runs on every click, not only on connect.
            MsgBox("ライセンスの取得ができないため実行できません。", MsgBoxStyle.Exclamation, "ＣＡＤ便利ツール")
            Exit Sub
        End If

        ' The form is shown modally and disposed by Using once it closes.
        Using dialog As MainForm = New MainForm(SettingFilePath, FormSettingFilePath)
            dialog.ShowDialog()
        End Using
    End Sub


    '---------------------------------------------------------------------
    '--------　関数  :  PririmexLkcheck
    '--------　機能  :  残期間表示
    '--------　戻り値:  
    '--------　備考  :  2024/07/15 新規

    '---------------------------------------------------------------------
    Public Sub PririmexLkcheck()
        ' This is the callback named "PririmexLkcheck" in the kit menu item; it only forwards to
        ' Lkcheck.
        Lkcheck()
    End Sub


    '---------------------------------------------------------------------
    '--------　関数  :  PririmexLHenkyaku
    '--------　機能  :  ライセンス返却
    '--------　戻り値:  
    '--------　備考  :  2024/07/18 新規

    '---------------------------------------------------------------------
    Public Sub PririmexLHenkyaku()
        ' This is the callback named "PririmexLHenkyaku" in the kit menu item; it only forwards to
        ' Henkyaku.
        Henkyaku()
    End Sub

End Class
