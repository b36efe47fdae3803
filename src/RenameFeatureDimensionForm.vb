' Lets the user rename features and dimensions of the active SolidWorks model in bulk through two
' grids, where column 0 shows the current name and column 1 takes the new name, typed in or loaded
' from CSV. When the form is shown, it walks the feature tree from the first reference plane
' onward and records names per nesting level in FeatNameSetList and for the whole tree in
' FeatNameSet. It then flattens the tree into ShowFeatList and ShowFeatIndentDic, and collects
' each feature's own dimensions into ShowDimList and FeatDimNameDic. Row i of DataGridView1 is
' ShowFeatList(i), and row i of DataGridView2 is ShowDimList(i), so the rename methods map grid
' rows back to names by index. The rename buttons check the new names, hand before/after maps to a
' progress form that does the renaming, then rewrite the shared collections and redraw the grids.
' The isChangeFeat and isChangeDim flags track edits not yet exported, so closing can offer a CSV
' export first.
Imports System.Collections.Generic
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Linq
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Imports SolidWorks.Interop.sldworks


Public Class RenameFeatureDimensionForm


#Region "フォーム用変数"

    ''' <summary>
    ''' Application object supplied by the caller; ActiveDoc is read from it once in the Shown
    ''' handler, and it is passed on to both progress forms.
    ''' </summary>
    Private swApp As SldWorks

    ''' <summary>
    ''' Caption for every message box on this form, captured from the designer's form text in the
    ''' constructor.
    ''' </summary>
    Private DlgTitle As String

    ''' <summary>
    ''' Must stay the same length and order as the rows of DataGridView1, because FeatureRename
    ''' reads the old name as ShowFeatList(RowIndex) for each grid row.
    ''' </summary>
    Private ShowFeatList As List(Of String)         '変更フォームに表示するフィーチャー名リスト
    ''' <summary>
    ''' The value is nesting depth minus one, so top-level features get 0; ShowDgvFeatList indents
    ''' by two spaces per unit, and a name seen at several depths keeps the first depth recorded.
    ''' </summary>
    Private ShowFeatIndentDic As Dictionary(Of String, Integer)     'フィーチャー名のインデント数

    ''' <summary>
    ''' Filled from every feature of the top-level walk, including folders and features before the
    ''' first plane, so FeatureRename's collision check sees every existing top-level name.
    ''' </summary>
    Private FeatNameSet As HashSet(Of String)       'フィーチャー名のセット
    ''' <summary>
    ''' Index 0 holds top-level names, and index n holds sub-feature names at depth n+1;
    ''' GetFeatureData grows the list one level at a time as recursion goes deeper.
    ''' </summary>
    Private FeatNameSetList As List(Of HashSet(Of String))      '階層ごとのフィーチャー名のセット

    ''' <summary>
    ''' Key is the owning feature name and Value the dimension name; entries must line up with the
    ''' rows of DataGridView2, since DimensionRename reads ShowDimList(RowIndex) per row.
    ''' </summary>
    Private ShowDimList As List(Of KeyValuePair(Of String, String))      '変更フォームに表示する寸法名リスト
    '※変更フォームに表示するフィーチャー名の順で表示、１つのフィーチャーに複数の寸法がある場合もあるのでリストとした

    Private FeatDimNameDic As Dictionary(Of String, HashSet(Of String))    'フィーチャー名をキー、寸法名のセットを値とするDictionary
    '※DataGridViewの内容を直接書き換えるので、RowIndexのリストは作成しない

    Private isChangeFeat As Boolean = False     'フィーチャー名を変更したかの判定
    ''' <summary>
    ''' Set by cell edits in column 1 of the matching grid, cleared only after a successful CSV
    ''' export of that tab, and checked by the close button.
    ''' </summary>
    Private isChangeDim As Boolean = False      '寸法名を変更したかの判定

#End Region

#Region "定数"

    '禁則文字
    Const FORBIDDEN_CHAR_FEAT As String = "@"
    ''' <summary>
    ''' Each character here is forbidden separately, because DimensionRename tests the new name with
    ''' IndexOfAny over this string.
    ''' </summary>
    Const FORBIDDEN_CHAR_DIM As String = "@+-="

#End Region


#Region "公開メソッド"

    'コンストラクタ
    Public Sub New(ByVal swApp As SldWorks)
        'この呼び出しはコンポーネント デザイナーで必要です。
        InitializeComponent()
        '初期化処理を InitializeComponent() 呼び出しの後に追加します。

        '初期値設定
        Me.swApp = swApp

        ' Read after InitializeComponent, so it holds the title set in the designer.
        Me.DlgTitle = Me.Text

        Me.ShowFeatList = New List(Of String)
        Me.ShowFeatIndentDic = New Dictionary(Of String, Integer)

        ' Case-insensitive, so 'Sketch1' and 'SKETCH1' count as the same name in every lookup
        ' against this set.
        Me.FeatNameSet = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Me.FeatNameSetList = New List(Of HashSet(Of String))

        Me.ShowDimList = New List(Of KeyValuePair(Of String, String))
        ' Uses the default comparer for feature-name keys, while each value set built in the Shown
        ' handler ignores case for dimension names.
        Me.FeatDimNameDic = New Dictionary(Of String, HashSet(Of String))

    End Sub

#End Region

