''' <summary>
''' Prints, in hex, the module base found for the given process and optional module name.
''' </summary>
Module Program
    Sub Main(args As String())
        Console.WriteLine(Hex(GetProcessModuleHandle(args(0), If(args.Length > 1, args(1), ""))))
    End Sub
End Module
