' The application's side: obtains the label printer from the POS for .NET host by its logical name,
' prints the given lines as one label, cuts it, and shows the printer's health.
Imports Microsoft.PointOfService

Module Example
    Sub Main(args As String())
        If args.Length < 3 Then
            Console.WriteLine("usage: Example.exe <logical name> <configuration file> <line> [<line> ...]")
            Return
        End If
        Dim printer = PosHost.CreateInstance(args(1), args(0))
        printer.Open()
        Try
            printer.Claim(1000)
            printer.DeviceEnabled = True
            For Each line As String In args.Skip(2)
                printer.PrintNormal(PrinterStation.Receipt, line)
            Next
            printer.CutPaper(100)
            Console.WriteLine("CheckHealth: " & printer.CheckHealth(HealthCheckLevel.Internal))
        Finally
            printer.Close()
        End Try
    End Sub
End Module