#Region "フォームイベント"

    ''' <summary>
    ''' Sorting is disabled because the rename methods map row i straight to ShowFeatList(i) or
    ''' ShowDimList(i); reordering rows would pair new names with the wrong features or dimensions.
    ''' </summary>
    Private Sub RenameFeatureDimensionForm_Load(sender As Object, e As EventArgs) Handles Me.Load

        'DataGridViewの列見出しクリック時にソートされないようにする
        For Each column As DataGridViewColumn In Me.DataGridView1.Columns
            column.SortMode = DataGridViewColumnSortMode.NotSortable
        Next

        For Each column As DataGridViewColumn In Me.DataGridView2.Columns
            column.SortMode = DataGridViewColumnSortMode.NotSortable
        Next

    End Sub

    ''' <summary>
    ''' Builds all display data once the form is visible. On any exception it shows the message and
    ''' returns before building the display lists, leaving the grids empty.
    ''' </summary>
    Private Sub RenameFeatureDimensionForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        '処理前にリストを初期化
        Dim FirstLvFeatDataList As New List(Of FeatureDataClass)     'フィーチャー情報のリスト
        ' In model order, so the same feature name may appear more than once.
        Dim FeatDimPairList As New List(Of KeyValuePair(Of String, List(Of String)))()    'フィーチャー名と寸法名リストのペア

        '最初に実行時のモデルの情報を取得する

        '開いているソリッドドキュメントを取得
        Dim swModel As ModelDoc2 = Nothing
        ' Declared outside the Try so the Finally block can release whichever feature was current
        ' when an exception was thrown.
        Dim targetFeat As Feature = Nothing
        Dim FeatName As String
        Try
            ' If no document is active, the cast yields Nothing and the next call throws, which
            ' the Catch turns into a message.
            swModel = TryCast(Me.swApp.ActiveDoc, ModelDoc2)

            '最初のフィーチャーを取得
            targetFeat = TryCast(swModel.FirstFeature(), Feature)

            Dim nextFeat As Feature     '次のフィーチャー
            Dim FeatType As String
            ' Becomes true at the first RefPlane feature and stays true, so features earlier in
            ' the tree go only into FeatNameSet and are never displayed.
            Dim InRefPlane As Boolean = False
            Dim targetFeatData As FeatureDataClass = Nothing
            Dim DispDimList As List(Of String) = Nothing      'フィーチャーに対応する寸法名のリスト
            Do While targetFeat IsNot Nothing

                FeatName = targetFeat.Name   'フィーチャー名
                FeatType = targetFeat.GetTypeName2

                ' Added before any filtering, so folders and pre-plane features are still known
                ' when checking for copy-feature names and rename collisions.
                Me.FeatNameSet.Add(FeatName)

                If Not InRefPlane AndAlso FeatType = "RefPlane" Then
                    InRefPlane = True
                End If

                ' Once past the first plane, any type name ending in 'Folder' is still kept out of
                ' the display, though its name is already in FeatNameSet.
                If InRefPlane AndAlso Not FeatType.EndsWith("Folder") Then

                    '基準面以降のフィーチャーが対象

                    '指定されたフィーチャーに対応するフィーチャー情報クラスを取得
                    targetFeatData = Me.GetFeatureData(targetFeat, 1)
                    ' Level 1 marks a top-level feature; GetFeatureData recurses into sub-features
                    ' with higher levels.
                    FirstLvFeatDataList.Add(targetFeatData)

                    '指定されたフィーチャーに対応する寸法名のリストを取得
                    DispDimList = Me.GetDimensionData(targetFeat)
                    ' GetDimensionData returns Nothing rather than an empty list when the feature
                    ' owns no dimensions, hence both checks.
                    If DispDimList IsNot Nothing AndAlso DispDimList.Count > 0 Then
                        FeatDimPairList.Add(New KeyValuePair(Of String, List(Of String))(FeatName, DispDimList))
                    End If

                End If

                ' The next feature must be fetched before the current COM wrapper is released,
                ' because GetNextFeature is called on it.
                nextFeat = TryCast(targetFeat.GetNextFeature(), Feature)
                ' Each wrapper is released as the walk moves on, so references do not pile up over
                ' long feature trees.
                If Marshal.IsComObject(targetFeat) Then Marshal.ReleaseComObject(targetFeat)
                targetFeat = nextFeat

            Loop

        Catch ex As Exception
            ' FeatNameSet keeps whatever names were added before the failure, but nothing is shown
            ' in either grid.
            MessageBox.Show("例外発生" & ControlChars.NewLine & ex.Message, Me.DlgTitle)
            Exit Sub
        Finally
            ' After a normal end of the loop targetFeat is already Nothing, so only the model
            ' document is released here.
            If targetFeat IsNot Nothing Then
                If Marshal.IsComObject(targetFeat) Then Marshal.ReleaseComObject(targetFeat)
                targetFeat = Nothing
            End If
            If swModel IsNot Nothing Then
                If Marshal.IsComObject(swModel) Then Marshal.ReleaseComObject(swModel)
                swModel = Nothing
            End If
        End Try

        '表示するフィーチャー情報を取得
        Me.CreateShowFeatList(FirstLvFeatDataList.ToArray, 1, Me.ShowFeatList, Me.ShowFeatIndentDic)

        'DataGridViewにフィーチャー名を表示する
        Me.ShowDgvFeatList()

        '表示する寸法情報を取得
        Dim DispDimSet As HashSet(Of String)

        ' Only the first occurrence of a feature name gets dimension rows; later pairs with the
        ' same name are skipped, which keeps FeatDimNameDic keys unique and keeps one feature's
        ' rows contiguous in ShowDimList.
        For Each FeatDims As KeyValuePair(Of String, List(Of String)) In FeatDimPairList

            FeatName = FeatDims.Key
            If Not Me.FeatDimNameDic.ContainsKey(FeatName) Then
                ' A case-insensitive set of the feature's dimension names, later used by
                ' DimensionRename to check new names against unchanged ones.
                DispDimSet = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each DimName As String In FeatDims.Value
                    ' One grid row is added per dimension as it is queued, so ShowDgvDimList later
                    ' finds a row for every ShowDimList entry.
                    Me.DataGridView2.Rows.Add()
                    Me.ShowDimList.Add(New KeyValuePair(Of String, String)(FeatName, DimName))
                    DispDimSet.Add(DimName)
                Next
                Me.FeatDimNameDic.Add(FeatName, DispDimSet)
            End If
        Next

        'DataGridViewに寸法名を表示する
        Me.ShowDgvDimList()

    End Sub


