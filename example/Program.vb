' A caller of LEDEmuSetApp. Arguments: settings file, key, value, program, program's command line.
Module Program
    Sub Main(ByVal args() As String)
        Console.WriteLine(AppPath())
        WriteProfileString(args(0), args(1), args(2))
        Console.WriteLine(ReadProfileString(args(0), args(1)))
        Console.WriteLine(StartProcess(args(3), args(4)))
    End Sub
End Module
