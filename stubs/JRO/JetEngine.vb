' Stand-in for JRO.JetEngine, the COM Jet and Replication Objects engine, which this machine has
' not: CompactDatabase checks that the source is a Jet database and copies it to the destination.
Imports System.IO
Imports System.Text

Public Class JetEngine
    Public Sub CompactDatabase(ByVal SourceConnection As String, ByVal DestConnection As String)
        Dim source As String = DataSource(SourceConnection)
        Dim header(18) As Byte
        Using stream As FileStream = File.OpenRead(source)
            stream.Read(header, 0, header.Length)
        End Using
        If Encoding.ASCII.GetString(header, 4, 15) <> "Standard Jet DB" Then Throw New InvalidDataException(source & " is not a Jet database.")
        ' Like Jet, File.Copy fails when the destination already exists.
        File.Copy(source, DataSource(DestConnection))
    End Sub

    Private Shared Function DataSource(ByVal Connection As String) As String
        For Each part As String In Connection.Split(";"c)
            If part.StartsWith("Data Source=") Then Return part.Substring("Data Source=".Length)
        Next
        Throw New ArgumentException("No Data Source in " & Connection)
    End Function
End Class
