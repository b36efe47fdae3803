' Stand-in for SolidWorks (a CAD system, not rebuilt here): the application object with the
' members the add-in calls, plus a constructor and a settable ActiveDoc so a test or host can
' make a part the active document.
Namespace SolidWorks.Interop.sldworks

    Public Class SldWorks
        Private ReadOnly Revision As String
        Private ReadOnly Menu As New Frame
        Private CallbackTarget As Object

        Public Sub New(revision As String)
            Me.Revision = revision
        End Sub

        Public Property ActiveDoc As Object

        Public Function RevisionNumber() As String
            Return Revision
        End Function

        ' Keeps the object whose public methods the menu items' callback names name.
        Public Function SetAddinCallbackInfo(moduleHandle As Integer, callbacks As Object, cookie As Integer) As Boolean
            CallbackTarget = callbacks
            Return True
        End Function

        Public Function AddMenuItem4(docType As Integer, cookie As Integer, menuItem As String, position As Integer,
                                     callback As String, enable As String, hint As String, bitmap As String) As Integer
            Return Menu.Add(docType, menuItem, callback)
        End Function

        Public Function AddMenuItem3(docType As Integer, cookie As Integer, menuItem As String, position As Integer,
                                     callback As String, enable As String, hint As String, bitmap As String) As Integer
            Return Menu.Add(docType, menuItem, callback)
        End Function

        Public Function Frame() As Frame
            Return Menu
        End Function

        Public Function RemoveMenu(docType As Integer, menuItem As String, callback As String) As Boolean
            Return Menu.Remove(docType, menuItem)
        End Function
    End Class

    ''' <summary>The menus: items per document type and submenu, with their callback names.</summary>
    Public Class Frame
        Private ReadOnly Items As New List(Of String())

        ' menuItem is "item@submenu"; an empty item name only creates the submenu.
        Friend Function Add(docType As Integer, menuItem As String, callback As String) As Integer
            Dim parts = menuItem.Split("@"c)
            If parts(0).Length = 0 Then Return 0
            Items.Add({CStr(docType), parts(1), parts(0), callback})
            Return Items.Count
        End Function

        Friend Function Remove(docType As Integer, menuItem As String) As Boolean
            Dim parts = menuItem.Split("@"c)
            Return Items.RemoveAll(Function(i) i(0) = CStr(docType) AndAlso i(1) = parts(1) AndAlso i(2) = parts(0)) > 0
        End Function

        Public Function GetSubMenus(docType As Integer, subMenu As String) As Object
            Return Items.Where(Function(i) i(0) = CStr(docType) AndAlso i(1) = subMenu).Select(Function(i) i(2)).ToArray()
        End Function

        Public Function GetSubMenuCount(docType As Integer, subMenu As String) As Integer
            Return DirectCast(GetSubMenus(docType, subMenu), String()).Length
        End Function
    End Class

End Namespace
