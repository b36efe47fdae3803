''' <summary>
''' Immutable result holder: the constructor stores a success flag, a display string and an
''' error-string array once, and the read-only properties return them unchanged, the array as the
''' same stored instance.
''' </summary>
Public Class ResultDataClass

    Private _Result As Boolean
    Private _ShowStr As String
    Private _ErrorStrArr As String()

    Public ReadOnly Property Result As Boolean
        Get
            Return _Result
        End Get
    End Property
    Public ReadOnly Property ShowStr As String
        Get
            Return _ShowStr
        End Get
    End Property

    Public ReadOnly Property ErrorStrArr As String()
        Get
            Return _ErrorStrArr
        End Get
    End Property

    Public Sub New(Result As Boolean, ShowStr As String, ErrorStrArr As String())
        _Result = Result
        _ShowStr = ShowStr
        _ErrorStrArr = ErrorStrArr
    End Sub
End Class
