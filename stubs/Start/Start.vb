' Stand-in for SolidWorks (and for regasm), which can't be had here: a console program that does the
' host's part and no more.
'   /regserver, /unregserver  call the add-in's ComRegisterFunction / ComUnregisterFunction with its type.
'   REVISION [MENU ITEM]      connect the add-in to a SolidWorks stand-in of that revision, print whether it
'                             loaded and its menu items, click the named item, then disconnect it.
' Each message box is printed and answered OK (MessageBoxes.vb).

Module Start

    Sub Main(ByVal args As String())
        If args.Length = 0 Then
            Console.WriteLine("Start.exe /regserver | /unregserver | REVISION [MENU ITEM]")
            Return
        End If
        For Each shown As String In MessageBoxes.Answer(Sub() Run(args))
            Console.WriteLine("message box " & shown.Replace(vbCr, " "))
        Next
    End Sub

    Sub Run(ByVal args As String())
        Dim addinType As Type = GetType(RentaVel.SwAddin)
        If args(0) = "/regserver" OrElse args(0) = "/unregserver" Then
            Dim attributeType As Type = If(args(0) = "/regserver", GetType(ComRegisterFunctionAttribute), GetType(ComUnregisterFunctionAttribute))
            addinType.GetMethods().First(Function(m) m.IsDefined(attributeType, False)).Invoke(Nothing, {addinType})
            Console.WriteLine(args(0) & ": {" & addinType.GUID.ToString() & "}")
            Return
        End If

        Dim swApp As New SolidWorks.Interop.sldworks.SldWorks(args(0))
        Dim addin As New RentaVel.SwAddin()
        Dim loaded As Boolean = addin.ConnectToSW(swApp, 1)
        Console.WriteLine(If(loaded, "loaded", "not loaded") & " at revision " & args(0))
        For Each item As KeyValuePair(Of String, String) In swApp.MenuItems
            Console.WriteLine("menu item: " & item.Key & " -> " & item.Value)
        Next
        If loaded Then
            If args.Length > 1 Then
                CallByName(swApp.Callbacks, swApp.MenuItems(args(1)), CallType.Method)
            End If
            addin.DisconnectFromSW()
        End If
    End Sub

End Module
