' Stand-ins for the SolidWorks constants, the add-in interface and SolidWorksTools' attribute:
' only what the add-in names.
Namespace SolidWorks.Interop.swconst
    Public Enum swDocumentTypes_e
        swDocNONE = 0
        swDocPART = 1
    End Enum
End Namespace

Namespace SolidWorks.Interop.swpublished
    ' The add-in class implements this; SolidWorks calls ConnectToSW and DisconnectFromSW on it.
    Public Interface SwAddin
        Function ConnectToSW(ThisSW As Object, Cookie As Integer) As Boolean
        Function DisconnectFromSW() As Boolean
    End Interface
End Namespace

Namespace SolidWorksTools
    <AttributeUsage(AttributeTargets.Class)>
    Public Class SwAddinAttribute
        Inherits Attribute
        Public Property Description As String
        Public Property Title As String
        Public Property LoadAtStartup As Boolean
    End Class
End Namespace
