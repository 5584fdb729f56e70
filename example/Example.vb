' Drives a fiscal printer through AClas: logs operator 1 in, sets the clock, prints a receipt of
' two items paid in cash and an X report. Takes the printer's port name.
Module Example

    Sub Main(args As String())
        Dim printer As New AClas(args(0), 9600, Parity.None, 8, StopBits.One)
        printer.Connect()
        printer.OperatorLogin(1, "0000")
        printer.SetDateAndTime(Now.ToString("dd-MM-yy"), Now.ToString("HH:mm:ss"))

        Dim items As New List(Of Item) From {
            New Item With {.Department = "1", .Price = 2.5D, .productName = "Milk", .Qty = 2D},
            New Item With {.Department = "1", .Price = 1.2D, .productName = "Bread", .Qty = 1D}}
        Dim change As Decimal
        Dim receiptNumber As String = printer.PrintReceipt(items, amountCash:=10D, change:=change)
        Console.WriteLine($"Receipt {receiptNumber}, change {change}")

        printer.XReport()
        printer.DisConnect()
    End Sub

End Module
