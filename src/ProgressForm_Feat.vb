' Shows a progress dialog while a background worker renames features of the active part, using a
' dictionary that maps each current feature name to its new name. The constructor stores the
' application object and the dictionary. Load shows the total count, and Shown starts the worker
' with both passed as a tuple. DoWork renames in two passes: any feature whose direct rename does
' not take effect is first moved to a temporary name, and then renamed to its target in a second
' pass. The outcome travels back through e.Result, and RunWorkerCompleted copies it into the
' read-only properties before closing the dialog.
Option Strict On
Option Explicit On

Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.sldworks

''' <summary>
''' Solidworks Tools FeatureRenameDimension
''' フィーチャー名を変更する
''' 2025/01/22
''' </summary>
Public Class ProgressForm_Feat
    Private _swApp As SldWorks
    ''' <summary>
    ''' Keys are the features' current names and values are the names they should get.
    ''' </summary>
    Private _TargetRenameDic As Dictionary(Of String, String)
    Private DlgTitle As String

    ''' <summary>
    ''' フィールド
    ''' </summary>
    Private _Result As Boolean
    ''' <summary>
    ''' These four fields are set only in RunWorkerCompleted, so the properties return Nothing until
    ''' the worker has finished.
    ''' </summary>
    Private _ResultMessage As String
    Private _ErrorDic As Dictionary(Of String, String)
    Private _ErrorStrList As List(Of String)

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    Public Sub New(ByVal swApp As SldWorks, TargetRenameDic As Dictionary(Of String, String))
        MyBase.New()

        '-- Windows フォーム デザイナでこの呼び出しが必要です。
        InitializeComponent()

        '-- InitializeComponent() 呼び出しの後で初期化を追加します。
        _swApp = swApp
        ' The worker enumerates this same dictionary object, so the caller should not change it
        ' while the dialog is running.
        _TargetRenameDic = TargetRenameDic
        DlgTitle = Me.Text
    End Sub

    ''' <summary>
    ''' 処理結果プロパティ
    ''' </summary>
    Public ReadOnly Property Result As Boolean
        Get
            Return _Result
        End Get
    End Property
    Public ReadOnly Property ResultMessage As String
        Get
            Return _ResultMessage
        End Get
    End Property
    Public ReadOnly Property ErrorDic As Dictionary(Of String, String)
        Get
            Return _ErrorDic
        End Get
    End Property
    Public ReadOnly Property ErrorStrList As List(Of String)
        Get
            Return _ErrorStrList
        End Get
    End Property

    ''' <summary>
    ''' フォームロード時の処理
    ''' </summary>
    Private Sub ProgressFeat_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.lblCount.Text = "0"
        ' lblCount starts at zero and is later updated only by ProgressChanged.
        Me.lblAllCount.Text = _TargetRenameDic.Count.ToString()
    End Sub

    ''' <summary>
    ''' フォームShown時の処理
    ''' </summary>
    Private Sub ProgressFeat_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' バックグラウンドワーカーにデータを渡す
        Dim dicTpl As Tuple(Of SldWorks, Dictionary(Of String, String)) = Tuple.Create(Of SldWorks, Dictionary(Of String, String)) _
            (_swApp, _TargetRenameDic)

        ' プログレスフォームバー表示
        bwRenameFeat.WorkerReportsProgress = True
        bwRenameFeat.WorkerSupportsCancellation = True
        ' The worker is started in Shown rather than Load, so the dialog is already visible when
        ' the work begins.
        bwRenameFeat.RunWorkerAsync(dicTpl)
    End Sub

    ''' <summary>
    ''' バックグラウンドワーカーイベントハンドラ
    ''' </summary>
    Private Sub bwRenameFeat_DoWork(ByVal sender As Object, _
        ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bwRenameFeat.DoWork

        ' 現在のバックグラウンドワーカー
        Dim bw As System.ComponentModel.BackgroundWorker = _
            TryCast(sender, System.ComponentModel.BackgroundWorker)

        ' ワーカーに渡された値を取得する１つ目の要素はSldWorks2つめは対象辞書
        Dim dicTpl As Tuple(Of SldWorks, Dictionary(Of String, String)) = _
            TryCast(e.Argument, Tuple(Of SldWorks, Dictionary(Of String, String)))
        Dim swApp As SldWorks = dicTpl.Item1
        Dim TargetDic As Dictionary(Of String, String) = dicTpl.Item2

        Dim localResult As Boolean = False
        Dim localResultMessage As String = ""
        ' Failed pairs are keyed by original name, compared case-insensitively, and Add throws if
        ' the same key is logged twice.
        Dim localErrorDic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim localErrorStrList As New List(Of String)

        Dim swModel As ModelDoc2 = Nothing
        Dim swPart As PartDoc = Nothing

        Dim swFeat As Feature = Nothing
        Dim _featName, _newFeatName, _oldFeatName As String
        Dim _oldFeatName_half As String = ""
        ' A timestamp down to the second goes into every temporary name, which makes a clash with
        ' an existing feature name unlikely.
        Dim _Date As String = Now.ToString("yyyyMMddHHmmss")

        ' Maps each temporary name to the original (old name, new name) pair so the second pass
        ' knows the final target.
        Dim tempRenameDic As New Dictionary(Of String, KeyValuePair(Of String, String))(StringComparer.OrdinalIgnoreCase)
        ' Starts at -1 so that the first item gets the zero-based index 0.
        Dim CurCount As Integer = -1

        ' Limits progress reports to at most one per second so the UI thread is not flooded.
        Dim sw As Stopwatch = Stopwatch.StartNew()  ' プログレスバーの進捗状況確認の頻度を制御するため使用

        Try
            swModel = TryCast(swApp.ActiveDoc, ModelDoc2)
            ' A non-part document makes CType throw, which the outer Catch reports as an overall
            ' failure, and no document leaves swPart as Nothing, so each lookup fails separately.
            swPart = CType(swModel, PartDoc)

            '-- フィーチャー名の変更
            'まずは一回名前を総当たりで変更する
            For Each targetObj As KeyValuePair(Of String, String) In TargetDic
                CurCount += 1

                'プログレスバーに進捗状況を通知する
                If sw.ElapsedMilliseconds >= 1000 Then
                    ' Parked features are not counted as done: at index 9 with 3 parked, the
                    ' dialog shows 6.
                    bw.ReportProgress(CurCount - tempRenameDic.Count)
                    sw.Restart()
                End If

                _featName = targetObj.Key
                _newFeatName = targetObj.Value

                Try
                    ' シェイプフィーチャー取得
                    swFeat = CType(swPart.FeatureByName(_featName), Feature)

                ' A lookup that returns Nothing fails on swFeat.Name and lands in the inner Catch,
                ' so the "cannot be obtained" message appears only when FeatureByName itself
                ' throws.
                Try
                    _oldFeatName = swFeat.Name
                    swFeat.Name = _newFeatName

                    ' A rename that does not take effect is detected by reading the name back, not
                    ' by an exception, and a new name equal to the old one also takes this route.
                    If swFeat.Name = _oldFeatName Then
                        ' Tries up to 100 suffixed names, for example Boss1_20250101120000_1, and
                        ' parks the feature under the first one that is accepted.
                        For i As Integer = 1 To 100
                            _oldFeatName_half = _oldFeatName + "_" + _Date + "_" + i.ToString
                            swFeat.Name = _oldFeatName_half
                            If swFeat.Name = _oldFeatName_half Then
                                tempRenameDic.Add(_oldFeatName_half, targetObj)
                                Exit For
                            End If
                        Next

                        ' If no temporary name was accepted, the feature keeps its old name and
                        ' the pair is logged as failed.
                        If swFeat.Name <> _oldFeatName_half Then
                            localErrorDic.Add(_featName, _newFeatName)
                            localErrorStrList.Add("フィーチャー" & _featName & "の名前が変更できません。")
                        End If
                    End If

                Catch ex As Exception
                    localErrorDic.Add(_featName, _newFeatName)
                    localErrorStrList.Add("フィーチャー" & _featName & "の名前が変更できません。" + vbCrLf + ex.Message)
                End Try

                Catch ex As Exception
                    localErrorDic.Add(_featName, _newFeatName)
                    localErrorStrList.Add("フィーチャー" & _featName & "が取得できません。" + vbCrLf + ex.Message)
                Finally
                    ' The COM wrapper is released on every iteration so that references do not
                    ' pile up over a long list.
                    If swFeat IsNot Nothing Then
                        If System.Runtime.InteropServices.Marshal.IsComObject(swFeat) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(swFeat)
                        swFeat = Nothing
                    End If
                End Try
            Next

            '-- 古い名前から新しい名前に変える
            If tempRenameDic.Count > 0 Then
                ' プログレスバーをクリア
                CurCount -= tempRenameDic.Count
                ' CurCount is rewound by the parked count first: 10 items with 3 parked end at 9,
                ' drop to 6, and count 7, 8 and 9 here.
                For Each targetObj As KeyValuePair(Of String, KeyValuePair(Of String, String)) In tempRenameDic
                    CurCount += 1

                    'プログレスバーに進捗状況を通知する
                    If sw.ElapsedMilliseconds >= 1000 Then
                        bw.ReportProgress(CurCount)
                        sw.Restart()
                    End If

                    _featName = targetObj.Key
                    _newFeatName = targetObj.Value.Value
                    Try
                        ' シェイプフィーチャー取得
                        swFeat = TryCast(swPart.FeatureByName(_featName), Feature)

                        Try
                            _oldFeatName = swFeat.Name
                            swFeat.Name = _newFeatName

                            ' If the final name is still refused, the feature goes back to its
                            ' original name so that no temporary name is left in the part, and
                            ' the pair is logged as not renamed.
                            If swFeat.Name = _oldFeatName Then
                                If swFeat.Name <> targetObj.Value.Key Then
                                    swFeat.Name = targetObj.Value.Key
                                End If
                                ' Errors here are logged under the original name, not the
                                ' temporary one, so that ErrorDic keys match the caller's
                                ' dictionary.
                                localErrorDic.Add(targetObj.Value.Key, targetObj.Value.Value)
                                localErrorStrList.Add("フィーチャー" & targetObj.Value.Key & "の名前が変更できません。")
                            End If
                        Catch ex As Exception
                            localErrorDic.Add(targetObj.Value.Key, targetObj.Value.Value)
                            localErrorStrList.Add("フィーチャー" & _featName & "の名前が変更できません。" + vbCrLf + ex.Message)
                        End Try

                    Catch ex As Exception
                        localErrorDic.Add(targetObj.Value.Key, targetObj.Value.Value)
                        localErrorStrList.Add("フィーチャー" & _featName & "が取得できません。" + vbCrLf + ex.Message)
                    Finally
                        If swFeat IsNot Nothing Then
                            If System.Runtime.InteropServices.Marshal.IsComObject(swFeat) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(swFeat)
                            swFeat = Nothing
                        End If
                    End Try
                Next

            End If

            ' Set to True even when individual features failed, and only an exception outside the
            ' per-feature handling sets it to False.
            localResult = True
            localResultMessage = "フィーチャー名の変更が終了しました。"

        Catch ex As Exception
            localErrorStrList.Add("フィーチャー名の変更処理中に例外" + vbCrLf + ex.Message)

            localResult = False
            localResultMessage = "フィーチャー名の変更処理中に例外" + vbCrLf + ex.Message
        Finally
            sw.Stop()
            swPart = Nothing
            If swModel IsNot Nothing Then
                ' The model reference is released last, after every feature wrapper has already
                ' been released.
                If System.Runtime.InteropServices.Marshal.IsComObject(swModel) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(swModel)
                swModel = Nothing
            End If
            ' The result is assigned in Finally, so a tuple is returned on both success and
            ' failure.
            e.Result = Tuple.Create(Of Boolean, String, _
                           Dictionary(Of String, String), List(Of String))(localResult, localResultMessage, localErrorDic, localErrorStrList)
        End Try

    End Sub

    ''' <summary>
    ''' バックグラウンドワーカー:進捗変更イベントハンドラ
    ''' </summary>
    Private Sub bwRenameFeat_ProgressChanged(ByVal sender As Object, _
        ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bwRenameFeat.ProgressChanged

        ''プログレスバーの値を変更する
        lblCount.Text = e.ProgressPercentage.ToString()

    End Sub

    ''' <summary>
    ''' バックグラウンドワーカー:プロセス完了時の処理
    ''' </summary>
    Private Sub bwRenameFeat_RunWorkerCompleted(ByVal sender As Object, _
    ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwRenameFeat.RunWorkerCompleted
        ' The tuple order (result, message, error dictionary, error messages) must match what
        ' DoWork puts into e.Result.
        Dim resultTuple As Tuple(Of Boolean, String, _
                                 Dictionary(Of String, String), List(Of String)) = _
            TryCast(e.Result, Tuple(Of Boolean, String, _
                                    Dictionary(Of String, String), List(Of String)))
        _Result = resultTuple.Item1
        _ResultMessage = resultTuple.Item2
        _ErrorDic = resultTuple.Item3
        _ErrorStrList = resultTuple.Item4
        ' The dialog reports OK even when Result is False, so callers must check Result, ErrorDic
        ' and ErrorStrList.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

End Class
