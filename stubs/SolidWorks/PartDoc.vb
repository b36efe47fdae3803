' Stand-in for SolidWorks (a CAD system, not rebuilt here): one in-memory part, its features in
' model order and its dimensions. New, AddFeature, AddSubFeature, AddDimension and ShowDimension
' build such a part; the other members are the ones the add-in calls.
Namespace SolidWorks.Interop.sldworks

    Public Class ModelDoc2
        Public ReadOnly Property Name As String
        ' Top-level features in model order.
        Friend ReadOnly TopFeatures As New List(Of Feature)
        ' Every feature of the part, top-level or not.
        Friend ReadOnly AllFeatures As New List(Of Feature)
        Friend Dirty As Boolean

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public Function FirstFeature() As Object
            Return TopFeatures.FirstOrDefault()
        End Function

        Public Function GetSaveFlag() As Boolean
            Return Dirty
        End Function

        Public Function Save3(options As Integer, ByRef errors As Integer, ByRef warnings As Integer) As Boolean
            Dirty = False
            Return True
        End Function
    End Class

    Public Class PartDoc
        Inherits ModelDoc2

        Public Sub New(name As String)
            MyBase.New(name)
        End Sub

        ''' <summary>Adds a feature at the end of the model; listed at top level unless topLevel is False.</summary>
        Public Function AddFeature(name As String, typeName As String, Optional topLevel As Boolean = True) As Feature
            Dim feat As New Feature(Me, name, typeName)
            AllFeatures.Add(feat)
            If topLevel Then TopFeatures.Add(feat)
            Return feat
        End Function

        Public Function FeatureByName(name As String) As Object
            Return AllFeatures.FirstOrDefault(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class Feature
        Friend ReadOnly Part As ModelDoc2
        Private ReadOnly TypeName As String
        Private FeatName As String
        Private ReadOnly SubFeatures As New List(Of Feature)
        Private ReadOnly Shown As New List(Of DisplayDimension)
        Friend ReadOnly Owned As New List(Of Dimension)
        ' The feature whose sub-features the last walk reached this one through.
        Private WalkParent As Feature

        Friend Sub New(part As ModelDoc2, name As String, typeName As String)
            Me.Part = part
            Me.FeatName = name
            Me.TypeName = typeName
        End Sub

        ' A name that another feature of the part holds (case ignored) is refused: the name stays.
        Public Property Name As String
            Get
                Return FeatName
            End Get
            Set(value As String)
                If Part.AllFeatures.Any(Function(f) f IsNot Me AndAlso String.Equals(f.FeatName, value, StringComparison.OrdinalIgnoreCase)) Then Return
                FeatName = value
                Part.Dirty = True
            End Set
        End Property

        Public Function GetTypeName2() As String
            Return TypeName
        End Function

        Public Sub AddSubFeature(subFeature As Feature)
            SubFeatures.Add(subFeature)
        End Sub

        ''' <summary>A dimension this feature owns and displays.</summary>
        Public Function AddDimension(name As String) As Dimension
            Dim dimension As New Dimension(Me, name)
            Owned.Add(dimension)
            ShowDimension(dimension)
            Return dimension
        End Function

        ''' <summary>Displays a dimension, which may be owned by another feature.</summary>
        Public Sub ShowDimension(dimension As Dimension)
            Shown.Add(New DisplayDimension(dimension))
        End Sub

        ' The item after item in list, or Nothing.
        Private Shared Function NextIn(Of T As Class)(list As List(Of T), item As T) As T
            Dim i = list.IndexOf(item)
            Return If(i >= 0 AndAlso i + 1 < list.Count, list(i + 1), Nothing)
        End Function

        Public Function GetNextFeature() As Object
            Return NextIn(Part.TopFeatures, Me)
        End Function

        Public Function GetFirstSubFeature() As Object
            If SubFeatures.Count = 0 Then Return Nothing
            SubFeatures(0).WalkParent = Me
            Return SubFeatures(0)
        End Function

        Public Function GetNextSubFeature() As Object
            If WalkParent Is Nothing Then Return Nothing
            Dim following = NextIn(WalkParent.SubFeatures, Me)
            If following IsNot Nothing Then following.WalkParent = WalkParent
            Return following
        End Function

        Public Function GetFirstDisplayDimension() As Object
            Return Shown.FirstOrDefault()
        End Function

        Public Function GetNextDisplayDimension(previous As Object) As Object
            Return NextIn(Shown, TryCast(previous, DisplayDimension))
        End Function

        ' Finds a dimension this feature owns by its current name.
        Public Function Parameter(name As String) As Object
            Return Owned.FirstOrDefault(Function(d) String.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class DisplayDimension
        Private ReadOnly Dimension As Dimension

        Friend Sub New(dimension As Dimension)
            Me.Dimension = dimension
        End Sub

        Public Function GetDimension2(index As Integer) As Dimension
            Return Dimension
        End Function
    End Class

    Public Class Dimension
        Private ReadOnly Owner As Feature
        Private DimName As String

        Friend Sub New(owner As Feature, name As String)
            Me.Owner = owner
            Me.DimName = name
        End Sub

        ' A name that another dimension of the owning feature holds (case ignored) is refused.
        Public Property Name As String
            Get
                Return DimName
            End Get
            Set(value As String)
                If Owner.Owned.Any(Function(d) d IsNot Me AndAlso String.Equals(d.DimName, value, StringComparison.OrdinalIgnoreCase)) Then Return
                DimName = value
                Owner.Part.Dirty = True
            End Set
        End Property

        ' name@ownerFeature@partName, following renames.
        Public ReadOnly Property FullName As String
            Get
                Return DimName & "@" & Owner.Name & "@" & Owner.Part.Name
            End Get
        End Property
    End Class

End Namespace
