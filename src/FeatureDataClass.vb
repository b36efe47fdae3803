''' <summary>
''' A feature's name and its sub-features in model order, as RenameFeatureDimensionForm builds
''' the feature tree.
''' </summary>
Public Class FeatureDataClass

    Private ReadOnly _SubFeatList As New List(Of FeatureDataClass)

    Public ReadOnly Property FeatName As String

    Public ReadOnly Property SubFeatureCount As Integer
        Get
            Return _SubFeatList.Count
        End Get
    End Property

    Public ReadOnly Property SubFeatureArr As FeatureDataClass()
        Get
            Return _SubFeatList.ToArray
        End Get
    End Property

    Public Sub New(FeatName As String)
        Me.FeatName = FeatName
    End Sub

    Public Sub AddSubFeat(SubFeat As FeatureDataClass)
        _SubFeatList.Add(SubFeat)
    End Sub

End Class
