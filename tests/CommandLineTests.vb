Imports System.Diagnostics

''' <summary>abkontroll.exe run under mono: options, finding the parameter file, the licence check.</summary>
Public Class CommandLineTests
    Inherits TestBase

    Private Shared Function Run(WorkDir As String, ParamArray Args As String()) As (Out As String, Code As Integer)
        ' The runner may shadow-copy the assembly; CodeBase is where it was built, beside the exe.
        Dim Exe = Path.Combine(Path.GetDirectoryName(New Uri(GetType(TestBase).Assembly.CodeBase).LocalPath), "abkontroll.exe")
        Dim Info As New ProcessStartInfo("mono", """" & Exe & """ " & String.Join(" ", Args)) With {
            .WorkingDirectory = WorkDir, .UseShellExecute = False, .RedirectStandardOutput = True}
        Using P = Process.Start(Info)
            Dim Out = P.StandardOutput.ReadToEnd()
            P.WaitForExit()
            Return (Out, P.ExitCode)
        End Using
    End Function

    Private Const Usage = "Kasutamine:", Licence = "Viga ArcGIS litsentsi hankimisel"

    <Fact>
    Public Sub OptionsHelpUnknownAndMissingValue()
        Dim r = Run(Dir, "-i")
        Assert.Equal(0, r.Code)
        Assert.Contains(Usage, r.Out)
        Assert.DoesNotContain(Licence, r.Out)

        r = Run(Dir, "-x")
        Assert.Equal(255, r.Code)
        Assert.Contains("Vigane parameeter: -x", r.Out)
        Assert.Contains(Usage, r.Out)

        ' -v before an unknown option silences it and the run goes on to the licence check.
        r = Run(Dir, "-v", "-x")
        Assert.Equal(255, r.Code)
        Assert.DoesNotContain("Vigane parameeter", r.Out)
        Assert.DoesNotContain(Usage, r.Out)
        Assert.Contains(Licence, r.Out)

        r = Run(Dir, "-f")
        Assert.Equal(255, r.Code)
        Assert.Contains(Usage, r.Out)
    End Sub

    <Fact>
    Public Sub ParameterFileLookupAndLicenceRefusal()
        Dim Other = Directory.CreateDirectory(Path.Combine(Dir, "muu")).FullName
        File.WriteAllText(Path.Combine(Other, "p.ini"), "")
        ' As given (a relative path; one starting with "/" would be an option), in the current
        ' folder, and the default one from the program's folder: each is found, and the run is
        ' refused at the licence check.
        For Each r In {Run(Dir, "muu/p.ini"), Run(Other, "p.ini"), Run(Other)}
            Assert.Equal(255, r.Code)
            Assert.Contains(Licence, r.Out)
        Next
        Dim NotFound = Run(Dir, "p.ini")
        Assert.Equal(255, NotFound.Code)
        Assert.Contains("Ei suuda leida parameetrite faili 'p.ini'", NotFound.Out)
        Assert.DoesNotContain(Licence, NotFound.Out)
    End Sub
End Class
