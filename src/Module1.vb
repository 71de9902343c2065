''' <summary>
''' Compacts the local Jet database named in the settings and then starts the client program that
''' sits beside this one. Main gets the database path from RegistreInak.GetValue, compacts that
''' database into a temporary file in the same folder, and moves the result back over the original.
''' The argument /restart skips compaction after a short pause, and /auto passes /autoXX on to the
''' client. If the database file does not exist, the program ends without starting the client.
''' </summary>
Module Module1
    Public MyComputerRegistry As New RegistreInak
    Sub Main()
        Dim ClientArgument As String = ""
        ' Command() must equal "/restart" exactly, with no other text, for compaction to be
        ' skipped.
        If Command() = "/restart" Then
            System.Threading.Thread.Sleep(1200)
            GoTo HereApli
        End If
        If Command() = "/auto" Then
            ClientArgument = "/autoXX"
        End If
        Dim LocaldpPath As String = ""
        Dim TargetFolder As String = ""
        Dim NewDbName As String = ""
        ' The default path is used only when neither a cached .set file nor the registry supplies
        ' a value.
        LocaldpPath = MyComputerRegistry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TDCS\ClientSettings", "LocalDB", "C:\TDCServer\IO\tdcs.mdb")
        If My.Computer.FileSystem.FileExists(LocaldpPath) = False Then GoTo TheEnd
        TargetFolder = My.Computer.FileSystem.GetParentPath(LocaldpPath)
        NewDbName = "newTdcs.mdb"
        '----------------Optimalisation-DB---------
        Dim jro As New JRO.JetEngine
        Console.WriteLine(LocaldpPath)
        Console.WriteLine(NewDbName)
        Console.WriteLine("Please Wait a moment.......................")
        Try
            ' Any leftover temporary file is removed first, because JRO's CompactDatabase will not
            ' write over an existing destination.
            If My.Computer.FileSystem.FileExists(TargetFolder & "\" & NewDbName) Then My.Computer.FileSystem.DeleteFile(TargetFolder & "\" & NewDbName)
            System.Threading.Thread.Sleep(1200)
            Try
                ' Engine Type=5 writes the copy in Jet 4.0 format. If compaction fails, the code
                ' jumps straight to the launch step and the original file stays as it was.
                jro.CompactDatabase("Provider=Microsoft.Jet.OLEDB.4.0;Jet OLEDB:Database Password=YOUR_DB_PASSWORD;Data Source=" & LocaldpPath, "Provider=Microsoft.Jet.OLEDB.4.0;Jet OLEDB:Database Password=YOUR_DB_PASSWORD;Data Source=" & TargetFolder & "\" & NewDbName & ";Jet OLEDB:Engine Type=5")
            Catch ex As Exception
                GoTo HereApli
            End Try
            System.Threading.Thread.Sleep(1200)
            Try
                ' Overwrite is True, so the compacted copy replaces the original. A failure here
                ' is ignored and the client still starts.
                If My.Computer.FileSystem.FileExists(TargetFolder & "\" & NewDbName) Then My.Computer.FileSystem.MoveFile(TargetFolder & "\" & NewDbName, LocaldpPath, True)
            Catch ex As Exception
            End Try

        Catch ex As Exception

        End Try
        Console.WriteLine("F I N I S H ....................")
HereApli:
        Dim pathExe As String = My.Application.Info.DirectoryPath & "\TDCSclient.exe"
        ' If the client executable is missing, the code jumps to Skoncit at the end of Main and
        ' nothing is launched.
        If My.Computer.FileSystem.FileExists(pathExe) = False Then GoTo Skoncit
        ' The leading space keeps the argument apart from the quoted path, giving for example
        ' "...\TDCSclient.exe" /autoXX.
        If ClientArgument <> "" Then ClientArgument = " " & ClientArgument
        Shell("""" & pathExe & """" & ClientArgument, AppWinStyle.NormalFocus)
TheEnd:
        Exit Sub
Skoncit:
    End Sub

End Module
