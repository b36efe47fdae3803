Imports System.IO
Imports System.Text

' The rename form's CSV export and import and its closing, answered through the real dialogs.
Public Class CsvTests
    ''' <summary>
    ''' File.Delete does nothing for a missing file, so each test starts without a file from an
    ''' earlier run, which the existence check and the read-back rely on.
    ''' </summary>
    Private Shared Function NewFile(name As String) As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), name)
        File.Delete(path)
        Return path
    End Function

    <Fact>
    Public Sub ExportWritesTheSelectedTabsPairsAsCsv()
        Dim ui As New Ui, path = NewFile("privimex-export.csv")
        Using form As New PriviMex.RenameFeatureDimensionForm(Ui.SampleApp())
            ui.Run(Sub() form.ShowDialog(),
                   ui.Enter(form, "DataGridView1", "Boss-Extrude1", "ボス ""A"",1"),
                   ui.Press(form, "Button1"), ui.Choose(Nothing),
                   ui.Act(Sub() Assert.False(File.Exists(path))),
                   ui.Press(form, "Button1"), ui.Choose("/nonexistent/privimex.csv"), ui.Answer(),
                   ui.Press(form, "Button1"), ui.Choose(path), ui.Answer(),
                   ui.Press(form, "Button4"))
        End Using
        ' The step that chooses no file writes nothing and shows no message, so only the failed
        ' write to a nonexistent folder and the successful one are counted.
        Assert.Equal(2, ui.Messages.Count)
        Assert.StartsWith("指定した出力先に出力できませんでした。" & ControlChars.NewLine, ui.Messages(0))
        Assert.Equal("指定した出力先への出力が完了しました。", ui.Messages(1))
        ' Each row becomes old name, comma, new name; sub-feature rows keep their two-space indent
        ' and empty new names leave a bare comma, while ボス "A",1 holds a comma and quotes, so it
        ' is wrapped in quotes with each inner quote doubled.
        Assert.Equal({"Front Plane,", "Top Plane,", "Right Plane,", "Boss-Extrude1,""ボス """"A"""",1""", "  Sketch1,", "Cut-Extrude1,", "  Sketch2,"},
                     File.ReadAllLines(path, Encoding.UTF8))
    End Sub

    <Fact>
    Public Sub ImportFillsNewNamesFromAnEditedExport()
        Dim ui As New Ui, app = Ui.SampleApp(), path = NewFile("privimex-import.csv"), empty = NewFile("privimex-empty.csv")
        ' Neither line sets a new name, the first having no comma and the second no feature name,
        ' so importing this file gives the nothing-set message.
        File.WriteAllLines(empty, {"Boss-Extrude1", ",Orphan"})
        Using form As New PriviMex.RenameFeatureDimensionForm(app)
            ' The edited export adds names for Boss-Extrude1 and Sketch1 and appends lines with no
            ' comma, no feature name or an unlisted feature; the import still reports completion,
            ' and only the two matching rows get a name.
            ui.Run(Sub() form.ShowDialog(),
                   ui.Press(form, "Button2"), ui.Choose(empty), ui.Answer(),
                   ui.Press(form, "Button1"), ui.Choose(path), ui.Answer(),
                   ui.Act(Sub() File.WriteAllText(path, File.ReadAllText(path).Replace("Boss-Extrude1,", "Boss-Extrude1,Boss").Replace("  Sketch1,", "  Sketch1,Profile") &
                                                         "Cut-Extrude1" & vbCrLf & ",Orphan" & vbCrLf & "Missing,X" & vbCrLf)),
                   ui.Press(form, "Button2"), ui.Choose(path), ui.Answer(),
                   ui.Press(form, "Button3"), ui.Answer(),
                   ui.Act(AddressOf form.Close))
            Assert.Equal({"", "", "", "Boss", "Profile", "", ""}, Ui.Grid(form, "DataGridView1").Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(1).Value)))
        End Using
        Assert.Equal({"指定されたCSVファイルに何も設定されていません。", "指定した出力先への出力が完了しました。",
                      "指定したCSVファイルの読み込みが完了しました。", "フィーチャー名の変更処理が終了しました。"}, ui.Messages)
        Dim part = DirectCast(app.ActiveDoc, PartDoc)
        ' FeatureByName searches every feature, ignoring case, so it finds Sketch1 renamed
        ' although the form lists it only as a sub-feature.
        Assert.NotNull(part.FeatureByName("Boss"))
        Assert.NotNull(part.FeatureByName("Profile"))
    End Sub

    <Fact>
    Public Sub CloseAsksToSaveNewNamesNotExported()
        Dim path = NewFile("privimex-close.csv")
        ' Opens a form on a new part, types a new name or not, clicks 閉じる and plays the steps.
        Dim close = Sub(ui As Ui, typed As Boolean, steps As Func(Of Boolean)())
                        Using form As New PriviMex.RenameFeatureDimensionForm(Ui.SampleApp())
                            ui.Run(Sub() form.ShowDialog(),
                                   {ui.Enter(form, "DataGridView1", "Boss-Extrude1", If(typed, "Boss", "")), ui.Press(form, "Button4")}.Concat(steps).ToArray())
                        End Using
                    End Sub
        Dim unchanged As New Ui, no As New Ui, yes As New Ui

        close(unchanged, False, {})
        Assert.Empty(unchanged.Messages)

        ' Answering No closes without the export dialog; answering Yes exports the typed pair as
        ' the export button would.
        close(no, True, {no.Answer("No")})
        Assert.Equal({"変更を保存しますか?"}, no.Messages)
        Assert.DoesNotContain("DialogForm", no.Seen)

        close(yes, True, {yes.Answer("Yes"), yes.Choose(path), yes.Answer()})
        Assert.Equal({"変更を保存しますか?", "指定した出力先への出力が完了しました。"}, yes.Messages)
        Assert.Contains("Boss-Extrude1,Boss", File.ReadAllLines(path, Encoding.UTF8))
    End Sub
End Class
