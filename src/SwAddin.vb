' Acts as the SolidWorks add-in entry point. COM registration writes and removes the registry keys
' SolidWorks reads to list and auto-load the add-in, and ConnectToSW runs each time SolidWorks
' loads it. Connection is refused for unsupported major versions or a failed license check;
' otherwise a part-document menu item and, once, a shared license submenu are added. Menu
' callbacks are routed by method name back to this instance, and SWFtDmRename makes sure the
' active document is saved before it opens the rename dialog.
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports System
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports SolidWorksTools
Imports SolidWorksTools.File


<Guid("6A2929E9-F59A-46A9-A60C-98A9FCD521A1"), ComVisible(True)>
<SwAddin(
     Description:="PriviMex description",
     Title:="PriviMex",
     LoadAtStartup:=True
     )>
Public Class SwAddin
    Implements SolidWorks.Interop.swpublished.SwAddin

    Private Const DLLNAME As String = "PriviMex.dll"
    Private Const REGNUM As String = "R07"
    Public Const TOOLNAME As String = "フィーチャー名寸法名一括変更ツール"
    Private WithEvents iSwApp As SolidWorks.Interop.sldworks.SldWorks
    Private addinID As Integer
    Public ReadOnly Property SwApp As SolidWorks.Interop.sldworks.SldWorks
        Get
            Return iSwApp
        End Get
    End Property

#Region "registry"
    ''' <summary>
    ''' регистрация dll в solidworks 
    ''' </summary>
    ''' <param name="t"></param>
    ''' <remarks></remarks>
    <ComRegisterFunction>
    Public Shared Sub RegisterFunction(t As Type)
        ' Reads the SwAddin attribute on this class; if it is absent, SWattr stays Nothing and its
        ' first use below raises the NullReferenceException that the first Catch handles.
        Dim attributes As Object() = System.Attribute.GetCustomAttributes(GetType(SwAddin), GetType(SwAddinAttribute))
        Dim SWattr As SwAddinAttribute = Nothing

        If attributes.Length > 0 Then
            SWattr = CType(attributes(0), SwAddinAttribute)
        End If

        Try

            ' Add COM Registry Entries 
            Dim regKey As RegistryKey = Registry.LocalMachine

            Dim UserRegkey = Registry.CurrentUser

            Dim guid As String = t.GUID.ToString()
            Dim keyname As String = "SOFTWARE\SolidWorks\Addins\{" & guid & "}"

            ' The key under HKEY_LOCAL_MACHINE, named by the class GUID in braces, is what lists
            ' the add-in in SolidWorks; writing it needs administrator rights, and any failure is
            ' only reported, not rethrown.
            Dim addinkey As RegistryKey = regKey.CreateSubKey(keyname)
            addinkey.SetValue(Nothing, 0)
            addinkey.SetValue("Description", SWattr.Description)
            addinkey.SetValue("Title", SWattr.Title)
            addinkey.Close()

            ' Add Registry Entries to HKEY_CURRENT_USER to specify Load at Startup
            keyname = "Software\SolidWorks\AddInsStartup\{" & guid & "}"
            Dim addinStartupkey As RegistryKey = UserRegkey.CreateSubKey(keyname)
            addinStartupkey.SetValue(Nothing, SWattr.LoadAtStartup, RegistryValueKind.DWord)
            addinStartupkey.Close()
        Catch nll As NullReferenceException
            System.Console.WriteLine("There was a problem registering this dll: SWattr is null.\n " & nll.Message)
            MessageBox.Show("There was a problem registering this dll: SWattr is null.\n" & nll.Message)
        Catch e As Exception
            System.Console.WriteLine("There was a problem registering this dll: " & e.Message)
            MessageBox.Show("There was a problem registering this dll: " & e.Message)
        End Try

    End Sub

    ''' <summary>
    ''' удаление информация о dll из реестра solidworks 
    ''' </summary>
    ''' <param name="t"></param>
    ''' <remarks></remarks>
    <ComUnregisterFunction>
    Public Shared Sub UnregisterFunction(t As Type)
        Try
            Dim regKey As RegistryKey = Registry.LocalMachine

            Dim UserRegkey = Registry.CurrentUser

            Dim guid As String = t.GUID.ToString()
            Dim keyname As String = "SOFTWARE\SolidWorks\Addins\{" & guid & "}"
            ' DeleteSubKey throws when the key is missing, so unregistering an add-in that was
            ' never registered ends in the general Catch with a message box.
            regKey.DeleteSubKey(keyname)

            ' Remove Registry Entries to HKEY_CURRENT_USER to specify Load at Startup
            keyname = "Software\SolidWorks\AddInsStartup\{" & guid & "}"
            UserRegkey.DeleteSubKey(keyname)


        Catch nll As NullReferenceException
            Console.WriteLine("There was a problem unregistering this dll: SWattr is null.\n " & nll.Message)
            MessageBox.Show("There was a problem unregistering this dll: SWattr is null.\n" & nll.Message)

        Catch e As Exception
            Console.WriteLine("There was a problem unregistering this dll: " & e.Message)
            MessageBox.Show("There was a problem unregistering this dll: " & e.Message)
        End Try
    End Sub

