' A caller of StaticElletra: saves a config tag and reads it back, keeps a key encrypted in an XML
' node, writes an event log entry, and prints today's date and an interval.
Module Program
    Function Main(ByVal args() As String) As Integer
        If args.Length <> 5 Then
            Console.Error.WriteLine("usage: Example CONFIGFILE TAG VALUE KEY SECONDS")
            Return 2
        End If
        StaticElletra.SaveConfigTag(args(0), args(1), args(2))
        Console.WriteLine(args(1) & " = " & StaticElletra.GetConfigFile(args(0), args(1)))
        Dim sKey As String = StaticElletra.Encrypt(args(3), "2008 CTL")
        Console.Write(StaticElletra.DoNodeVal("Key", sKey))
        Console.WriteLine("Key = " & StaticElletra.Decrypt(sKey, "2008 CTL"))
        StaticElletra.WriteEventLog("ElletraExample", "Saved " & args(1) & " in " & args(0))
        Console.WriteLine("Today = " & StaticElletra.DateFormat(Now))
        Console.WriteLine("Interval = " & StaticElletra.DisplayTimeInterval(CLng(args(4))))
        Return 0
    End Function
End Module
