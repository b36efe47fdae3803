' The rename form, opened as SwAddin.SWFtDmRename opens it, behind the licence check.
Public Class RenameFormTests

    <Fact>
    Public Sub ListsThePartsFeaturesAndDimensions()
        Dim ui As New Ui
        Using form As New PriviMex.RenameFeatureDimensionForm(Ui.SampleApp())
            ui.Run(Sub() form.ShowDialog(), ui.Act(AddressOf form.Close))
            ' Origin and Folder1, top-level in the part, are not listed, and Sketch1 and Sketch2
            ' appear only indented under the features that hold them.
            Assert.Equal({"Front Plane", "Top Plane", "Right Plane", "Boss-Extrude1", "  Sketch1", "Cut-Extrude1", "  Sketch2"}, Ui.Names(form, "DataGridView1"))
            ' Boss-Extrude1 also displays Sketch1's D1, yet D1@Sketch1 is listed once, named after
            ' its owning feature whichever feature displays it.
            Assert.Equal({"D1@Sketch1", "D2@Sketch1", "D1@Boss-Extrude1", "D1@Sketch2", "D1@Cut-Extrude1"}, Ui.Names(form, "DataGridView2"))
        End Using
    End Sub

    ' The stand-in part's feature names and dimension full names, in model order.
    Private Shared Function Model(app As SldWorks) As String()
        ' This walks only the top-level list, so it includes Origin and Folder1 and leaves out
        ' features added below top level; since FullName follows renames, comparing with a fresh
        ' sample shows whether anything changed.
        Dim part = DirectCast(app.ActiveDoc, PartDoc)
        Dim names As New List(Of String)
        Dim feat = DirectCast(part.FirstFeature(), Feature)
        Do While feat IsNot Nothing
            names.Add(feat.Name)
            Dim shown = feat.GetFirstDisplayDimension()
            Do While shown IsNot Nothing
                names.Add(DirectCast(shown, DisplayDimension).GetDimension2(0).FullName)
                shown = feat.GetNextDisplayDimension(shown)
            Loop
            feat = DirectCast(feat.GetNextFeature(), Feature)
        Loop
        Return names.ToArray()
    End Function

    <Fact>
    Public Sub FeatureRenameRefusesForbiddenMissingAndDuplicateNames()
        Dim ui As New Ui, app = Ui.SampleApp()
        Using form As New PriviMex.RenameFeatureDimensionForm(app)
            ' Four refusals: an @ in the name, an empty name, "top plane", which matches Top Plane
            ' when case is ignored, and two rows given the same new name.
            ui.Run(Sub() form.ShowDialog(),
                   ui.Enter(form, "DataGridView1", "Boss-Extrude1", "Boss@1"), ui.Press(form, "Button3"), ui.Answer(),
                   ui.Enter(form, "DataGridView1", "Boss-Extrude1", ""), ui.Press(form, "Button3"), ui.Answer(),
                   ui.Enter(form, "DataGridView1", "Boss-Extrude1", "top plane"), ui.Press(form, "Button3"), ui.Answer(),
                   ui.Enter(form, "DataGridView1", "Boss-Extrude1", "Body", "Cut-Extrude1", "Body"), ui.Press(form, "Button3"), ui.Answer(),
                   ui.Act(AddressOf form.Close))
        End Using
        Assert.Equal({"変更後のフィーチャー名に禁則文字(@)が含まれているものがあります。",
                      "変更後のフィーチャー名が設定されていません。",
                      "変更後のフィーチャー名が既存のフィーチャー名と重複しています。",
                      "変更後のフィーチャー名が既存のフィーチャー名と重複しています。"}, ui.Messages)
        ' A fresh sample's walk equals this part's, so each refusal came before any feature was
        ' renamed.
        Assert.Equal(Model(Ui.SampleApp()), Model(app))
    End Sub

    <Fact>
    Public Sub FeatureRenameSwapsNamesInThePartAndTheGrids()
        Dim ui As New Ui, app = Ui.SampleApp()
        Using form As New PriviMex.RenameFeatureDimensionForm(app)
            ' Boss-Extrude1 and Cut-Extrude1 trade names; the Name setter silently keeps the old
            ' name while another feature holds the new one, so setting either directly would leave
            ' both unchanged, yet both end swapped.
            ui.Run(Sub() form.ShowDialog(),
                   ui.Enter(form, "DataGridView1", "Boss-Extrude1", "Cut-Extrude1", "Cut-Extrude1", "Boss-Extrude1", "Sketch1", "Profile"),
                   ui.Press(form, "Button3"), ui.Answer(), ui.Act(AddressOf form.Close))
            Assert.Equal({"フィーチャー名の変更処理が終了しました。"}, ui.Messages)
            ' Renamed rows keep their indent, and dimension entries take the new owner names, so
            ' D1@Sketch1 becomes D1@Profile.
            Assert.Equal({"Front Plane", "Top Plane", "Right Plane", "Cut-Extrude1", "  Profile", "Boss-Extrude1", "  Sketch2"}, Ui.Names(form, "DataGridView1"))
            Assert.Equal({"D1@Profile", "D2@Profile", "D1@Cut-Extrude1", "D1@Sketch2", "D1@Boss-Extrude1"}, Ui.Names(form, "DataGridView2"))
        End Using
        ' The old Boss-Extrude1, now Cut-Extrude1, still displays Sketch1's D1, which now reads
        ' D1@Profile@Part1.
        Assert.Equal({"Origin", "Front Plane", "Top Plane", "Right Plane", "Folder1",
                      "Profile", "D1@Profile@Part1", "D2@Profile@Part1",
                      "Cut-Extrude1", "D1@Cut-Extrude1@Part1", "D1@Profile@Part1",
                      "Sketch2", "D1@Sketch2@Part1",
                      "Boss-Extrude1", "D1@Boss-Extrude1@Part1"}, Model(app))
    End Sub

    ' Front Plane's new name is held by Sketch1<2>, which is not listed, so the part refuses it
    ' in both passes.
    <Fact>
    Public Sub FeatureRenameReportsAMissingFeatureAndARefusedName()
        Dim ui As New Ui, app = Ui.SampleApp()
        Using form As New PriviMex.RenameFeatureDimensionForm(app)
            ' Cut-Extrude1 is renamed behind the form, so its row names a feature the part no
            ' longer has, and Front Plane's new name is refused by the setter; only Boss-Extrude1
            ' changes, and the message gains a second line.
            ui.Run(Sub() form.ShowDialog(),
                   ui.Act(Sub() DirectCast(DirectCast(app.ActiveDoc, PartDoc).FeatureByName("Cut-Extrude1"), Feature).Name = "Cut-Moved"),
                   ui.Enter(form, "DataGridView1", "Cut-Extrude1", "Hole", "Boss-Extrude1", "Boss", "Front Plane", "Sketch1<2>"),
                   ui.Press(form, "Button3"), ui.Answer(), ui.Act(AddressOf form.Close))
            Assert.Equal({"フィーチャー名の変更処理が終了しました。" & ControlChars.NewLine & "名前を変更できなかったフィーチャーがあります。"}, ui.Messages)
            Assert.Equal({"Front Plane", "Top Plane", "Right Plane", "Boss", "  Sketch1", "Cut-Extrude1", "  Sketch2"}, Ui.Names(form, "DataGridView1"))
        End Using
        Assert.Contains("Cut-Moved", Model(app))
        Assert.Contains("Front Plane", Model(app))
    End Sub

    ' A sketch shared by two features is listed under both; with a new name in both rows the
    ' later row's name is taken.
    <Fact>
    Public Sub FeatureRenameTakesTheLaterNameOfAFeatureListedTwice()
        Dim ui As New Ui, app = Ui.SampleApp()
        Dim part = DirectCast(app.ActiveDoc, PartDoc)
        ' Sketch1 becomes a sub-feature of Cut-Extrude1 too, so it gets a second row after its row
        ' under Boss-Extrude1.
        DirectCast(part.FeatureByName("Cut-Extrude1"), Feature).AddSubFeature(DirectCast(part.FeatureByName("Sketch1"), Feature))
        Using form As New PriviMex.RenameFeatureDimensionForm(app)
            ui.Run(Sub() form.ShowDialog(),
                   ui.Act(Sub()
                              Dim rows = Ui.Grid(form, "DataGridView1").Rows.Cast(Of DataGridViewRow)().Where(Function(r) CStr(r.Cells(0).Value) = "  Sketch1").ToArray()
                              rows(0).Cells(1).Value = "Profile"
                              rows(1).Cells(1).Value = "Outline"
                          End Sub),
                   ui.Press(form, "Button3"), ui.Answer(), ui.Act(AddressOf form.Close))
        End Using
        ' Two different new names for one feature raise no duplicate refusal; only the completion
        ' message appears.
        Assert.Equal({"フィーチャー名の変更処理が終了しました。"}, ui.Messages)
        Assert.NotNull(part.FeatureByName("Outline"))
    End Sub

    <Fact>
    Public Sub DimensionRenameRefusesForbiddenMissingAndDuplicateNames()
        Dim ui As New Ui, app = Ui.SampleApp()
        Using form As New PriviMex.RenameFeatureDimensionForm(app)
            ' Dimension names refuse @, +, - and =; "d2" clashes with Sketch1's D2 when case is
            ' ignored, the rule the Dimension.Name setter keeps within one feature.
            ui.Run(Sub() form.ShowDialog(), ui.Tab(form, 1),
                   ui.Enter(form, "DataGridView2", "D1@Sketch1", "Width=2"), ui.Press(form, "Button3"), ui.Answer(),
                   ui.Enter(form, "DataGridView2", "D1@Sketch1", ""), ui.Press(form, "Button3"), ui.Answer(),
                   ui.Enter(form, "DataGridView2", "D1@Sketch1", "d2"), ui.Press(form, "Button3"), ui.Answer(),
                   ui.Act(AddressOf form.Close))
        End Using
        Assert.Equal({"変更後の寸法名に禁則文字(@+-=)が含まれているものがあります。",
                      "変更後の寸法名の設定がされていません。",
                      "変更後の寸法名が既存の寸法名と重複しています。"}, ui.Messages)
        Assert.Equal(Model(Ui.SampleApp()), Model(app))
    End Sub

    <Fact>
    Public Sub DimensionRenameSwapsNamesWithinAFeature()
        Dim ui As New Ui, app = Ui.SampleApp()
        Using form As New PriviMex.RenameFeatureDimensionForm(app)
            ' Sketch1's D1 and D2 trade names, which the setter refuses if done directly;
            ' Sketch2's D1 can take D2 because names clash only within the owning feature.
            ui.Run(Sub() form.ShowDialog(), ui.Tab(form, 1),
                   ui.Enter(form, "DataGridView2", "D1@Sketch1", "D2", "D2@Sketch1", "D1", "D1@Sketch2", "D2"),
                   ui.Press(form, "Button3"), ui.Answer(), ui.Act(AddressOf form.Close))
            Assert.Equal({"寸法名の変更が終了しました。"}, ui.Messages)
            Assert.Equal({"D2@Sketch1", "D1@Sketch1", "D1@Boss-Extrude1", "D2@Sketch2", "D1@Cut-Extrude1"}, Ui.Names(form, "DataGridView2"))
        End Using
        ' Boss-Extrude1 displays the same Dimension object as Sketch1's D1, so its entry now reads
        ' D2@Sketch1@Part1.
        Assert.Equal({"Origin", "Front Plane", "Top Plane", "Right Plane", "Folder1",
                      "Sketch1", "D2@Sketch1@Part1", "D1@Sketch1@Part1",
                      "Boss-Extrude1", "D1@Boss-Extrude1@Part1", "D2@Sketch1@Part1",
                      "Sketch2", "D2@Sketch2@Part1",
                      "Cut-Extrude1", "D1@Cut-Extrude1@Part1"}, Model(app))
    End Sub

    <Fact>
    Public Sub DimensionRenameReportsADimensionThePartNoLongerHolds()
        Dim ui As New Ui, app = Ui.SampleApp()
        Using form As New PriviMex.RenameFeatureDimensionForm(app)
            ' With D1 renamed behind the form, the part no longer holds a D1 on Sketch1, so that
            ' row keeps D1@Sketch1, while D2 still becomes Height.
            ui.Run(Sub() form.ShowDialog(), ui.Tab(form, 1),
                   ui.Act(Sub() DirectCast(DirectCast(DirectCast(app.ActiveDoc, PartDoc).FeatureByName("Sketch1"), Feature).Parameter("D1"), Dimension).Name = "Moved"),
                   ui.Enter(form, "DataGridView2", "D1@Sketch1", "Width", "D2@Sketch1", "Height"),
                   ui.Press(form, "Button3"), ui.Answer(), ui.Act(AddressOf form.Close))
            Assert.Equal({"寸法名の変更が終了しました。" & ControlChars.NewLine & "名前を変更できなかった寸法があります。"}, ui.Messages)
            Assert.Equal({"D1@Sketch1", "Height@Sketch1"}, Ui.Names(form, "DataGridView2").Take(2))
        End Using
        Assert.Contains("Moved@Sketch1@Part1", Model(app))
    End Sub

    ' Sketch1 gets a Width after the listing, so the part refuses D2's new name, and D1, parked
    ' for D2, cannot take its final name either.
    <Fact>
    Public Sub DimensionRenameReportsNamesThePartRefuses()
        Dim ui As New Ui, app = Ui.SampleApp()
        Using form As New PriviMex.RenameFeatureDimensionForm(app)
            ' Width is added after the listing, so the setter refuses D2's new name; the check
            ' below shows both dimensions keep their original names.
            ui.Run(Sub() form.ShowDialog(), ui.Tab(form, 1),
                   ui.Act(Sub() DirectCast(DirectCast(app.ActiveDoc, PartDoc).FeatureByName("Sketch1"), Feature).AddDimension("Width")),
                   ui.Enter(form, "DataGridView2", "D1@Sketch1", "D2", "D2@Sketch1", "Width"),
                   ui.Press(form, "Button3"), ui.Answer(), ui.Act(AddressOf form.Close))
            Assert.Equal({"寸法名の変更が終了しました。" & ControlChars.NewLine & "名前を変更できなかった寸法があります。"}, ui.Messages)
            Assert.Equal({"D1@Sketch1", "D2@Sketch1"}, Ui.Names(form, "DataGridView2").Take(2))
        End Using
        Assert.Equal({"D1@Sketch1@Part1", "D2@Sketch1@Part1", "Width@Sketch1@Part1"}, Model(app).Skip(6).Take(3))
    End Sub

    <Fact>
    Public Sub AFailedWalkShowsTheExceptionAndListsNothing()
        Dim ui As New Ui
        ' A SldWorks with no ActiveDoc gives the form no part to walk; the exception is reported
        ' in one message, and both grids stay empty.
        Using form As New PriviMex.RenameFeatureDimensionForm(New SldWorks("32.0.0"))
            ui.Run(Sub() form.ShowDialog(), ui.Answer(), ui.Act(AddressOf form.Close))
            Assert.StartsWith("例外発生" & ControlChars.NewLine, ui.Messages.Single())
            Assert.Empty(Ui.Names(form, "DataGridView1"))
            Assert.Empty(Ui.Names(form, "DataGridView2"))
        End Using
    End Sub

End Class