#End Region

#Region "SolidWorks Tools Addin"

    Public Function ConnectToSW(ThisSW As Object, Cookie As Integer) As Boolean Implements SolidWorks.Interop.swpublished.SwAddin.ConnectToSW

        Dim SW_Ver As Double
        Dim SW_Ser As String
        Dim ClockDate As DateTime = DefautDate
        Ckit.swApplication = CType(ThisSW, SldWorks)
        iSwApp = CType(ThisSW, SolidWorks.Interop.sldworks.SldWorks)
        addinID = Cookie

        ' Registering Me as the callback object lets the callback strings in the menu items below,
        ' such as SWFtDmRename, be invoked as public methods of this instance.
        iSwApp.SetAddinCallbackInfo(0, Me, addinID)

        'SolidWorksバージョンチェック 
        SW_Ver = Val(Left(iSwApp.RevisionNumber(), 2))
        ' The major version is the first two characters of RevisionNumber, so a revision starting
        ' with 32 gives 32 and passes; only 31 to 33 are accepted, and 34 gets its own rejection
        ' text.
        If SW_Ver < 31 Or SW_Ver > 33 Then
            Dim ClkDateD As TimeSpan
            Dim key As RegistryKey
            key = Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010", True)

            If (key IsNot Nothing) Then
                ' The last rejection time is kept as text under value 99; when it is missing, the
                ' current time is the default, which makes the gap zero so the message is shown.
                ClockDate = CDate(CStr(key.GetValue("99", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))))
                ClkDateD = CDate(Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss")) - ClockDate
                ' A rejection between 0.5 and 30 seconds after the recorded one returns False
                ' without a message; for example, a stored 10:00:00 and a current 10:00:12 give 12
                ' seconds and no message.
                If ClkDateD.TotalSeconds >= 0.5 And ClkDateD.TotalSeconds <= 30 Then
                    key.Close()
                    ConnectToSW = False
                    Exit Function
                End If
            End If

            SW_Ser = "現在、使用中のツールはSolidWorks2025対応版です。" & vbCr & vbCr
            If SW_Ver = 34 Then
                SW_Ser = SW_Ser & "SolidWorks2026は、未対応バージョンのため、組込を中止します。"
            Else
                SW_Ser = SW_Ser & "未対応バージョンのため、組込を中止します。"
            End If
            MsgBox(SW_Ser, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "ＣＡＤ便利ツール")
            ' The rejection time is recorded either way, and the key is created on first use, so
            ' the next load can measure the gap above.
            If key IsNot Nothing Then
                key.SetValue("99", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                key.Close()
            Else
                Dim _key As Microsoft.Win32.RegistryKey
                _key = Registry.CurrentUser.CreateSubKey("Software\CKIT\BTKIT0010100SWCK2010")
                _key.SetValue("99", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                _key.Close()

            End If
            ConnectToSW = False
            Exit Function
        End If

        ' The license check runs only after the version gate, and a False result refuses the
        ' connection before any menu is added.
        If Not MTimeCheck.LicCheck(True) Then
            ConnectToSW = False
            Exit Function
        End If
        Dim MenuColl As Object
        Dim MenuCnt As Integer

        '専用メニューを作る
        iSwApp.AddMenuItem4(swDocumentTypes_e.swDocPART, addinID, "フィーチャー名寸法名一括変更ツール@コレクションキットR", 0, "SWFtDmRename", "", TOOLNAME, "")
        ' A value of 1 means this add-in must create the shared submenu entries; the scan below
        ' resets it to 0 when a license-return item already exists there.
        Ckit.g_AddinMenuSW = 1

        ' メニュー登録を行うコマンドをSwAddinから呼び出す
        MenuCnt = iSwApp.Frame.GetSubMenuCount(swDocumentTypes_e.swDocNONE, "コレクションキットR")

        If MenuCnt > 0 Then
            MenuColl = iSwApp.Frame.GetSubMenus(swDocumentTypes_e.swDocNONE, "コレクションキットR")
            For i = 0 To MenuCnt - 1
                ' MenuColl is late-bound, so each element is compared as a caption; a match means
                ' the shared entries already exist and are not added a second time.
                If MenuColl(i) = "ライセンス返却" Then
                    Ckit.g_AddinMenuSW = 0
                    Exit For
                End If
            Next
        End If

        If Ckit.g_AddinMenuSW = 1 Then
            iSwApp.AddMenuItem3(swDocumentTypes_e.swDocNONE, addinID, "@コレクションキットR", -1, "", "", "コレクションキットR", "")
            iSwApp.AddMenuItem3(swDocumentTypes_e.swDocNONE, addinID, "ライセンス返却@コレクションキットR", -1, "PririmexLHenkyaku", "", "コレクションキットR", "")
            iSwApp.AddMenuItem3(swDocumentTypes_e.swDocNONE, addinID, "残期間表示@コレクションキットR", -1, "PririmexLkcheck", "", "コレクションキットR", "")
        End If


        ConnectToSW = True

    End Function

    Public Function DisconnectFromSW() As Boolean Implements SolidWorks.Interop.swpublished.SwAddin.DisconnectFromSW
        ' Removes the part-document item added in ConnectToSW and releases the COM reference; the
        ' repeated collect-and-finalize passes let objects freed by the first pass's finalizers be
        ' collected before SolidWorks unloads the add-in.
        iSwApp.RemoveMenu(swDocumentTypes_e.swDocPART, "フィーチャー名寸法名一括変更ツール@コレクションキットR", "")
        If System.Runtime.InteropServices.Marshal.IsComObject(iSwApp) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(iSwApp)
        iSwApp = Nothing
        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()
        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()

        DisconnectFromSW = True
    End Function

#End Region

    Public Sub SWFtDmRename()

        ' The license is checked again on every menu use, this time with False, and a failure
        ' blocks the tool with a warning.
        If Not MTimeCheck.LicCheck(False) Then
            MsgBox("ライセンスの取得ができないため実行できません。", MsgBoxStyle.Exclamation, "ＣＡＤ便利ツール")
            Return
        End If

        Dim swModel As ModelDoc2 = Nothing

        Try

            swModel = TryCast(iSwApp.ActiveDoc, ModelDoc2)

            If swModel Is Nothing Then
                Return
            End If

            ' The tool needs a saved document: Yes saves with Save3 and aborts if the document is
            ' still dirty afterwards, while No or Cancel simply returns.
            If swModel.GetSaveFlag() Then
                If MessageBox.Show("開いているファイルが保存されていません。" & vbCrLf & "保存した状態から起動する必要があります。" & vbCrLf & "ファイルを保存しますか？", "フィーチャー名/寸法名一括変更", MessageBoxButtons.YesNoCancel) = DialogResult.Yes Then
                    Dim longstatus As Integer = 0
                    Dim longwarnings As Integer = 0
                    Call swModel.Save3(0, longstatus, longwarnings)

                    If swModel.GetSaveFlag() Then
                        MessageBox.Show("ファイルが保存されていません。", "フィーチャー名/寸法名一括変更")
                        Return
                    End If
                Else
                    Return
                End If
            End If

        Catch ex As Exception

            ' Any failure while checking or saving ends the command silently without opening the
            ' dialog.
            Return

        Finally

            ' The model reference is released before the dialog opens, so this method holds no
            ' document reference while the form, which receives only the application object, is
            ' shown.
            If swModel IsNot Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(swModel) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(swModel)
                swModel = Nothing
            End If


        End Try


        Using cForm As RenameFeatureDimensionForm = New RenameFeatureDimensionForm(iSwApp)
            cForm.ShowDialog()
        End Using

    End Sub
#Region "kLicense"

    ''' <summary>
    ''' These are the callback targets named in the shared submenu items, and they only forward to
    ''' Ckit.
    ''' </summary>
    Public Sub PririmexLkcheck()
        Call Ckit.Lkcheck()
    End Sub
    Public Sub PririmexLHenkyaku()
        Call Ckit.Henkyaku()
    End Sub

#End Region

End Class
