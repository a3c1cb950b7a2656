' Stand-in for the SolidWorks API (the host CAD program, which can't be had here): only the types and
' members that SwAddin calls. The menu items are kept with their callbacks, RemoveMenu takes them out,
' Frame answers from them, and the revision is the one the host was started with.

Namespace SolidWorks.Interop.sldworks

    Public Class SldWorks
        Private ReadOnly Revision As String

        ' メニュー項目 ("名前@親メニュー") とそのコールバック名
        Public ReadOnly MenuItems As New Dictionary(Of String, String)
        ' SetAddinCallbackInfo で渡されたコールバックのオブジェクト
        Public Callbacks As Object

        Public Sub New(ByVal Revision As String)
            Me.Revision = Revision
        End Sub

        Public Function RevisionNumber() As String
            Return Revision
        End Function

        Public Function SetAddinCallbackInfo(ByVal ModuleHandle As Integer, ByVal Callbacks As Object, ByVal Cookie As Integer) As Boolean
            Me.Callbacks = Callbacks
            Return True
        End Function

        Public Function AddMenuItem4(ByVal DocType As Integer, ByVal Cookie As Integer, ByVal MenuItem As String, ByVal Position As Integer, ByVal MenuCallback As String, ByVal MenuEnableMethod As String, ByVal HintString As String, ByVal BitmapFilePath As String) As Integer
            ' DocType, Position, the enable method, hint and bitmap are ignored here; SolidWorks
            ' uses the document type and position to decide where the item appears.
            MenuItems(MenuItem) = MenuCallback
            Return MenuItems.Count - 1
        End Function

        Public Function AddMenuItem3(ByVal DocType As Integer, ByVal Cookie As Integer, ByVal MenuItem As String, ByVal Position As Integer, ByVal MenuCallback As String, ByVal MenuEnableMethod As String, ByVal HintString As String, ByVal BitmapFilePath As String) As Integer
            Return AddMenuItem4(DocType, Cookie, MenuItem, Position, MenuCallback, MenuEnableMethod, HintString, BitmapFilePath)
        End Function

        Public Function RemoveMenu(ByVal DocType As Integer, ByVal MenuItem As String, ByVal CallbackFcnAndModule As String) As Boolean
            Return MenuItems.Remove(MenuItem)
        End Function

        Public Function Frame() As Frame
            Return New Frame(Me)
        End Function
    End Class

    Public Class Frame
        Private ReadOnly SwApp As SldWorks

        Friend Sub New(ByVal SwApp As SldWorks)
            Me.SwApp = SwApp
        End Sub

        Public Function GetSubMenuCount(ByVal DocType As Integer, ByVal MenuName As String) As Integer
            Return GetSubMenus(DocType, MenuName).Length
        End Function

        ' 項目 "X@menu" は menu のサブメニュー X
        Public Function GetSubMenus(ByVal DocType As Integer, ByVal MenuName As String) As Object
            Return SwApp.MenuItems.Keys.Where(Function(k) k.EndsWith("@" & MenuName)).Select(Function(k) k.Substring(0, k.Length - MenuName.Length - 1)).ToArray()
        End Function
    End Class

End Namespace

Namespace SolidWorks.Interop.swconst
    Public Enum swDocumentTypes_e
        swDocNONE = 0
    End Enum
End Namespace

Namespace SolidWorks.Interop.swpublished
    Public Interface SwAddin
        Function ConnectToSW(ByVal ThisSW As Object, ByVal Cookie As Integer) As Boolean
        Function DisconnectFromSW() As Boolean
    End Interface
End Namespace

Namespace SolidWorksTools
    <AttributeUsage(AttributeTargets.Class)>
    Public Class SwAddinAttribute
        Inherits Attribute
        Public Property Description As String
        Public Property Title As String
        Public Property LoadAtStartup As Boolean
    End Class
End Namespace
