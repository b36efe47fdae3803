' Stands in for the host program (SolidWorks): does its part of loading the add-in and no more.
' Usage: PriviMexHost.exe [revision]   registers, loads and unloads the add-in (revision 32.0.0 by default)
'        PriviMexHost.exe /u           unregisters it
Module Program

    Function Main(args As String()) As Integer
        If args.Length > 0 AndAlso args(0) = "/u" Then
            SwAddin.UnregisterFunction(GetType(SwAddin))
            Console.WriteLine("PriviMex unregistered.")
            Return 0
        End If

        ' As the COM registration tool does.
        SwAddin.RegisterFunction(GetType(SwAddin))

        Dim startup = Registry.CurrentUser.OpenSubKey("Software\SolidWorks\AddInsStartup\{" & GetType(SwAddin).GUID.ToString() & "}")
        If startup Is Nothing OrElse CInt(startup.GetValue(Nothing, 0)) <> 1 Then
            Console.WriteLine("PriviMex is not set to load at start-up.")
            Return 1
        End If

        Dim revision = If(args.Length > 0, args(0), "32.0.0")
        Dim app As New SldWorks(revision)
        ' Through the add-in interface, as SolidWorks calls an add-in.
        Dim addin As SolidWorks.Interop.swpublished.SwAddin = New SwAddin()
        If Not addin.ConnectToSW(app, 1) Then
            Console.WriteLine("PriviMex did not load into SolidWorks " & revision & ".")
            Return 1
        End If
        Console.WriteLine("PriviMex loaded into SolidWorks " & revision & ".")
        addin.DisconnectFromSW()
        Return 0
    End Function

End Module