#Region "フィーチャー"

    ''' <summary>指定されたフィーチャーに対して、フィーチャー名を格納するFeatureDataClassを作成する</summary>
    Private Function GetFeatureData(ByVal swFeat As Feature, ByVal Level As Integer) As FeatureDataClass

        'フィーチャー情報クラスの作成
        Dim FeatName As String = swFeat.Name
        ' Node of the feature tree; sub-feature nodes are attached below it as the recursion
        ' returns.
        Dim FeatData As New FeatureDataClass(FeatName)

        'フィーチャーセットにフィーチャー名を追加
        Dim LevelFeatNameSet As HashSet(Of String) = Nothing
        ' The set for a level sits at index Level-1. Example: on an empty list, a level-1 call
        ' adds index 0, and its first level-2 sub-feature then adds index 1.
        If Me.FeatNameSetList.Count >= Level Then
            LevelFeatNameSet = Me.FeatNameSetList.Item(Level - 1)
        Else
            LevelFeatNameSet = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Me.FeatNameSetList.Add(LevelFeatNameSet)
        End If
        ' A name is recorded at every level where it occurs; CreateShowFeatList uses these
        ' per-level sets to show the name only at its nested position.
        LevelFeatNameSet.Add(FeatName)

        'サブフィーチャーを再帰的に取得
        Dim swSubFeat As Feature = Nothing              '現在処理中のサブフィーチャー
        Dim subFeatData As FeatureDataClass = Nothing   '現在処理中のサブフィーチャーのフィーチャーデータクラス
        ' The first sub-feature is fetched as Feature; Nothing means a leaf and ends the
        ' recursion.
        swSubFeat = TryCast(swFeat.GetFirstSubFeature, Feature)
        Dim nextSubFeat As Feature      '現在処理中のサブフィーチャーの、次のサブフィーチャー

        Do While swSubFeat IsNot Nothing
            Dim subFeatName As String = swSubFeat.Name
            Dim subFeatType As String = swSubFeat.GetTypeName2
            ' Try/Finally is used so that Continue Do still runs the Finally block, which advances
            ' to the next sub-feature; without it the skips below would loop on the same
            ' sub-feature forever.
            Try

                'フォルダーならスキップ
                If subFeatType.EndsWith("Folder") Then
                    ' Folder sub-features are neither shown nor descended into.
                    Continue Do
                End If

                ' Names already in FeatNameSet go straight to recursion; only unknown names get
                ' the copy-suffix test below.
                If Not Me.FeatNameSet.Contains(subFeatName) Then
                    '処理中のサブフィーチャー名のフィーチャーがフィーチャーセットに登録されていない場合

                    '一致するフィーチャーがあるか
                    '※コピーフィーチャーのような、文字列に<数字>が付加されているフィーチャーに対応する
                    If subFeatName.Contains("<"c) AndAlso subFeatName.EndsWith(">"c) Then
                        '<数字>があり、文字列が閉じられている場合

                        Dim exp As String = "<\d+>$"
                        Dim reg As New Regex(exp)

                        ' Example: 'Sketch1<2>' matches '<\d+>$', LastIndexOf('<') is 7, so
                        ' checkName is 'Sketch1'; if that top-level name exists, the sub-feature
                        ' is skipped.
                        If reg.IsMatch(subFeatName) Then
                            '文字列の終端の<数字>の形式の場合

                            Dim checkName As String = subFeatName.Substring(0, subFeatName.LastIndexOf("<"c))

                            If Me.FeatNameSet.Contains(checkName) Then
                                '<数字>を除いたサブフィーチャー名のフィーチャーがある場合

                                Continue Do
                            End If

                        End If
                    End If

                End If

                'フィーチャーデータクラスを生成して、処理中のフィーチャーのデータクラスに追加
                subFeatData = GetFeatureData(swSubFeat, Level + 1)
                ' Recursion with Level+1 places the child's name in the next level's set before it
                ' is added here.
                FeatData.AddSubFeat(subFeatData)
            Finally
                '次のサブフィーチャーを取得して、現在のサブフィーチャーのCOMオブジェクトを解放
                nextSubFeat = TryCast(swSubFeat.GetNextSubFeature, Feature)
                If Marshal.IsComObject(swSubFeat) Then Marshal.ReleaseComObject(swSubFeat)
                swSubFeat = nextSubFeat
            End Try
        Loop

        ' Returns the node with its filtered sub-feature tree.
        Return FeatData

    End Function

    ''' <summary>指定されたフィーチャーに対応する寸法名のリストを返す。寸法がない場合はNothingを返す</summary>
    Private Function GetDimensionData(ByVal swFeat As Feature) As List(Of String)

        ' Stays Nothing unless a matching dimension is found, which is the empty-case contract the
        ' Shown handler checks.
        Dim DispDimsList As List(Of String) = Nothing
        Dim swDispDim As DisplayDimension = Nothing
        Dim swDim As Dimension = Nothing

        'フィーチャー名を取得
        Dim FeatName As String = swFeat.Name

        '最初の表示寸法を取得
        swDispDim = TryCast(swFeat.GetFirstDisplayDimension, DisplayDimension)
        ' Walks display dimensions one by one, since GetNextDisplayDimension takes the current one
        ' as its argument.
        Do While swDispDim IsNot Nothing
            Try

                '表示寸法から寸法オブジェクトを取得
                swDim = swDispDim.GetDimension2(0)

                ' The feature name is taken as the text between the first and second '@'. Example:
                ' 'D1@Boss-Extrude1@Part1' gives start 2 and end 16, so the segment is 13
                ' characters: 'Boss-Extrude1'.
                Dim DimFullName As String = swDim.FullName    '寸法名@フィーチャー名@パート名（一致しない場合もあり）
                Dim checkStartPos As Integer = DimFullName.IndexOf("@"c)
                Dim checkEndPos As Integer = DimFullName.IndexOf("@"c, checkStartPos + 1)
                ' Skips full names without two '@' or with nothing between them, such as
                ' 'D1@@Part1', where the length works out to 0.
                If checkEndPos > -1 AndAlso checkStartPos > -1 AndAlso checkEndPos - checkStartPos - 1 > 0 Then

                    '寸法にフィーチャー名が設定されている場合

                    '寸法名とフィーチャー名を取得
                    Dim DimName As String = swDim.Name
                    ' Dimensions whose middle segment names some other feature are not added, so
                    ' each dimension is listed only under the feature its full name points to.
                    Dim trgFeatName As String = DimFullName.Substring(checkStartPos + 1, checkEndPos - checkStartPos - 1)

                    '指定されたフィーチャーと対応する寸法の場合
                    If FeatName = trgFeatName Then

                        '寸法名をリストに追加
                        If DispDimsList Is Nothing Then
                            ' The list is created lazily on the first match.
                            DispDimsList = New List(Of String)
                        End If
                        ' Stores the short name from swDim.Name, not the full name.
                        DispDimsList.Add(DimName)

                    End If
                End If
            Finally

                '寸法オブジェクトのCOMオブジェクトを解放
                If Marshal.IsComObject(swDim) Then Marshal.ReleaseComObject(swDim)
                ' Cleared after release so the reference is not carried into the next pass.
                swDim = Nothing

                '次の表示寸法を取得して、現在処理している表示寸法を解放
                Dim nextDispDim As DisplayDimension = TryCast(swFeat.GetNextDisplayDimension(swDispDim), DisplayDimension)
                ' Released only after the next display dimension has been obtained from it.
                If Marshal.IsComObject(swDispDim) Then Marshal.ReleaseComObject(swDispDim)
                swDispDim = nextDispDim

            End Try
        Loop

        ' Nothing when no dimension of this feature was found.
        Return DispDimsList

    End Function

    '再帰的に実施
    Private Sub CreateShowFeatList(ByVal FeatLevelArr() As FeatureDataClass, ByVal Level As Integer, _
                       ByVal LocalShowFeatList As List(Of String), ByVal LocalShowFeatIndentDic As Dictionary(Of String, Integer))

        ' Flattens the tree depth-first in pre-order, so each parent is listed directly before its
        ' shown children, and records each name's indent.
        Dim FeatData As FeatureDataClass
        Dim FeatName As String
        Dim isOtherFeat As Boolean
        For Each FeatData In FeatLevelArr

            'フィーチャー名を取得
            FeatName = FeatData.FeatName       'フィーチャー名

            'フラグを初期化
            isOtherFeat = False

            'フィーチャー名が下位の階層にあるか
            For i As Integer = Level To Me.FeatNameSetList.Count - 1
                ' Checks only sets at index Level and above, which are deeper than the current
                ' level. Example: 'Sketch1' at level 1 that is also a sub-feature at level 2 is
                ' skipped at the top and shown later under its parent with indent 1.
                If Me.FeatNameSetList.Item(i).Contains(FeatName) Then
                    isOtherFeat = True
                    Exit For
                End If
            Next

            ' A hidden node's subtree is not walked either, since the name appears again where it
            ' is nested.
            If Not isOtherFeat Then
                'フィーチャー名が下位の階層に存在しない場合

                'ShowFeatListに追加
                LocalShowFeatList.Add(FeatName)
                ' If a name is shown more than once, its first indent is kept for every row that
                ' shows it.
                If Not LocalShowFeatIndentDic.ContainsKey(FeatName) Then
                    ' Level-1 gives top-level features an indent of 0.
                    LocalShowFeatIndentDic.Add(FeatName, Level - 1)
                End If

                ' Recurses only into nodes that were shown, passing the same list and dictionary
                ' so that order is preserved.
                If FeatData.SubFeatureCount > 0 Then
                    Me.CreateShowFeatList(FeatData.SubFeatureArr, Level + 1, LocalShowFeatList, LocalShowFeatIndentDic)
                End If

            End If
        Next

    End Sub

    ''' <summary>
    ''' Rewrites column 0 from ShowFeatList and leaves column 1 (the new names) as it is. Rows are
    ''' only ever added, which is enough because renaming never changes the list's length.
    ''' </summary>
    Private Sub ShowDgvFeatList()

        'DataGridViewの行数をShowFeatListの要素数に合わせる
        Dim addRowCount As Integer
        ' Tops up the row count to the list length; on the first call the grid starts with the
        ' designer's rows.
        If Me.DataGridView1.RowCount < Me.ShowFeatList.Count Then
            addRowCount = Me.ShowFeatList.Count - Me.DataGridView1.RowCount
            For addrow = 1 To addRowCount
                Me.DataGridView1.Rows.Add()
            Next
        End If

        Dim FeatName As String
        Dim FeatIndent As Integer = 0
        For i As Integer = 0 To Me.ShowFeatList.Count - 1
            FeatName = Me.ShowFeatList(i)

            'インデント数を取得
            If Me.ShowFeatIndentDic.TryGetValue(FeatName, FeatIndent) AndAlso FeatIndent > 0 Then
                ' Example: indent 2 gives four spaces before the name; the CSV import strips these
                ' leading spaces again when matching names.
                Me.DataGridView1.Rows(i).Cells(0).Value = New String(" "c, FeatIndent * 2) & FeatName
            Else
                Me.DataGridView1.Rows(i).Cells(0).Value = FeatName
            End If

        Next

    End Sub

