' A stand-in for the Daisy fiscal device, not part of the library: see README.md.
Module Program
    ''' <summary>Prints the port's path as its first line, then serves until stopped.</summary>
    Sub Main()
        Dim device As New Device(Console.Out)
        Console.WriteLine(device.Path)
        device.Serve()
    End Sub
End Module
