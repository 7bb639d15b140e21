' Stand-in for Prairie View, the microscope's own program, which can't be had here. It takes
' -li "<T-series XML>" as Spiral View starts it, loads that file and says what it loaded.
Imports System.Xml

Module modPrairieView
    Public Function Main(ByVal args As String()) As Integer
        If args.Length <> 2 OrElse args(0) <> "-li" Then
            Console.Error.WriteLine("Usage: ""Prairie View.exe"" -li ""T-Series XML""")
            Return 1
        End If
        Dim document As New XmlDocument
        document.Load(args(1))
        Console.WriteLine("Prairie View stand-in loaded " + args(1) + ": " + _
            document.SelectNodes("/PVScan/Sequence/Frame").Count.ToString + " frames, " + _
            document.SelectNodes("/PVScan/Sequence/Frame/File").Count.ToString + " files")
        Return 0
    End Function
End Module
