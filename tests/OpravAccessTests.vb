Imports System.IO
Imports System.Text
Imports Microsoft.Win32
Imports Xunit

' The tests share LocalDB.set, so they stay in one class and do not run in parallel.
Public Class OpravAccessTests
    Implements IDisposable

    ''' <summary>
    ''' Shared folder for all users; LocalDB.set and the registry test's .set files live under it,
    ''' so every test on one machine sees the same files.
    ''' </summary>
    Private Shared ReadOnly CommonData As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
    Private Shared ReadOnly JetDatabase As Byte() = Encoding.ASCII.GetBytes(ChrW(0) & ChrW(1) & ChrW(0) & ChrW(0) & "Standard Jet DB" & ChrW(0) & "tables")
    ''' <summary>
    ''' A random folder for each test instance, since xUnit builds a new instance for every fact;
    ''' Dispose deletes it.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly DatabasePath As String = Path.Combine(Folder, "tdcs.mdb")
    Private ReadOnly LeftoverPath As String = Path.Combine(Folder, "newTdcs.mdb")

    ' Points LocalDB.set at DatabasePath, which holds Database unless it is Nothing, leaves a
    ' newTdcs.mdb beside it and runs OpravAccess.exe as a user does; returns what it printed.
    Private Function Run(ByVal Database As Byte(), ByVal Argument As String) As String
        Dim setFolder As String = Path.Combine(CommonData, "SOFTWARE", "TDCS", "ClientSettings")
        Directory.CreateDirectory(setFolder)
        File.WriteAllText(Path.Combine(setFolder, "LocalDB.set"), DatabasePath)
        Directory.CreateDirectory(Folder)
        If Database IsNot Nothing Then File.WriteAllBytes(DatabasePath, Database)
        ' Written before every run so each test can see whether OpravAccess.exe deleted
        ' newTdcs.mdb (plain, auto and failed runs) or left it alone (restart).
        File.WriteAllText(LeftoverPath, "leftover")
        ' Runs the built program under Mono from the test output folder, with the argument after
        ' the quoted path, so an empty Argument passes no switch; MONO_IOMAP=all makes Mono map
        ' backslashes and letter case in paths.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OpravAccess.exe") & """ " & Argument)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using program As Process = Process.Start(info)
            ' Reading all output before WaitForExit keeps a full redirected pipe from blocking the
            ' child while the test waits on it.
            Dim output As String = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Return output
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
    End Sub

    <Fact>
    Public Sub PlainRunCompactsTheDatabase()
        Dim output As String = Run(JetDatabase, "")
        Assert.Equal(JetDatabase, File.ReadAllBytes(DatabasePath))
        Assert.False(File.Exists(LeftoverPath))
        Assert.Contains("F I N I S H", output)
        Assert.Contains("TDCSclient started with []", output)
    End Sub

    <Fact>
    Public Sub AutoCompactsAndHandsTheClientAutoXX()
        Dim output As String = Run(JetDatabase, "/auto")
        Assert.False(File.Exists(LeftoverPath))
        Assert.Contains("F I N I S H", output)
        ' /auto reaches the client as /autoXX, while a plain run passes it nothing.
        Assert.Contains("TDCSclient started with [/autoXX]", output)
    End Sub

    <Fact>
    Public Sub RestartOnlyStartsTheClient()
        Dim output As String = Run(JetDatabase, "/restart")
        Assert.Equal("leftover", File.ReadAllText(LeftoverPath))
        Assert.DoesNotContain("Please Wait", output)
        Assert.Contains("TDCSclient started with []", output)
    End Sub

    <Fact>
    Public Sub MissingDatabaseExitsWithoutCompactingOrStartingTheClient()
        ' Nothing leaves tdcs.mdb unwritten, so LocalDB.set names a file that does not exist.
        Dim output As String = Run(Nothing, "")
        Assert.DoesNotContain("Please Wait", output)
        Assert.DoesNotContain("TDCSclient started", output)
    End Sub

    <Fact>
    Public Sub FailedCompactionKeepsTheOriginalAndStartsTheClient()
        Dim notJet As Byte() = Encoding.ASCII.GetBytes("no Jet header in this file")
        Dim output As String = Run(notJet, "")
        Assert.Equal(notJet, File.ReadAllBytes(DatabasePath))
        Assert.False(File.Exists(LeftoverPath))
        Assert.DoesNotContain("F I N I S H", output)
        Assert.Contains("TDCSclient started with []", output)
    End Sub

    <Fact>
    Public Sub GetValueReadsTheCurrentUserRegistryAndCachesOtherHives()
        Dim registre As New OpravAccess.RegistreInak
        Dim name As String = Path.GetRandomFileName()
        Registry.SetValue("HKEY_CURRENT_USER\SOFTWARE\TDCS\Tests", name, "registry")
        Assert.Equal("registry", registre.GetValue("HKEY_CURRENT_USER\SOFTWARE\TDCS\Tests", name, "default"))

        Dim machinePath As String = "HKEY_LOCAL_MACHINE\SOFTWARE\TDCS\Tests"
        ' A single space here yields the default, which GetValue also writes to a .set file under
        ' CommonData; after that the file wins, so the later registry value and the new default
        ' "other" are both ignored.
        Registry.SetValue(machinePath, name, " ")
        Assert.Equal("default", registre.GetValue(machinePath, name, "default"))
        Assert.Equal("default", File.ReadAllText(Path.Combine(CommonData, "SOFTWARE", "TDCS", "Tests", name & ".set")))
        Registry.SetValue(machinePath, name, "registry")
        Assert.Equal("default", registre.GetValue(machinePath, name, "other"))

        ' One key level up, this name has neither value nor .set file, and GetValue gives Nothing
        ' rather than the default.
        Assert.Null(registre.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TDCS", name, "default"))
    End Sub
End Class