#End Region

#Region "寸法"

    ''' <summary>
    ''' Rows for each dimension are normally added in the Shown handler already; the top-up here
    ''' covers any shortfall. Column 0 is rewritten after every rename.
    ''' </summary>
    Private Sub ShowDgvDimList()

        'DataGridViewの行数をShowDimListの要素数に合わせる
        If Me.DataGridView2.RowCount < Me.ShowDimList.Count Then
            Dim addRowCount As Integer = Me.ShowDimList.Count - Me.DataGridView2.RowCount
            For addrow = 1 To addRowCount
                Me.DataGridView2.Rows.Add()
            Next
        End If

        Dim FeatName As String
        Dim DimName As String

        For i As Integer = 0 To Me.ShowDimList.Count - 1
            FeatName = Me.ShowDimList.Item(i).Key
            DimName = Me.ShowDimList.Item(i).Value
            ' Example: dimension 'D1' of 'Boss-Extrude1' is shown as 'D1@Boss-Extrude1', so
            ' dimension-tab CSV keys carry this combined form.
            Me.DataGridView2.Rows(i).Cells(0).Value = DimName & "@" & FeatName
        Next

    End Sub

#End Region

#Region "CSV"

    ''' <summary>CSV出力処理</summary>
    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click

        ' Exports both columns of the grid on the visible tab; file_path is set only on OK, and
        ' Cancel returns before anything is written.
        Dim file_path As String
        Using sfd As New SaveFileDialog
            sfd.FileName = ""
            sfd.Filter = "CSVファイル(*.csv)|*.csv"
            sfd.Title = "出力先を指定してください。"

            If sfd.ShowDialog = Windows.Forms.DialogResult.OK Then
                file_path = sfd.FileName
            Else
                Exit Sub
            End If

        End Using

        Try

            Dim GridDataList As New List(Of KeyValuePair(Of String, String)) 'Textに出力するデータ

            Dim dgv As DataGridView
            ' The tab is identified by its caption text; any other caption is treated as the
            ' dimension tab.
            If Me.TabControl1.SelectedTab.Text = "フィーチャー名" Then
                dgv = Me.DataGridView1

                'dgvの値をリストにコピー
                GridDataList = GetGridData(dgv)

            Else

                dgv = Me.DataGridView2

                'dgvの値をリストにコピー
                GridDataList = GetGridData(dgv)

            End If

            ' Any write failure, such as a locked or read-only file, is caught below, and the
            ' dirty flag stays set.
            Me.WriteCSV(file_path, GridDataList)

        Catch ex As Exception
            MessageBox.Show("指定した出力先に出力できませんでした。" & ControlChars.NewLine & ex.Message, Me.DlgTitle)
            Return
        End Try

        ' Only the exported tab's flag is cleared, and only after the write succeeded.
        If Me.TabControl1.SelectedTab.Text = "フィーチャー名" Then
            Me.isChangeFeat = False
        Else
            Me.isChangeDim = False
        End If

        MessageBox.Show("指定した出力先への出力が完了しました。", Me.DlgTitle)

    End Sub

    ''' <summary>DataGridViewの内容を取得</summary>
    Private Function GetGridData(ByVal dgv As DataGridView) As List(Of KeyValuePair(Of String, String))

        ' Empty or non-string cells become "", so every row yields a pair; column 0 keeps the
        ' indent spaces as shown.
        Dim GridDatas As New List(Of KeyValuePair(Of String, String))(dgv.RowCount + 1)
        Dim ColText1 As String
        Dim ColText2 As String
        For iRow As Integer = 0 To dgv.RowCount - 1

            ColText1 = TryCast(dgv.Rows(iRow).Cells(0).Value, String)
            If ColText1 Is Nothing Then
                ColText1 = ""
            End If
            ColText2 = TryCast(dgv.Rows(iRow).Cells(1).Value, String)
            If ColText2 Is Nothing Then
                ColText2 = ""
            End If
            GridDatas.Add(New KeyValuePair(Of String, String)(ColText1, ColText2))

        Next

        Return GridDatas

    End Function

    ''' <summary>CSV出力</summary>
    Private Sub WriteCSV(ByVal CSVFilePath As String, ByVal GridDataList As List(Of KeyValuePair(Of String, String)))

        ' False overwrites any existing file rather than appending; the file is written as UTF-8.
        Using sw As New System.IO.StreamWriter(CSVFilePath, False, System.Text.Encoding.UTF8)

            Dim writeStr As New System.Text.StringBuilder(200)

            For Each GridRow As KeyValuePair(Of String, String) In GridDataList

                ' Each row's key then value go through the StringBuilder extensions, and the
                ' builder is cleared after each line so rows do not run together.
                writeStr.AppendCSV(GridRow.Key)
                writeStr.AppendCCSV(GridRow.Value)

                sw.WriteLine(writeStr.ToString)

                writeStr.Clear()

            Next

        End Using

    End Sub

    ''' <summary>CSV入力</summary>
    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click

        ' Fills column 1 of the visible tab from a CSV of (current name, new name) pairs, matched
        ' against column 0.
        Dim file_path As String
        Using dlg As New OpenFileDialog()
            dlg.FileName = ""
            dlg.Filter = "CSVファイル(*.csv)|*.csv"
            dlg.Title = "読み込みCSVファイルを指定してください。"

            If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
                file_path = dlg.FileName
            Else
                Exit Sub
            End If
        End Using

        'CSVからデータを取得
        Dim readList As List(Of KeyValuePair(Of String, String))
        Try
            ' Unreadable files or malformed lines end the import with a message, leaving the grid
            ' unchanged.
            readList = Me.ReadCSV(file_path)
        Catch ex As Exception
            MessageBox.Show("指定されたCSVファイルが読み込めません。" & ControlChars.NewLine & ex.Message, Me.DlgTitle)
            Exit Sub
        End Try

        ' Reached when every line had fewer than two fields or an empty first field.
        If readList.Count = 0 Then
            MessageBox.Show("指定されたCSVファイルに何も設定されていません。", Me.DlgTitle)
            Exit Sub
        End If

        'フィーチャーリストDictionaryの生成
        Dim FeatRowIndexDic As New Dictionary(Of String, Integer)
        ' The same tab-caption rule as the export picks which grid receives the values.
        Dim featgrid As DataGridView
        If Me.TabControl1.SelectedTab.Text = "フィーチャー名" Then
            featgrid = Me.DataGridView1
        Else
            featgrid = Me.DataGridView2
        End If

        Dim featName As String
        ' Builds a map from name to row using column 0 with indent spaces removed; for the
        ' dimension tab the key is the 'Dim@Feature' text.
        For iRow = 0 To featgrid.RowCount - 1
            featName = TryCast(featgrid.Rows(iRow).Cells(0).Value, String)
            If featName Is Nothing Then
                featName = ""
            ElseIf featName.StartsWith(" "c) Then
                featName = featName.TrimStart(" "c)
            End If

            '同名のフィーチャー名はスルー
            If featName.Length = 0 Then
                Continue For
            End If
            ' When a name appears in several rows, only its first row is kept and receives the
            ' imported value.
            If Not FeatRowIndexDic.ContainsKey(featName) Then
                FeatRowIndexDic.Add(featName, iRow)
            End If
        Next

        'CSVからの入力がある場合は上書き
        Dim replaceName As String
        Dim matchIndex As Integer = 0
        For Each csvKeyVal As KeyValuePair(Of String, String) In readList
            featName = csvKeyVal.Key
            replaceName = csvKeyVal.Value
            ' CSV keys with no matching row are ignored. Setting the cell raises CellValueChanged,
            ' so a non-empty imported value also sets the tab's dirty flag.
            If FeatRowIndexDic.TryGetValue(featName, matchIndex) Then
                featgrid.Rows(matchIndex).Cells(1).Value = replaceName
            End If
        Next

        MessageBox.Show("指定したCSVファイルの読み込みが完了しました。", Me.DlgTitle)

    End Sub

    ''' <summary>CSV読み込み</summary>
    Private Function ReadCSV(ByVal CSVFilePath As String) As List(Of KeyValuePair(Of String, String))

        ' Returns pairs in file order; lines with fewer than two fields or an empty first field
        ' are dropped, and fields past the second are ignored.
        Dim readList As New List(Of KeyValuePair(Of String, String))
        Dim readArr As String()
        Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(CSVFilePath, System.Text.Encoding.UTF8)
            Try
                parser.TextFieldType = FileIO.FieldType.Delimited
                ' Comma is the only delimiter; quoting follows TextFieldParser's handling of
                ' delimited fields.
                parser.SetDelimiters(",")

                Dim column1 As String       '変更前フィーチャー名
                Dim column2 As String       '変更後フィーチャー名

                Do While Not parser.EndOfData

                    readArr = parser.ReadFields

                    '読み込めなかったフィールドは無視する
                    If readArr.Length < 2 Then
                        ' Example: a line with only 'Boss-Extrude1' yields a single field and is
                        ' skipped.
                        Continue Do
                    Else
                        column1 = readArr(0)
                        column2 = readArr(1)

                        If column1.Length <> 0 Then
                            readList.Add(New KeyValuePair(Of String, String)(column1, column2))
                        End If

                    End If
                Loop
            Finally

                ' Closed in Finally as well as by Using, so the file is released even if
                ' ReadFields throws.
                parser.Close()

            End Try
        End Using

        Return readList

    End Function

#End Region


#Region "ボタン"

    ''' <summary>
    ''' Close button. Only the dirty flag of the visible tab is checked; answering Yes runs the
    ''' export, which can still be cancelled, and the form closes either way.
    ''' </summary>
    Private Sub Button4_Click(sender As System.Object, e As System.EventArgs) Handles Button4.Click
        Dim isChangeTarget As Boolean
        If Me.TabControl1.SelectedTab.Text = "フィーチャー名" Then
            isChangeTarget = Me.isChangeFeat
        Else
            isChangeTarget = Me.isChangeDim
        End If

        '名前を変更した後でまだCSV出力されていない場合は確認ダイアログで終了を確認
        If isChangeTarget Then
            ' PerformClick runs Button1_Click synchronously, so the export dialog finishes before
            ' Close.
            If MsgBoxResult.Yes = MsgBox("変更を保存しますか?", MsgBoxStyle.YesNo, "フィーチャー名寸法名一括変更ツール") Then
                Me.Button1.PerformClick()

            End If
        End If

        'フォームを閉じる
        Me.Close()

    End Sub

    ''' <summary>
    ''' Runs the rename for the visible tab and always reports ResultDataClass.ShowStr, whether it
    ''' succeeded or not.
    ''' </summary>
    Private Sub Button3_Click(sender As System.Object, e As System.EventArgs) Handles Button3.Click

        Dim ExeResult As ResultDataClass

        'DataGridViewの値とフィーチャー名を引数に渡し、処理を行う
        If Me.TabControl1.SelectedTab.Text = "フィーチャー名" Then
            'フィーチャー名を変更
            ExeResult = Me.FeatureRename
        Else
            '寸法名を変更
            ExeResult = Me.DimensionRename
        End If

        '処理完了のメッセージ
        MessageBox.Show(ExeResult.ShowStr, Me.DlgTitle)

    End Sub

    ''' <summary>
    ''' Collects rows with a new feature name, checks forbidden characters and collisions, runs the
    ''' progress form, then swaps old names for new ones in every shared collection and redraws both
    ''' grids.
    ''' </summary>
    Private Function FeatureRename() As ResultDataClass

        Dim Result As ResultDataClass

        'フィーチャーセットに変更前フィーチャー名が存在すると当該フィーチャーの名前が変更できない
        'このため変更前フィーチャー名と変更後フィーチャー名のDictionaryを作成
        '同一パートに同名のフィーチャーがある場合は、後に登録されたフィーチャー名が取得される
        Dim BeforeAfterFeatNameDic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Remembers the grid row of each old name, so ShowFeatList can be updated at that index
        ' once the rename succeeds.
        Dim BeforeFeatRowIndexDic As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

        '禁則文字(@)の含まれているフィーチャー名格納するDictionary
        Dim ErrorFeatNameDic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        '変更できなかったフィーチャーに関する文字列を格納するリスト
        Dim ErrorStrList As New List(Of String) 'エラー文字列リスト


        Dim BeforeFeatName As String    '変更前フィーチャー名
        Dim AfterFeatName As String     '変更後フィーチャー名

        'DataGridViewの値をフィーチャー名のListに格納する
        '禁則文字が含まれているフィーチャー名は別のDictionaryに格納
        '変更後フィーチャー名のみ取得
        For RowIndex As Integer = 0 To Me.DataGridView1.RowCount - 1
            ' The new name is read from column 1, and the old name comes from ShowFeatList at the
            ' same index, relying on rows and list staying aligned.
            AfterFeatName = TryCast(Me.DataGridView1.Rows(RowIndex).Cells(1).Value, String)     '変更後フィーチャー名
            If AfterFeatName Is Nothing Then
                AfterFeatName = ""
            End If
            BeforeFeatName = Me.ShowFeatList.Item(RowIndex)      '変更前フィーチャー名

            ' Blank cells and case-only changes are skipped. Example: 'Boss-Extrude1' to
            ' 'boss-extrude1' is treated as no change.
            If AfterFeatName.Length <> 0 AndAlso Not BeforeFeatName.Equals(AfterFeatName, StringComparison.OrdinalIgnoreCase) Then
                '変更後フィーチャー名が0文字でない
                '変更前フィーチャー名と変更後フィーチャー名がIgnoreCaseで一致しない

                If Not AfterFeatName.Contains(FORBIDDEN_CHAR_FEAT) Then
                    '禁則文字を含まない場合、変更前/後Dictionaryに追加
                    BeforeAfterFeatNameDic(BeforeFeatName) = AfterFeatName
                    ' Indexer assignment, so a name shown in several rows keeps the value and row
                    ' from the last such row.
                    BeforeFeatRowIndexDic(BeforeFeatName) = RowIndex
                Else
                    '禁則文字を含む場合、エラーDictionaryに追加
                    ErrorFeatNameDic(BeforeFeatName) = AfterFeatName
                End If
            End If

        Next

        ' A single bad name stops the whole batch before anything in the model is renamed.
        If ErrorFeatNameDic.Count > 0 Then
            '禁則文字を含んでいるフィーチャー名がある場合

            Result = New ResultDataClass(False, "変更後のフィーチャー名に禁則文字(@)が含まれているものがあります。", ErrorStrList.ToArray)

        ElseIf BeforeAfterFeatNameDic.Count = 0 Then
            '変更後フィーチャー名が設定されていない場合

            Result = New ResultDataClass(False, "変更後のフィーチャー名が設定されていません。", ErrorStrList.ToArray)

        Else
            '※構造上フィーチャー名はユニークとなるので、ここで重複チェックをかけてもよい

            '変更後フィーチャー名がすでに存在しないかのチェック
            Dim tempHash As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)        '既存のフィーチャー + 一覧の変更後のフィーチャー名

            '変更のないフィーチャー名が存在するなら事前に追加
            For Each FeatName As String In Me.FeatNameSet
                ' Seeds the check with existing names that are not being renamed, so a new name
                ' may reuse a name that is itself being freed.
                If Not BeforeAfterFeatNameDic.ContainsKey(FeatName) Then
                    tempHash.Add(FeatName)
                End If
            Next

            For Each kvp As KeyValuePair(Of String, String) In BeforeAfterFeatNameDic
                ' Add returns False when the new name matches an unchanged existing name or
                ' another new name. Example: A to B fails if B stays; swapping A to B and B to A
                ' passes, because neither old name was seeded.
                If Not tempHash.Add(kvp.Value) Then
                    'すでに存在する場合は、変更後フィーチャー名の重複処理. ErrorFeatNameDicを利用
                    'ErrorDictionaryに追加
                    ErrorFeatNameDic.Add(kvp.Key, kvp.Value)
                End If
            Next

            ' Any collision stops the batch before the progress form runs.
            If ErrorFeatNameDic.Count > 0 Then
                '変更後フィーチャー名がすでに存在する場合

                Result = New ResultDataClass(False, "変更後のフィーチャー名が既存のフィーチャー名と重複しています。", ErrorStrList.ToArray)

            Else

                '処理中フォームを実行
                Dim ri As Boolean    '実行結果
                Dim rm As String    '実行結果メッセージ
                ' The progress form does the renaming in the model; its results are read after the
                ' modal dialog returns.
                Using pForm As New ProgressForm_Feat(Me.swApp, BeforeAfterFeatNameDic)
                    pForm.StartPosition = FormStartPosition.CenterParent
                    pForm.ShowDialog(Me)

                    'フォームから結果を取得
                    ri = pForm.Result
                    rm = pForm.ResultMessage
                    ' From here on the dictionary holds the renames the progress form reports as
                    ' failed.
                    ErrorFeatNameDic = pForm.ErrorDic
                    ErrorStrList = pForm.ErrorStrList

                    pForm.Close()

                End Using

                ' On failure, nothing in the shared collections is changed.
                If Not ri Then
                    '処理が失敗していた場合

                    Result = New ResultDataClass(ri, rm, ErrorStrList.ToArray)

                Else
                    '処理が成功していた場合
                    'ErrorFeatNameDicからErrorな要素を取り除く
                    For Each NGFeat As KeyValuePair(Of String, String) In ErrorFeatNameDic
                        ' Failed renames are dropped, so only renames that took effect update the
                        ' collections below.
                        If BeforeAfterFeatNameDic.ContainsKey(NGFeat.Key) Then
                            BeforeAfterFeatNameDic.Remove(NGFeat.Key)
                        End If
                    Next

                    '変更後Hashと処理前リストの再設定
                    Dim tempFeatNameSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    ' Temporary sets and dictionaries collect the new names and are merged only
                    ' after all old names are removed. Example: when swapping A and B, adding B
                    ' straight away would let the later B-to-A step remove it again.
                    Dim tempFeatNameSetList As New List(Of HashSet(Of String))
                    For i As Integer = 0 To Me.FeatNameSetList.Count - 1
                        tempFeatNameSetList.Add(New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
                    Next
                    Dim tempIndentDic As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                    Dim tempFeatDimDic As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)

                    For Each BAKvp As KeyValuePair(Of String, String) In BeforeAfterFeatNameDic

                        ' For each successful rename, the old name is replaced in the display list
                        ' and removed from every name collection, while the new name is parked in
                        ' the temporary collections.
                        BeforeFeatName = BAKvp.Key
                        AfterFeatName = BAKvp.Value

                        'OldフィーチャーListの更新
                        Me.ShowFeatList(BeforeFeatRowIndexDic.Item(BeforeFeatName)) = AfterFeatName

                        '変更前後のReplace

                        '全体セットの変更
                        If Me.FeatNameSet.Contains(BeforeFeatName) Then
                            tempFeatNameSet.Add(AfterFeatName)
                            Me.FeatNameSet.Remove(BeforeFeatName)
                        End If

                        '階層ごとのフィーチャー名を更新
                        For i As Integer = 0 To Me.FeatNameSetList.Count - 1
                            If Me.FeatNameSetList.Item(i).Contains(BeforeFeatName) Then
                                '処理中の階層のフィーチャー名セットに変更前フィーチャー名が含まれているなら

                                '対応する変更後フィーチャー名のHashに追加
                                tempFeatNameSetList.Item(i).Add(AfterFeatName)
                                Me.FeatNameSetList.Item(i).Remove(BeforeFeatName)
                            End If
                        Next

                        'indentDictionaryの更新
                        If Me.ShowFeatIndentDic.ContainsKey(BeforeFeatName) Then
                            '変更前のフィーチャー名が含まれている場合、対応する変更後フィーチャー名のキーに置き換える
                            tempIndentDic.Add(AfterFeatName, Me.ShowFeatIndentDic.Item(BeforeFeatName))
                            Me.ShowFeatIndentDic.Remove(BeforeFeatName)
                        End If

                        'フィーチャー名-寸法名ペアリストの更新
                        If Me.FeatDimNameDic.ContainsKey(BeforeFeatName) Then
                            '変更前のフィーチャー名が含まれている場合、対応する変更後フィーチャー名のキーに置き換える
                            tempFeatDimDic.Add(AfterFeatName, Me.FeatDimNameDic.Item(BeforeFeatName))
                            Me.FeatDimNameDic.Remove(BeforeFeatName)
                        End If

                    Next

                    '変更後コレクションの再構成
                    Me.FeatNameSet.UnionWith(tempFeatNameSet)
                    ' The temporary per-level sets have the same count and order as
                    ' FeatNameSetList, so index i merges into the same level.
                    For i As Integer = 0 To Me.FeatNameSetList.Count - 1
                        Me.FeatNameSetList.Item(i).UnionWith(tempFeatNameSetList.Item(i))
                    Next

                    'ShowIndentDictionaryの再構成
                    For Each IndentPair As KeyValuePair(Of String, Integer) In tempIndentDic
                        ' A new key that already exists is not overwritten; the existing indent is
                        ' kept.
                        If Not Me.ShowFeatIndentDic.ContainsKey(IndentPair.Key) Then
                            Me.ShowFeatIndentDic.Add(IndentPair.Key, IndentPair.Value)
                        End If
                    Next

                    'FeatDimNameDictionaryの再構成
                    For Each FeatDimPair As KeyValuePair(Of String, HashSet(Of String)) In tempFeatDimDic
                        ' The dimension set moves to the new feature name unless that key is
                        ' already present.
                        If Not Me.FeatDimNameDic.ContainsKey(FeatDimPair.Key) Then
                            Me.FeatDimNameDic.Add(FeatDimPair.Key, FeatDimPair.Value)
                        End If
                    Next

                    '変更後フィーチャー名と、ShowDimListを対応させる
                    '※表示リストを一度回して、Before/AfterフィーチャーDictionaryに格納されているかをここでチェックする
                    AfterFeatName = ""
                    ' Re-keys dimension entries to the new feature names, so the dimension grid
                    ' shows 'D1@NewName'; AfterFeatName is only the out target of TryGetValue.
                    For iRow As Integer = 0 To Me.ShowDimList.Count - 1
                        BeforeFeatName = Me.ShowDimList.Item(iRow).Key
                        If BeforeAfterFeatNameDic.TryGetValue(BeforeFeatName, AfterFeatName) Then
                            Me.ShowDimList(iRow) = New KeyValuePair(Of String, String)(AfterFeatName, Me.ShowDimList.Item(iRow).Value)
                        End If
                    Next

                    'DataGridViewの再設定
                    Me.ShowDgvFeatList()
                    ' Both grids are redrawn because feature names also appear in the dimension
                    ' grid's column 0.
                    Me.ShowDgvDimList()

                    '処理完了のメッセージ
                    Dim ResultStr As String = "フィーチャー名の変更処理が終了しました。"
                    ' Renames that failed are reported through ErrorStrList while the result still
                    ' counts as success.
                    If ErrorStrList.Count > 0 Then
                        ResultStr &= ControlChars.NewLine & "名前を変更できなかったフィーチャーがあります。"
                    End If
                    Result = New ResultDataClass(True, ResultStr, ErrorStrList.ToArray)


                End If

            End If

        End If

        ' Every branch above assigns Result before this point.
        Return Result

    End Function

    ''' <summary>
    ''' Groups new dimension names by owning feature, checks forbidden characters and per-feature
    ''' collisions, runs the progress form, then updates ShowDimList and FeatDimNameDic for the
    ''' dimensions that were renamed.
    ''' </summary>
    Private Function DimensionRename() As ResultDataClass

        Dim ReturnData As ResultDataClass

        'フィーチャー名をキーとし、変更前/後寸法名のDictionaryを値とするDictionaryを作成（寸法名変更のため）
        Dim BeforeAfterTrgFeatNameDic As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        ' Reused for each row through TryGetValue; it holds the inner old-to-new map of the
        ' current row's feature.
        Dim BeforeDimNameDic As Dictionary(Of String, String) = Nothing

        ' Per feature, the grid row of each old dimension name, used to rewrite ShowDimList after
        ' success.
        Dim BeforeDimNameRowIndexDic As New Dictionary(Of String, Dictionary(Of String, Integer))(StringComparer.OrdinalIgnoreCase)
        ' When a feature is already in the map, this still refers to the dictionary created for
        ' it, because the Shown handler keeps one feature's rows contiguous in ShowDimList.
        Dim RowIndexDic As Dictionary(Of String, Integer) = Nothing

        ' Feature name to (old dimension name, rejected new name) for rows that cannot be applied.
        Dim ErrorNameDic As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        Dim ErrorDimNameDic As Dictionary(Of String, String) = Nothing

        Dim ErrorStrList As New List(Of String)             'エラー文字列リスト


        Dim BeforeFeatName As String        '変更前フィーチャー名
        Dim BeforeDimName As String         '変更前寸法名
        Dim AfterDimName As String          '変更後寸法名

        ' Converted once so IndexOfAny can test each forbidden character.
        Dim arrForbiddenChar() As Char = FORBIDDEN_CHAR_DIM.ToCharArray
        For RowIndex As Integer = 0 To Me.DataGridView2.RowCount - 1

            ' The column 1 value is converted to String on assignment.
            AfterDimName = DataGridView2.Rows(RowIndex).Cells(1).Value     '変更後寸法名
            If AfterDimName Is Nothing Then
                AfterDimName = ""
            End If
            ' The old names come from ShowDimList at the grid row's index, so rows and list must
            ' stay aligned.
            Dim KeyValuePairData As KeyValuePair(Of String, String) = Me.ShowDimList.Item(RowIndex)
            BeforeDimName = KeyValuePairData.Value      '変更前寸法名
            BeforeFeatName = KeyValuePairData.Key       '変更前フィーチャー名

            ' As for features, blank cells and case-only changes are skipped.
            If AfterDimName.Length <> 0 AndAlso Not BeforeDimName.Equals(AfterDimName, StringComparison.OrdinalIgnoreCase) Then
                '変更後寸法名が0文字でない
                '変更前寸法名と変更後寸法名がIgnoreCaseで一致しない

                'ForbiddenCharを含まない寸法名は第1段階として変換を行う
                If AfterDimName.IndexOfAny(arrForbiddenChar) = -1 Then
                    '変更後寸法名に禁則文字を含まない場合

                    'フィーチャー名をキーとするBeforeAfterDict
                    If Not BeforeAfterTrgFeatNameDic.TryGetValue(BeforeFeatName, BeforeDimNameDic) Then
                        BeforeDimNameDic = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        BeforeAfterTrgFeatNameDic.Add(BeforeFeatName, BeforeDimNameDic)

                        RowIndexDic = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                        BeforeDimNameRowIndexDic.Add(BeforeFeatName, RowIndexDic)

                    End If

                    ' Add throws if the same old dimension name appears twice for one feature; the
                    ' Shown handler's per-feature set keeps these names unique.
                    BeforeDimNameDic.Add(BeforeDimName, AfterDimName)
                    RowIndexDic.Add(BeforeDimName, RowIndex)

                Else
                    '変更後寸法名に禁則文字を含む場合

                    If Not ErrorNameDic.TryGetValue(BeforeFeatName, ErrorDimNameDic) Then
                        ErrorDimNameDic = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        ErrorNameDic.Add(BeforeFeatName, ErrorDimNameDic)
                    End If

                    '変更前/後設定Dictionaryに追加
                    ErrorDimNameDic.Add(BeforeDimName, AfterDimName)

                End If

            End If

        Next

        ' Any forbidden character stops the whole batch before any dimension is renamed.
        If ErrorNameDic.Count > 0 Then
            '禁則文字を含んでいる変更後寸法名がある場合

            ReturnData = New ResultDataClass(False, "変更後の寸法名に禁則文字(@+-=)が含まれているものがあります。", ErrorStrList.ToArray)

        ElseIf BeforeAfterTrgFeatNameDic.Count = 0 Then
            '変更後寸法名が設定されていない場合

            ReturnData = New ResultDataClass(False, "変更後の寸法名の設定がされていません。", ErrorStrList.ToArray)

        Else

            '変更後寸法名がすでに存在しないかのチェック
            Dim tempHash As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) '重複確認用一時格納セット
            Dim DimExistDimHash As HashSet(Of String) = Nothing '各フィーチャーが含む寸法名セットを代入

            ' New names are checked only within their own feature, and tempHash is cleared per
            ' feature, so 'D5' may be used in two different features.
            For Each kvSetKey As KeyValuePair(Of String, Dictionary(Of String, String)) In BeforeAfterTrgFeatNameDic
                Dim FeatName As String = kvSetKey.Key
                BeforeDimNameDic = kvSetKey.Value

                '寸法名を追加
                DimExistDimHash = FeatDimNameDic.Item(FeatName)
                ' Seeds the check with the feature's dimension names that are not being renamed.
                For Each DimName As String In DimExistDimHash
                    If Not BeforeDimNameDic.ContainsKey(DimName) Then
                        tempHash.Add(DimName)
                    End If
                Next

                '変更後寸法名が一時格納セットに入っているか
                For Each BADimSet As KeyValuePair(Of String, String) In BeforeDimNameDic
                    ' Example: a feature with D1 and D2; renaming D1 to D2 while D2 stays fails
                    ' here, while D1 to D3 passes.
                    If Not tempHash.Add(BADimSet.Value) Then
                        'tempHashにすでに入っている場合（重複）

                        'エラー処理
                        If Not ErrorNameDic.TryGetValue(FeatName, ErrorDimNameDic) Then
                            ErrorDimNameDic = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                            ErrorNameDic.Add(FeatName, ErrorDimNameDic)
                        End If
                        ErrorDimNameDic.Add(BADimSet.Key, BADimSet.Value)
                    End If
                Next

                ' Cleared so that names from one feature do not block the next feature.
                tempHash.Clear()

            Next

            ' Any collision stops the batch before the progress form runs.
            If ErrorNameDic.Count > 0 Then
                'フィーチャー内で変更後寸法名が重複する場合

                ReturnData = New ResultDataClass(False, "変更後の寸法名が既存の寸法名と重複しています。", ErrorStrList.ToArray)

            Else

                '処理中フォームを実行
                Dim ri As Boolean    '実行結果
                Dim rm As String    '実行結果メッセージ
                ' The progress form gets the grouped map and the current dimension sets, and
                ' renames in the model.
                Using pForm As New ProgressForm_Dim(Me.swApp, BeforeAfterTrgFeatNameDic, Me.FeatDimNameDic)
                    pForm.StartPosition = FormStartPosition.CenterParent
                    pForm.ShowDialog(Me)

                    'フォームから結果を取得
                    ri = pForm.Result
                    rm = pForm.ResultMessage
                    ' Replaced by the progress form's failures, keyed by feature name.
                    ErrorNameDic = pForm.ErrorFeatDic
                    ErrorStrList = pForm.ErrorStrList

                    pForm.Close()

                End Using

                ' On failure, ShowDimList and FeatDimNameDic are left as they were.
                If Not ri Then
                    '処理が失敗していた場合

                    ReturnData = New ResultDataClass(ri, rm, ErrorStrList.ToArray)

                Else


                    'ErrorDictionaryから、該当のフィーチャーの寸法名をすべて削除できている場合、フィーチャーを削除
                    For Each KvpObject As KeyValuePair(Of String, Dictionary(Of String, String)) In ErrorNameDic

                        'キーとなるフィーチャー名を取得
                        BeforeFeatName = KvpObject.Key
                        ' A Nothing value counts as the whole feature failing, and the feature is
                        ' removed entirely in the Else branch below.
                        ErrorDimNameDic = KvpObject.Value

                        If BeforeAfterTrgFeatNameDic.TryGetValue(BeforeFeatName, BeforeDimNameDic) Then

                            If ErrorDimNameDic IsNot Nothing Then
                                '該当フィーチャーの寸法名が残っている場合

                                'BeforeAfterDictionaryから処理すべきフィーチャーのキーがすべて削除できているか
                                Dim ErrorDimName As String

                                For Each BAKvp As KeyValuePair(Of String, String) In ErrorDimNameDic
                                    ErrorDimName = BAKvp.Key

                                    If BeforeDimNameDic.ContainsKey(ErrorDimName) Then
                                        BeforeDimNameDic.Remove(ErrorDimName)
                                    End If
                                Next

                                ' Once every requested dimension of the feature has failed, the
                                ' feature key is dropped too.
                                If BeforeDimNameDic.Count = 0 Then
                                    BeforeAfterTrgFeatNameDic.Remove(BeforeFeatName)    'すべての寸法名が削除できている場合
                                End If

                            Else
                                'エラーがない場合

                                '当該フィーチャーに紐づく変更前寸法名をすべて削除
                                BeforeAfterTrgFeatNameDic.Remove(BeforeFeatName)

                            End If
                        End If

                    Next

                    '変更後寸法名と、ShowDimListを対応させる

                    Dim SWDimNameSet As HashSet(Of String) = Nothing     '該当フィーチャー内のすべての寸法名格納用セット
                    Dim tmpReplaceDimHash As HashSet(Of String) = Nothing    '置換後寸法名を格納するセット

                    Dim BeforeAfterKvpForeach As KeyValuePair(Of String, Dictionary(Of String, String))
                    ' What remains in the map are renames that took effect.
                    For Each BeforeAfterKvpForeach In BeforeAfterTrgFeatNameDic
                        BeforeFeatName = BeforeAfterKvpForeach.Key
                        BeforeDimNameDic = BeforeAfterKvpForeach.Value

                        'フィーチャーに紐づく変更前寸法名と行番号のDictionaryを取得
                        RowIndexDic = BeforeDimNameRowIndexDic.Item(BeforeFeatName)      'Dictionary(Of String, Integer)の値

                        '該当フィーチャー内のすべての寸法名のセットを取得
                        SWDimNameSet = Me.FeatDimNameDic.Item(BeforeFeatName)

                        '置換後寸法名を追加するセットの生成
                        tmpReplaceDimHash = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                        'ShowDimListの書き換えと、フィーチャー名-寸法名対応Dictionaryの書き換え
                        For Each BADKvp As KeyValuePair(Of String, String) In BeforeDimNameDic
                            BeforeDimName = BADKvp.Key
                            AfterDimName = BADKvp.Value
                            ' Keeps the feature name and swaps in the new dimension name at the
                            ' row recorded earlier, so ShowDgvDimList shows the new name.
                            Me.ShowDimList(RowIndexDic.Item(BeforeDimName)) = New KeyValuePair(Of String, String)(BeforeFeatName, AfterDimName)

                            '置換後寸法名のセットに追加/該当フィーチャーに紐づく変更前寸法名を削除
                            If SWDimNameSet.Contains(BeforeDimName) Then
                                'フィーチャーの寸法名セットに変更前寸法名が含まれているなら
                                tmpReplaceDimHash.Add(AfterDimName)

                                ' Old names are removed while new ones wait in tmpReplaceDimHash,
                                ' so a swap such as D1 to D2 with D2 to D1 does not lose a name.
                                SWDimNameSet.Remove(BeforeDimName)
                            End If
                        Next

                        ' The feature's set now holds the new names, ready for the next collision
                        ' check.
                        SWDimNameSet.UnionWith(tmpReplaceDimHash)

                    Next

                    'DataGridViewの再設定
                    Me.ShowDgvDimList()

                    '処理完了のメッセージ
                    Dim ResultStr As String = "寸法名の変更が終了しました。"
                    ' Dimensions that could not be renamed are reported, but the result still
                    ' counts as success.
                    If ErrorStrList.Count > 0 Then
                        ResultStr &= ControlChars.NewLine & "名前を変更できなかった寸法があります。"
                    End If

                    ReturnData = New ResultDataClass(True, ResultStr, ErrorStrList.ToArray)

                End If
            End If

        End If

        ' Every branch above assigns ReturnData before this point.
        Return ReturnData

    End Function

    ''' <summary>ログファイルの出力</summary>
    Private Sub WriteLogFile(ByVal LogFilePath As String, ByVal ErrorStrArr() As String)
        ' True appends, so each run adds a timestamped block of error lines followed by a blank
        ' separator line.
        Using sw As New System.IO.StreamWriter(LogFilePath, True, System.Text.Encoding.UTF8)
            sw.WriteLine(Now.ToString("yyyy年MM月dd日HH時mm分ss秒") & "実行時のログ")
            For Each ErrorStr As String In ErrorStrArr
                sw.WriteLine(ErrorStr)
            Next
            sw.WriteLine()
        End Using
    End Sub


