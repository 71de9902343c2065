' Stand-in for TDCSclient.exe, the TDCS client, which can't be had here: it only says that it
' started and with which command line.
Module TDCSclient
    Sub Main()
        Console.WriteLine("TDCSclient started with [" & Command() & "]")
    End Sub
End Module
