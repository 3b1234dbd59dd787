Imports SolidWorks.Interop.sldworks

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A stand-in SolidWorks with TEMP, APPDATA (with its fabrikam and theorem folders) and a folder of
''' models of its own, as the start command lays them out.
''' </summary>
Public Class Session
    Public ReadOnly Sw As New SldWorks
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "Sw Test " & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Folder, "temp"))
        Directory.CreateDirectory(Path.Combine(Folder, "appdata", "fabrikam"))
        Directory.CreateDirectory(Path.Combine(Folder, "appdata", "theorem"))
        Environment.SetEnvironmentVariable("TEMP", Path.Combine(Folder, "temp"))
        Environment.SetEnvironmentVariable("APPDATA", Path.Combine(Folder, "appdata"))
    End Sub

    ''' <summary>Writes a file of the session's folder and gives its path.</summary>
    Public Function File(ByVal name As String, ByVal ParamArray lines() As String) As String
        Dim fileName As String = Path.Combine(Folder, name)
        Directory.CreateDirectory(Path.GetDirectoryName(fileName))
        System.IO.File.WriteAllLines(fileName, lines)
        Return fileName
    End Function

    ''' <summary>An assembly Top.SLDASM of two parts and a sub-assembly of one part.</summary>
    Public Function Assembly() As String
        File("models/bolt.sldprt", "part")
        File("models/plate.sldprt", "part")
        File("models/sub/pin.sldprt", "part")
        File("models/sub/hinge.SLDASM", "pin.sldprt")
        Return File("models/Top.SLDASM", "bolt.sldprt", "plate.sldprt", "sub/hinge.SLDASM")
    End Function

    Public Function InTemp(ByVal name As String) As String
        Return Path.Combine(Folder, "temp", name)
    End Function

    Public ReadOnly Property Page As PropertyManagerPage2
        Get
            Return Sw.ActivePage
        End Get
    End Property
End Class
