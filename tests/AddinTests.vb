' The add-in's start: registration, loading into the SolidWorks stand-in and its menu command.
Public Class AddinTests
    ''' <summary>
    ''' Registry key under HKEY_CURRENT_USER whose value "99" holds the last refusal's time; Stamp
    ''' sets it so a test can place that refusal inside or outside the 30-second window.
    ''' </summary>
    Private Const StampKey As String = "Software\CKIT\BTKIT0010100SWCK2010"
    Private Const SubMenu As String = "コレクションキットR"
    Private Shared ReadOnly Guid As String = "{" & GetType(PriviMex.SwAddin).GUID.ToString() & "}"

    ' Loads a new add-in into app through the add-in interface, as SolidWorks does, while the
    ' steps answer its windows; the load is always refused.
    Private Shared Function Connect(app As SldWorks, ui As Ui, ParamArray steps() As Func(Of Boolean)) As PriviMex.SwAddin
        Dim addin As New PriviMex.SwAddin()
        ' This starts True so that Assert.False passes only when ConnectToSW really ran and
        ' returned False; if the call were never reached, it would stay True and the test would
        ' fail.
        Dim loaded = True
        ui.Run(Sub() loaded = DirectCast(addin, SolidWorks.Interop.swpublished.SwAddin).ConnectToSW(app, 7), steps)
        Assert.False(loaded)
        Return addin
    End Function

    ' Sets the last refusal's stamp that many seconds back; Nothing removes it.
    Private Shared Sub Stamp(secondsAgo As Integer?)
        Using key = Registry.CurrentUser.CreateSubKey(StampKey)
            If secondsAgo Is Nothing Then
                key.DeleteValue("99", False)
            Else
                ' The quoted separators keep "/" and ":" fixed whatever the culture; with
                ' secondsAgo 60 at 12:00:30 the value written is 11:59:30.
                key.SetValue("99", DateTime.Now.AddSeconds(-secondsAgo.Value).ToString("yyyy'/'MM'/'dd HH':'mm':'ss"))
            End If
        End Using
    End Sub

    <Fact>
    Public Sub RegisterWritesTheKeysAndUnregisterRemovesThem()
        PriviMex.SwAddin.RegisterFunction(GetType(PriviMex.SwAddin))
        Using addin = Registry.LocalMachine.OpenSubKey("SOFTWARE\SolidWorks\Addins\" & Guid),
              startup = Registry.CurrentUser.OpenSubKey("Software\SolidWorks\AddInsStartup\" & Guid)
            ' The Addins default value is 0, while the start-up value is 1, the value Program.Main
            ' requires before it loads the add-in.
            Assert.Equal(0, addin.GetValue(Nothing))
            Assert.Equal("PriviMex description", addin.GetValue("Description"))
            Assert.Equal("PriviMex", addin.GetValue("Title"))
            Assert.Equal(1, startup.GetValue(Nothing))
        End Using

        PriviMex.SwAddin.UnregisterFunction(GetType(PriviMex.SwAddin))
        Assert.Null(Registry.LocalMachine.OpenSubKey("SOFTWARE\SolidWorks\Addins\" & Guid))
        Assert.Null(Registry.CurrentUser.OpenSubKey("Software\SolidWorks\AddInsStartup\" & Guid))
    End Sub

    <Fact>
    Public Sub UnsupportedRevisionIsRefusedWithAMessageOnceIn30Seconds()
        Dim ui As New Ui
        Stamp(Nothing)
        Connect(New SldWorks("30.0.0"), ui, ui.Answer())
        ' For 30.0.0 the refusal text follows two carriage returns directly, while for 34.0.0
        ' below a product name comes before it.
        Assert.EndsWith(vbCr & vbCr & "未対応バージョンのため、組込を中止します。", ui.Messages(0))
        Assert.NotNull(Registry.CurrentUser.OpenSubKey(StampKey).GetValue("99"))

        ' A stamp 60 seconds old is outside the window, so the second refusal shows its message; a
        ' stamp 5 seconds old is inside it, so the third refusal adds none and the count stays at
        ' 2.
        Stamp(60)
        Connect(New SldWorks("34.0.0"), ui, ui.Answer())
        Assert.EndsWith("SolidWorks2026は、未対応バージョンのため、組込を中止します。", ui.Messages(1))

        Stamp(5)
        Connect(New SldWorks("35.0.0"), ui)
        Assert.Equal(2, ui.Messages.Count)
    End Sub

    <Fact>
    Public Sub SupportedRevisionIsRefusedByTheLicenceWithoutMenus()
        Dim ui As New Ui, app As New SldWorks("32.0.0")
        Connect(app, ui)
        Assert.Empty(ui.Messages)
        ' Frame.Add stores nothing for an empty item name, so a count of 0 in both document types
        ' means no command item was added.
        Assert.Equal(0, app.Frame().GetSubMenuCount(swDocumentTypes_e.swDocPART, SubMenu))
        Assert.Equal(0, app.Frame().GetSubMenuCount(swDocumentTypes_e.swDocNONE, SubMenu))
    End Sub

    <Fact>
    Public Sub RenameCommandChecksTheLicenceAndOpensNoForm()
        Dim ui As New Ui
        Dim addin = Connect(Ui.SampleApp(), ui)
        ui.Run(AddressOf addin.SWFtDmRename, ui.Answer())
        Assert.Equal({"ライセンスの取得ができないため実行できません。"}, ui.Messages)
        Assert.DoesNotContain("RenameFeatureDimensionForm", ui.Seen)
    End Sub

    <Fact>
    Public Sub DisconnectRemovesItsMenuItemAndLetsGoOfSolidWorks()
        Dim ui As New Ui, app As New SldWorks("32.0.0")
        Dim addin = Connect(app, ui)
        ' The item a licensed load adds.
        app.AddMenuItem4(swDocumentTypes_e.swDocPART, 7, "フィーチャー名寸法名一括変更ツール@" & SubMenu, 0, "SWFtDmRename", "", PriviMex.SwAddin.TOOLNAME, "")

        Assert.True(DirectCast(addin, SolidWorks.Interop.swpublished.SwAddin).DisconnectFromSW())
        Assert.Equal(0, app.Frame().GetSubMenuCount(swDocumentTypes_e.swDocPART, SubMenu))
        Assert.Null(addin.SwApp)
    End Sub
End Class