#End Region

    '編集可能なセルを編集した場合、内部的にデータが更新されるタイミングで動作する
    '※EndEditよりも先に発動する
    Private Sub DataGridView1_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellValueChanged

        Dim dataGrid As DataGridView = DirectCast(sender, DataGridView)

        ' Only column 1, the new-name column, counts as an edit; header events with a negative row
        ' index are ignored.
        If e.RowIndex >= 0 And e.ColumnIndex = 1 Then
            ' A non-empty value marks the feature tab as changed; clearing a cell never resets the
            ' flag, only a successful export does.
            If dataGrid.Item(e.ColumnIndex, e.RowIndex).Value <> "" Then
                Me.isChangeFeat = True
            End If
        End If

    End Sub

    '編集可能なセルを編集した場合、内部的にデータが更新されるタイミングで動作する
    '※EndEditよりも先に発動する
    Private Sub DataGridView2_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView2.CellValueChanged

        Dim dataGrid As DataGridView = DirectCast(sender, DataGridView)

        ' The same rule as the feature grid, applied to the dimension tab's flag.
        If e.RowIndex >= 0 And e.ColumnIndex = 1 Then
            If dataGrid.Item(e.ColumnIndex, e.RowIndex).Value <> "" Then
                Me.isChangeDim = True
            End If
        End If

    End Sub

#End Region

End Class
