' Resolves a setting from a registry-style path. Paths under HKEY_CURRENT_USER are read directly
' from the registry. Other paths are served from a per-value .set file kept under the common
' application data folder, and the first read fills that file from the registry or from the
' default.
Imports System.IO
Public Class RegistreInak
    Public Function GetValue(ByVal Cesta As String, ByVal hodName As String, ByVal DefaHodnota As String) As String
        Dim Vyraz As String = Nothing
        Dim TempPath As String
        Dim arrPath() As String
        Dim Vyraz2 As String
        arrPath = Split(Cesta, "\")
        ' A path with fewer than four segments returns Nothing. For example,
        ' "HKEY_LOCAL_MACHINE\SOFTWARE\TDCS\ClientSettings" has four segments and maps to the
        ' folder ...\SOFTWARE\TDCS\ClientSettings.
        If arrPath.Length < 4 Then GoTo skoncit
        If UCase(arrPath(0)) = "HKEY_CURRENT_USER" Then
            Vyraz = My.Computer.Registry.GetValue(Cesta, hodName, DefaHodnota)
        Else
            TempPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & arrPath(1) & "\" & arrPath(2) & "\" & arrPath(3)
            If My.Computer.FileSystem.DirectoryExists(TempPath) = False Then My.Computer.FileSystem.CreateDirectory(TempPath)
            Dim pathFile As String = TempPath & "\" & hodName & ".set"
            If My.Computer.FileSystem.FileExists(pathFile) = True Then
                Vyraz = My.Computer.FileSystem.ReadAllText(pathFile)
            Else
                Vyraz2 = My.Computer.Registry.GetValue(Cesta, hodName, "")
                ' An empty or whitespace-only registry value counts as missing, so the default is
                ' used and saved.
                If Trim(Vyraz2) = "" Then
                    Vyraz = DefaHodnota
                Else
                    Vyraz = Vyraz2
                End If
                My.Computer.FileSystem.WriteAllText(pathFile, Vyraz, False)
            End If
        End If
skoncit:
        Return Vyraz
    End Function

End Class
