''' <summary>The button of RenameFeatureDimensionForm.</summary>
Public Class ButtonEx
    Inherits Button
End Class

''' <summary>The label of the progress forms.</summary>
Public Class LabelEx
    Inherits Label
End Class
