' Renames dimensions of features in the active SolidWorks document on a BackgroundWorker while
' this form shows a running count. The constructor takes, per feature name, a map from current
' dimension name to new name, plus a set of names per feature that new names are checked against.
' Load totals the work, Shown starts the worker, and DoWork renames each dimension. A new name
' that clashes with the set first gets a timestamped temporary name, and a second pass per feature
' then sets the final name. Failures are gathered per feature and as messages, returned as the
' worker result, copied into the read-only properties on completion, and the form then closes with
' OK.
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' <summary>
''' フィーチャー名/寸法名一括変更用の進捗表示フォーム
''' </summary>
''' <remarks>
''' ProgressForm_Dim.vb（フォーム）
''' BackgroundWorker で SolidWorks API を叩く
''' </remarks>
Public Class ProgressForm_Dim
    Inherits Form
    Public Sub New(
        swApp As SldWorks,
        TargetFeatRenameDic As Dictionary(Of String, Dictionary(Of String, String)),
        FeatDimNameDic As Dictionary(Of String, HashSet(Of String))
    )
        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        _swApp = swApp
        ' Both dictionaries are kept as given and only handed to the worker in Shown; the worker
        ' reads them on its own thread.
        _TargetFeatRenameDic = TargetFeatRenameDic
        _FeatDimNameDic = FeatDimNameDic

        'フォームのタイトル
        DlgTitle = Me.Text
    End Sub

    ''' <summary>
    ''' 処理終了結果
    ''' </summary>
    Public ReadOnly Property Result As Boolean
        Get
            ' Stays False until RunWorkerCompleted copies the worker result, so it is only
            ' meaningful after the form has closed.
            Return _Result
        End Get
    End Property
    Dim _Result As Boolean
    ''' <summary>
    ''' 処理終了結果メッセージ
    ''' </summary>
    Public ReadOnly Property ResultMessage As String
        Get
            Return _ResultMessage
        End Get
    End Property
    Dim _ResultMessage As String

    ''' <summary>
    ''' 処理終了失敗フィーチャー/寸法名一覧
    ''' </summary>
    Public ReadOnly Property ErrorFeatDic As Dictionary(Of String, Dictionary(Of String, String))
        Get
            ' Keyed by feature name, case-insensitively. Each value maps a dimension's original
            ' read name to the new name that could not be applied. A feature whose processing
            ' failed as a whole may map to Nothing instead of a dictionary.
            Return _ErrorFeatDic
        End Get
    End Property
    Dim _ErrorFeatDic As Dictionary(Of String, Dictionary(Of String, String))

    ''' <summary>
    ''' 処理終了エラーログ
    ''' </summary>
    Public ReadOnly Property ErrorStrList As List(Of String)
        Get
            ' Nothing until the worker completes; afterwards it holds one message per recorded
            ' failure.
            Return _ErrorStrList
        End Get
    End Property
    Dim _ErrorStrList As List(Of String)


    Dim _swApp As SldWorks
    Dim _TargetFeatRenameDic As Dictionary(Of String, Dictionary(Of String, String))
    Dim _FeatDimNameDic As Dictionary(Of String, HashSet(Of String))
    Dim DlgTitle As String

    Private Sub ProgressForm_Dim_Load(sender As Object, e As EventArgs) Handles Me.Load
        '進捗表示ラベル初期化
        Me.lblCount.Text = "0"
        ' Total work is the number of dimension entries across all features, e.g. two features
        ' with 3 and 2 entries show "5". The worker's count is compared against this.
        Dim allCount As Integer = 0
        For Each pair As KeyValuePair(Of String, Dictionary(Of String, String)) In _TargetFeatRenameDic
            allCount += pair.Value.Count
        Next
        Me.lblAllCount.Text = allCount.ToString()
    End Sub

    ''' <summary>
    ''' Starting the worker in Shown rather than Load lets the form appear, with its labels
    ''' initialised, before any SolidWorks calls run.
    ''' </summary>
    Private Sub ProgressForm_Dim_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        'BackgroundWorker に引数を渡す
        Dim argv As Tuple(Of SldWorks, Dictionary(Of String, Dictionary(Of String, String)), Dictionary(Of String, HashSet(Of String))) = Tuple.Create(Me._swApp, Me._TargetFeatRenameDic, Me._FeatDimNameDic)

        ' ReportProgress throws unless WorkerReportsProgress is set, so both flags must be set
        ' before RunWorkerAsync.
        Me.bwRenameDim.WorkerReportsProgress = True
        Me.bwRenameDim.WorkerSupportsCancellation = True

        Me.bwRenameDim.RunWorkerAsync(argv)
    End Sub

    ''' <summary>
    ''' DoWorkイベントハンドラ
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' BackgroundWorkerスレッド上でSolidWorks API処理を行う
    ''' </remarks>
    Private Sub bwRenameDim_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bwRenameDim.DoWork
        Dim bw As BackgroundWorker = TryCast(sender, BackgroundWorker)

        'BackgroundWorker に渡された引数を受け取る
        Dim argv As Tuple(Of SldWorks, Dictionary(Of String, Dictionary(Of String, String)), Dictionary(Of String, HashSet(Of String))) = TryCast(e.Argument, Tuple(Of SldWorks, Dictionary(Of String, Dictionary(Of String, String)), Dictionary(Of String, HashSet(Of String))))
        ' The worker reads everything from the tuple built in Shown rather than from the form's
        ' fields.
        Dim swApp As SldWorks = argv.Item1
        Dim TargetFeatRenameDic As Dictionary(Of String, Dictionary(Of String, String)) = argv.Item2
        Dim FeatDimNameDic As Dictionary(Of String, HashSet(Of String)) = argv.Item3

        '戻り値
        '処理終了結果
        Dim localResult As Boolean = False
        '処理終了結果メッセージ
        Dim localResultMessage As String = ""

        Dim DimRenameDic As Dictionary(Of String, String) = Nothing

        ' Collects failures per feature with case-insensitive names. It is created per run and
        ' returned through e.Result, never written to the form directly.
        Dim ErrorDic As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        ' Reused for whichever feature's error map was last fetched or created by TryGetValue/Add.
        Dim ErrorFeatDimDic As Dictionary(Of String, String) = Nothing
        ' The form fields are filled from these locals only in RunWorkerCompleted.
        Dim localErrorStrList As New List(Of String)

        'SolidWorks オブジェクト
        Dim swModel As ModelDoc2 = Nothing
        Dim swPartDoc As PartDoc = Nothing
        Dim swFeat As Feature = Nothing
        Dim swDim As Dimension = Nothing
        '変数宣言
        Dim Feat As String
        Dim DimReadName As String
        Dim DimRenameName As String
        Dim HashAllDimName As HashSet(Of String) = Nothing
        Dim RawDimName As String = ""   '現在名称
        Dim NewDimName As String = ""   '寸法変更名称
        ' One timestamp, to the second, is taken for the whole run, so every temporary name in a
        ' run shares it and differs only by its counter.
        Dim SuffixDateTime As String = Now.ToString("yyyyMMddHHmmss") '重複回避用　日時付与のための文字列

        'フィーチャーの寸法名と寸法名の既存辞書
        Dim TempRenameDimDic As New Dictionary(Of String, KeyValuePair(Of String, String))(StringComparer.OrdinalIgnoreCase)
        ' Starts at -1 so the first increment yields 0. It counts processed entries and is what
        ' the progress label shows.
        Dim forCount As Integer = -1
        ' Progress is reported at most about once a second, when this stopwatch has passed 1000
        ' ms, to limit cross-thread UI updates.
        Dim sw = Stopwatch.StartNew()

        Try
            'アクティブドキュメントを取得する
            swModel = TryCast(swApp.ActiveDoc, ModelDoc2)
            ' If there is no active document this is Nothing, and each FeatureByName call below
            ' throws into the per-feature Catch, so every feature is logged as not found.
            swPartDoc = swModel
            For Each Pair As KeyValuePair(Of String, Dictionary(Of String, String)) In TargetFeatRenameDic
                Feat = Pair.Key
                DimRenameDic = Pair.Value
                ' The lookup sits outside the per-feature Try. A feature name missing from this
                ' dictionary therefore ends the whole run in the outer Catch with Result False.
                HashAllDimName = FeatDimNameDic(Feat)
                Try 'フィーチャー取得時の例外対応
                    '指定されたフィーチャー名のフィーチャーを取得する
                    swFeat = TryCast(swPartDoc.FeatureByName(Feat), Feature)

                    'フィーチャー配下の寸法を処理する
                    For Each FeatDimPair As KeyValuePair(Of String, String) In DimRenameDic
                        forCount += 1
                        If sw.ElapsedMilliseconds >= 1000 Then
                            ' Dimensions still under a temporary name are not counted yet. E.g. at
                            ' forCount = 2 with one dimension parked, 1 is reported. The value is
                            ' a count, not a percentage.
                            bw.ReportProgress(forCount - TempRenameDimDic.Count)
                            sw.Restart()
                        End If
                        ''１秒単位で進捗表示をする　少し重いがユーザビリティとかは…
                        'ストップウォッチをリセットして再スタート

                        DimReadName = FeatDimPair.Key
                        DimRenameName = FeatDimPair.Value

                        Try
                            Try '寸法取得時にエラー対応
                                ' If the parameter is missing or not a Dimension, swDim is Nothing
                                ' and reading its Name throws. That is caught below as a rename
                                ' failure. If swFeat is Nothing, this line throws and the failure
                                ' is logged as the dimension not being found.
                                swDim = TryCast(swFeat.Parameter(DimReadName), Dimension)

                                Try '各寸法変更時にエラー対応 
                                    ''旧寸法名
                                    RawDimName = swDim.Name
                                    ' A new name is applied directly only when it is not in the
                                    ' feature's name set. This allows swaps: with D1→D2 and D2→D1
                                    ' and both names in the set, each dimension first gets a
                                    ' temporary name, and the second pass gives each its final
                                    ' name.
                                    If Not HashAllDimName.Contains(DimRenameName) Then
                                        '既存寸法名に重複しなければ
                                        ''寸法名の変更
                                        swDim.Name = DimRenameName

                                        ' A direct rename that took skips the unchanged-name check
                                        ' below; a refused one is logged there.
                                        If swDim.Name <> RawDimName Then Continue For
                                    Else
                                        ' The temporary name is the current name, the run
                                        ' timestamp and a counter. The counter tries 1 to 100 and
                                        ' takes the first candidate not in the name set. If all
                                        ' 100 are taken, the loop ends with the name unchanged,
                                        ' and that is logged as a failure just below.
                                        Dim suffixCount As Integer = 1
                                        Do
                                            NewDimName = RawDimName & "_" & SuffixDateTime & "_" & suffixCount.ToString()
                                            If Not HashAllDimName.Contains(NewDimName) Then
                                                '新寸法名が既存名と被らない場合
                                                ''寸法名の変更
                                                swDim.Name = NewDimName
                                                ' Keyed by the temporary name, because the second
                                                ' pass must look the dimension up under that name.
                                                ' The value keeps the original read name and the
                                                ' final name.
                                                TempRenameDimDic.Add(NewDimName, FeatDimPair)
                                                Exit Do
                                            Else
                                                suffixCount += 1
                                                Continue Do
                                            End If
                                        Loop While (suffixCount <= 100) '無謀な回数試行させない
                                    End If

                                    '名称変更できなかった場合
                                    If swDim.Name = RawDimName Then
                                        ' Reached when the direct rename was refused, or when no
                                        ' temporary name was applied. A successful temporary
                                        ' rename changes the name, so it skips this block and is
                                        ' finished in the second pass.
                                        If Not ErrorDic.TryGetValue(Feat, ErrorFeatDimDic) Then
                                            ErrorFeatDimDic = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                                            ErrorDic.Add(Feat, ErrorFeatDimDic)
                                        End If
                                        ErrorFeatDimDic.Add(DimReadName, DimRenameName)
                                        localErrorStrList.Add("フィーチャー" & Feat & "の寸法" & DimReadName & "の名前が変更できません。")
                                    End If

                                Catch ex As Exception
                                    '名称変更に失敗した場合
                                    If Not ErrorDic.TryGetValue(Feat, ErrorFeatDimDic) Then
                                        ErrorFeatDimDic = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                                        ErrorDic.Add(Feat, ErrorFeatDimDic)
                                    End If
                                    ErrorFeatDimDic.Add(DimReadName, DimRenameName)
                                    ' Errors are keyed by the read name from the request, so the
                                    ' caller can match them to its own input.
                                    localErrorStrList.Add("フィーチャー" & Feat & "の寸法" & DimReadName & "の名前が変更できません。" & vbCrLf & ex.Message)
                                End Try

                            Catch ex As Exception
                                '寸法取得に失敗した場合
                                If Not ErrorDic.TryGetValue(Feat, ErrorFeatDimDic) Then
                                    ErrorFeatDimDic = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                                    ErrorDic.Add(Feat, ErrorFeatDimDic)
                                End If
                                ErrorFeatDimDic.Add(DimReadName, DimRenameName)
                                localErrorStrList.Add("フィーチャー" & Feat & "の寸法" & DimReadName & "が取得できません。" & vbCrLf & ex.Message)
                            End Try
                        Finally
                            If Not swDim Is Nothing Then
                                ' Runs on every path, including Continue For after a successful
                                ' rename, so each Dimension COM object is released before the next
                                ' one is fetched.
                                If Marshal.IsComObject(swDim) Then Marshal.ReleaseComObject(swDim)
                                swDim = Nothing
                            End If
                        End Try
                    Next

                    ' The second pass runs after every dimension of this feature has been visited.
                    ' Names left free by dimensions parked under temporary names can then be
                    ' taken.
                    If TempRenameDimDic.Count > 0 Then
                        forCount -= TempRenameDimDic.Count '全行程から一時行程を引き、前処理行程へ日時名変更行程のカウント数を戻す
                        ' Keeps the count continuous: e.g. 3 entries with 1 parked leave forCount
                        ' at 2; it is cut back to 1, and this loop brings it back to 2.
                        For Each FeatDimPair As KeyValuePair(Of String, KeyValuePair(Of String, String)) In TempRenameDimDic
                            forCount += 1
                            If sw.ElapsedMilliseconds >= 1000 Then
                                bw.ReportProgress(forCount)
                                sw.Restart()
                            End If
                            ''１秒単位で進捗表示をする　少し重いがユーザビリティとかは…
                            'ストップウォッチをリセットして再スタート

                            '一時名前提で書いている【日時付与の一時変更処理以降】
                            DimReadName = FeatDimPair.Key
                            ' DimReadName is now the temporary name, used for the lookup. The
                            ' original read name is FeatDimPair.Value.Key.
                            DimRenameName = FeatDimPair.Value.Value

                            Try
                                Try '寸法取得時にエラー対応
                                    swDim = TryCast(swFeat.Parameter(DimReadName), Dimension)

                                    Try '各寸法変更時にエラー対応
                                        RawDimName = swDim.Name

                                        swDim.Name = DimRenameName '最終確定

                                        ' An unchanged name means the final name was refused. The
                                        ' dimension is then set back to its original name, not
                                        ' left under the temporary one, and the original name is
                                        ' logged.
                                        If swDim.Name = RawDimName Then
                                            ' If the final name did not take, the dimension still
                                            ' has its temporary name, so it is put back to its
                                            ' original read name and logged as not renamed.
                                            If Not swDim.Name = FeatDimPair.Value.Key Then
                                                '一時名状態若しくは変更失敗時
                                                swDim.Name = FeatDimPair.Value.Key
                                            End If
                                            If Not ErrorDic.TryGetValue(Feat, ErrorFeatDimDic) Then
                                                ErrorFeatDimDic = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                                                ErrorDic.Add(Feat, ErrorFeatDimDic)
                                            End If
                                            ErrorFeatDimDic.Add(FeatDimPair.Value.Key, DimRenameName)
                                            localErrorStrList.Add("フィーチャー" & Feat & "の寸法" & FeatDimPair.Value.Key & "の名前が変更できません。")
                                        End If

                                    Catch ex As Exception
                                        '一時名状態で終了する
                                        If Not ErrorDic.TryGetValue(Feat, ErrorFeatDimDic) Then
                                            ErrorFeatDimDic = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                                            ErrorDic.Add(Feat, ErrorFeatDimDic)
                                        End If
                                        ' If setting a name throws here, the dimension may keep
                                        ' its temporary name. The error is still keyed by the
                                        ' original read name.
                                        ErrorFeatDimDic.Add(FeatDimPair.Value.Key, DimRenameName)
                                        localErrorStrList.Add("フィーチャー" & Feat & "の寸法" & DimReadName & "の名前が変更できません。" & vbCrLf & ex.Message)
                                    End Try

                                Catch ex As Exception
                                    '寸法取得に失敗した場合
                                    If Not ErrorDic.TryGetValue(Feat, ErrorFeatDimDic) Then
                                        ErrorFeatDimDic = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                                        ErrorDic.Add(Feat, ErrorFeatDimDic)
                                    End If
                                    ' In this lookup-failure case only the error dictionary is
                                    ' updated; no message is added to the list.
                                    ErrorFeatDimDic.Add(FeatDimPair.Value.Key, DimRenameName)
                                End Try
                            Finally
                                If Not swDim Is Nothing Then
                                    If Marshal.IsComObject(swDim) Then Marshal.ReleaseComObject(swDim)
                                    swDim = Nothing
                                End If
                            End Try
                        Next
                        ' Cleared per feature, so temporary names and the count adjustment never
                        ' carry over to the next feature.
                        TempRenameDimDic.Clear()
                    End If

                Catch ex As Exception
                    If Not ErrorDic.TryGetValue(Feat, ErrorFeatDimDic) Then
                        ' A feature-level failure is recorded with a Nothing map unless the
                        ' feature already has dimension errors, which are then kept.
                        ErrorDic.Add(Feat, Nothing)
                    End If
                    localErrorStrList.Add("フィーチャー" & Feat & "が取得できません。" & vbCrLf & ex.Message)
                Finally
                    If Not swFeat Is Nothing Then
                        ' Released in Finally so each Feature COM object is freed even when its
                        ' processing failed.
                        If Marshal.IsComObject(swFeat) Then Marshal.ReleaseComObject(swFeat)
                        swFeat = Nothing
                    End If
                End Try
            Next
            ' True means the loop finished, not that every rename succeeded; individual failures
            ' are only in ErrorDic and the message list.
            localResult = True
            localResultMessage = "寸法名の変更が終了しました。"
        Catch ex As Exception
            localErrorStrList.Add("寸法名の変更処理中に例外発生" & vbCrLf & ex.Message & vbCrLf)
            localResult = False
            localResultMessage = "寸法名の変更処理中に例外発生" & vbCrLf & ex.Message
        Finally
            ' swPartDoc was taken from swModel, so only swModel is released here.
            swPartDoc = Nothing
            If Not swModel Is Nothing Then
                If Marshal.IsComObject(swModel) Then Marshal.ReleaseComObject(swModel)
                swModel = Nothing
            End If
            ' Set in Finally so RunWorkerCompleted always receives a result tuple, whether the run
            ' finished or failed in the outer Catch.
            e.Result = Tuple.Create(localResult, localResultMessage, ErrorDic, localErrorStrList)
        End Try
    End Sub


    ''' <summary>
    ''' ProgressChangedイベントハンドラ
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' BackgroundWorkerの状態を表示する
    ''' Loadイベントの終了後に呼ばれる
    ''' </remarks>
    Private Sub bwRenameDim_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles bwRenameDim.ProgressChanged
        ' Runs on the UI thread and shows the processed count sent by ReportProgress, next to the
        ' total set in Load.
        Me.lblCount.Text = e.ProgressPercentage.ToString()
    End Sub

    ''' <summary>
    ''' RunWorkerCompletedイベントハンドラ
    ''' DoWorkの処理が終了すると呼ばれる
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' ここでは、return してきた値を見て、何かしたいことがある場合に使う
    ''' </remarks>
    Private Sub bwRenameDim_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwRenameDim.RunWorkerCompleted
        Dim resultTuple As Tuple(Of Boolean, String, Dictionary(Of String, Dictionary(Of String, String)), List(Of String))
        ' Runs on the UI thread after DoWork. The tuple order must match the one built at the end
        ' of DoWork.
        resultTuple = TryCast(e.Result, Tuple(Of Boolean, String, Dictionary(Of String, Dictionary(Of String, String)), List(Of String)))
        _Result = resultTuple.Item1
        _ResultMessage = resultTuple.Item2
        _ErrorFeatDic = resultTuple.Item3
        _ErrorStrList = resultTuple.Item4
        ' The dialog result is OK even when Result is False, so callers must check Result,
        ' ErrorFeatDic and ErrorStrList to tell success from failure.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
End Class
