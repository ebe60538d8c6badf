''' <summary>
''' One receipt as a point-of-sale program would print it. The argument is the port's path, for
''' example the one that the device stand-in (stubs/FiscalDevice) prints.
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Dim daisy As New Daisy(args(0), 9600, Parity.None, 8, StopBits.One)
        daisy.Connect()
        daisy.OperatorLogin(1, "0000")
        Dim items As New List(Of Item) From {
            New Item With {.productName = "Bread", .TaxGrp = "A", .Price = 1.5D, .Qty = 2},
            New Item With {.productName = "Milk", .TaxGrp = "B", .Price = 2.4D}}
        Dim paidCode As String = "", change As Decimal
        daisy.PrintReceipt(items, AmountCard:=3D, AmountCash:=5D, PaidCode:=paidCode, Change:=change)
        Console.WriteLine("Paid code: {0}, change: {1}", paidCode, change)
        daisy.OperatorLogout()
        Console.WriteLine("Last document: {0}", daisy.LastDocNumber())
        daisy.DisConnect()
    End Sub
End Module
