' Each job of AClas, through its real SerialPort, against the stand-in printer.
<Collection("Printer")>
Public Class AClasTests

    Private ReadOnly mFixture As PrinterFixture
    Private ReadOnly mPrinter As AClas

    ''' <summary>
    ''' xUnit builds a new instance for each test, but every test in the "Printer" collection gets
    ''' the same fixture. The connection and the printer's counters, passwords and departments
    ''' therefore carry over between tests, and taking the paper first drops what earlier tests
    ''' printed.
    ''' </summary>
    Sub New(fixture As PrinterFixture)
        mFixture = fixture
        mPrinter = fixture.Printer
        fixture.TakePaper()
    End Sub

    ''' <summary>
    ''' Every item goes to department 1, which no test registers, so its sale lines print as "[DEP
    ''' 1]".
    ''' </summary>
    Private Shared Function NewItem(name As String, price As Decimal, qty As Decimal) As Item
        Return New Item With {.Department = "1", .Price = price, .productName = name, .Qty = qty}
    End Function

    ' Runs job under a culture whose decimal mark is a comma.
    Private Shared Sub WithDecimalComma(job As Action)
        ' Restoring the culture in Finally keeps de-DE from leaking into later tests on the same
        ' thread, even when job throws.
        Dim culture As CultureInfo = CultureInfo.CurrentCulture
        CultureInfo.CurrentCulture = New CultureInfo("de-DE")
        Try
            job()
        Finally
            CultureInfo.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub ConnectAndDisConnect()
        mPrinter.DisConnect()
        mPrinter.Connect()
        Assert.NotEqual("", mPrinter.GetTaxRates())

        Dim missing As String = mFixture.Folder & "/missing"
        Dim original As Exception = Assert.ThrowsAny(Of Exception)(Sub() Call New SerialPort(missing).Open())
        ' Assert.Throws matches the exact type, so Connect must raise a plain Exception whose
        ' message is the one SerialPort.Open gives for the same missing path.
        Dim thrown As Exception = Assert.Throws(Of Exception)(Sub() Call New AClas(missing, 9600, Parity.None, 8, StopBits.One).Connect())
        Assert.Equal(original.Message, thrown.Message)
    End Sub

    <Fact>
    Public Sub OperatorLogin()
        mPrinter.OperatorLogin(1, "0000")
        Assert.Contains("316", Assert.Throws(Of AClasException)(Sub() mPrinter.OperatorLogin(1, "9999")).Message)
    End Sub

    <Fact>
    Public Sub PrintNonFiscalText()
        mPrinter.PrintNonFiscalText("Thank you")
        Assert.Contains("Thank you", mFixture.TakePaper())
    End Sub

    <Fact>
    Public Sub PrintReceipt()
        mPrinter.Delay = 300
        Dim change As Decimal
        Dim items As New List(Of Item) From {NewItem("Chair", 1234.5D, 1D), NewItem("Milk", 2.5D, 2D)}
        Dim number As String = mPrinter.PrintReceipt(items, amountCash:=1000D, amountCard:=300D, change:=change, isShowOnDisplay:=False)
        Dim paper As String = mFixture.TakePaper()
        ' Requires PrintReceipt to leave Delay as the caller set it.
        Assert.Equal(300, mPrinter.Delay)
        mPrinter.Delay = 250
        ' The returned number is the printer's fiscal counter, and the NewLine after it proves
        ' that nothing, such as a TIN, follows it on the opening line.
        Assert.Contains($"FISCAL RECEIPT {number}{Environment.NewLine}", paper)
        Assert.Contains("TOTAL 1239.50", paper)
        ' 1234.50 × 1 + 2.50 × 2 = 1239.50, and 1000 cash + 300 card = 1300, which leaves 60.50
        ' change.
        Assert.Equal(60.5D, change)
        Assert.DoesNotContain("DISPLAY", paper)

        mPrinter.PrintReceipt(New List(Of Item) From {NewItem("Milk", 2.5D, 1D)}, isReturnReceipt:=True, amountCash:=2.5D)
        Assert.Contains("RETURN RECEIPT", mFixture.TakePaper())

        ' With a comma decimal mark, 2.50 × 2 must still reach the printer as 5.00, and 10 cash
        ' must give 5 change.
        WithDecimalComma(Sub() mPrinter.PrintReceipt(New List(Of Item) From {NewItem("Milk", 2.5D, 2D)}, amountCash:=10D, change:=change, isShowOnDisplay:=False))
        Assert.Contains("TOTAL 5.00", mFixture.TakePaper())
        Assert.Equal(5D, change)
    End Sub

    <Fact>
    Public Sub ReceiptBySteps()
        Dim allReceipts, fiscalReceipts As Integer
        mPrinter.OpenReceipt(1, "", allReceipts, fiscalReceipts)
        ' The printer counts from 0 and raises each counter when a receipt opens, so both out
        ' values must be at least 1.
        Assert.True(allReceipts > 0 AndAlso fiscalReceipts > 0)
        Assert.Contains($"FISCAL RECEIPT {fiscalReceipts}", mFixture.TakePaper())

        mPrinter.SaleAndDisplay("1", 5D, "Bread")
        Assert.Contains("DISPLAY: Bread 5.00", mFixture.TakePaper())
        Dim paidCode As String = ""
        Dim change As Decimal
        ' Paying 2 of 5 makes the printer reply "D3.00", which is split into code D and 3 still
        ' due. Paying by card with no amount then settles the remaining 3 and gives "R0.00".
        mPrinter.Total(, , "P", 2D, paidCode, change)
        Assert.Equal(("D", 3D), (paidCode, change))
        mPrinter.Total(, , "N", , paidCode, change)
        Assert.Equal(("R", 0D), (paidCode, change))

        mPrinter.CancleReceipt()
        ' With no receipt open the printer answers "F", which Total reports through paidCode
        ' instead of throwing.
        mPrinter.Total(, , "P", 1D, paidCode, change)
        Assert.Equal("F", paidCode)
    End Sub

    <Fact>
    Public Sub XAndZReports()
        ' Earlier tests may have left receipts in the day's counters, so a Z report zeroes them
        ' first. An X report reads without resetting.
        mPrinter.ZReport()
        mPrinter.PrintReceipt(New List(Of Item) From {NewItem("Milk", 2.5D, 2D)}, amountCash:=5D)
        mFixture.TakePaper()
        mPrinter.XReport()
        Assert.Contains("X REPORT: RECEIPTS 1 TOTAL 5.00", mFixture.TakePaper())
        mPrinter.ZReport()
        Assert.Contains("Z REPORT: RECEIPTS 1 TOTAL 5.00", mFixture.TakePaper())
        mPrinter.XReport()
        Assert.Contains("X REPORT: RECEIPTS 0 TOTAL 0.00", mFixture.TakePaper())
    End Sub

    <Fact>
    Public Sub DateAndTime()
        mPrinter.SetDateAndTime("24-12-26", "10:30:00")
        Dim [date] As String = "", hour As String = ""
        ' The printer keeps only an offset from the computer's clock, so the seconds keep running;
        ' matching "10:30:0" allows up to nine seconds.
        mPrinter.GetDateAndTime([date], hour)
        Assert.Equal("24-12-26", [date])
        Assert.StartsWith("10:30:0", hour)
        mPrinter.DisplayDateAndTime()
        Assert.Contains("DISPLAY: 24-12-26 10:30:0", mFixture.TakePaper())
    End Sub

    <Fact>
    Public Sub Feed()
        mPrinter.Feed(3)
        Assert.Equal(String.Concat(Enumerable.Repeat(Environment.NewLine, 3)), mFixture.TakePaper())
    End Sub

    <Fact>
    Public Sub FDStatus()
        Dim before As Byte() = mPrinter.FDStatus()
        mPrinter.OpenReceipt(1, "")
        Dim open As Byte() = mPrinter.FDStatus()
        mPrinter.CancleReceipt()
        ' Opening a fiscal receipt sets bit 3 of status byte 2 and cancelling clears it.
        Assert.NotEqual(before, open)
        Assert.Equal(before, mPrinter.FDStatus())
    End Sub

    <Fact>
    Public Sub OperatorPasswordAndName()
        ' Operator 2's new password stays in the shared printer for the rest of the run, while
        ' operator 1, which other tests log in with, keeps 0000.
        mPrinter.SetOperatorPassword(2, "0000", "1111")
        mPrinter.OperatorLogin(2, "1111")
        mPrinter.SetOperatorName(3, "0000", "Anna")
        mPrinter.ReportByOpeators()
        Assert.Contains("3 Anna", mFixture.TakePaper())
        Assert.Contains("200", Assert.Throws(Of AClasException)(Sub() mPrinter.SetOperatorPassword(0, "0000", "1")).Message)
        Assert.Contains("200", Assert.Throws(Of AClasException)(Sub() mPrinter.SetOperatorName(0, "0000", "A")).Message)
    End Sub

    <Fact>
    Public Sub RegisterDep()
        ' Under de-DE, a price written as "1,5" would push the comma-separated department fields
        ' one place and print "[5,Bakery]", so the assert proves the price goes with a point.
        WithDecimalComma(Sub() mPrinter.RegisterDep(7, "A", 0, 1.5D, "Bakery"))
        mPrinter.OpenReceipt(1, "")
        mPrinter.Sale("7", 1D, "Bun")
        mPrinter.CancleReceipt()
        Assert.Contains("Bun [Bakery]", mFixture.TakePaper())
    End Sub

    <Fact>
    Public Sub GetTaxRates()
        Assert.Equal("A 18.00,B 8.00,C 0.00", mPrinter.GetTaxRates())

        ' A reply that comes after the wait, here with no wait at all, is not read as the next one.
        mPrinter.Delay = 0
        mPrinter.FDStatus()
        mPrinter.Delay = 250
        ' The pause lets the late status reply land on the port before the next request, and that
        ' request must still get the tax rates.
        Thread.Sleep(250)
        Assert.Equal("A 18.00,B 8.00,C 0.00", mPrinter.GetTaxRates())
    End Sub

    ' A device that answers with a lone NAK, and no SOH, gives no data instead of a wait without end.
    <Fact>
    Public Sub GetTaxRatesFromReplyWithoutSOH()
        Dim folder As String = Directory.CreateTempSubdirectory().FullName
        Dim socat As Process = PrinterFixture.StartSocat(folder)
        Dim device As New SerialPort(folder & "/printer")
        device.Open()
        Dim printer As New AClas(folder & "/pos", 9600, Parity.None, 8, StopBits.One)
        printer.Connect()
        Dim rates As Task(Of String) = Task.Run(Function() printer.GetTaxRates())
        ' The device end reads the request up to its ETX byte, 0x03, before it answers.
        Do Until device.ReadByte() = &H3
        Loop
        device.Write(New Byte() {&H15}, 0, 1)
        Dim answered As Boolean = rates.Wait(5000)
        ' Cleanup runs before the asserts, so a failure still closes both ports and stops socat.
        printer.DisConnect()
        device.Close()
        socat.Kill()
        Directory.Delete(folder, True)
        Assert.True(answered)
        Assert.Equal("", rates.Result)
    End Sub

    <Fact>
    Public Sub PrintDuplicateDocument()
        mPrinter.PrintReceipt(New List(Of Item) From {NewItem("Milk", 2.5D, 1D)}, amountCash:=2.5D, isShowOnDisplay:=False)
        Dim receipt As String = mFixture.TakePaper()
        mPrinter.PrintDuplicateDocument()
        ' DISPLAY lines reach the paper but not the stored receipt, so the display is switched off
        ' for the duplicate to equal the printed receipt.
        Assert.Equal("DUPLICATE" & Environment.NewLine & receipt, mFixture.TakePaper())
    End Sub

    <Fact>
    Public Sub Round()
        Assert.Equal("2.500", mPrinter.Round(2.5D, 3, 8))
        Assert.Equal("1234.50", mPrinter.Round(1234.5D, 2, 8))
        ' At two decimals, 123456.78 would be nine characters, so the result is cut to its first
        ' eight.
        Assert.Equal("123456.7", mPrinter.Round(123456.78D, 2, 8))
    End Sub

    ' A blank name, a quantity of 0 left out (sold as 1), and a percent taking precedence over an amount.
    <Fact>
    Public Sub SaleRules()
        mPrinter.OpenReceipt(1, "")
        mPrinter.SaleAndDisplay("1", 10D, " ", qty:=0D)
        mPrinter.Sale("1", 10D, percent:=10D, abs:=5D)
        mPrinter.CancleReceipt()
        Dim paper As String = mFixture.TakePaper()
        Assert.Contains("_ [DEP 1] 10.00 x 1 = 10.00", paper)
        Assert.Contains("2 [DEP 1] 10.00 x 1 = 9.00", paper)
    End Sub

End Class
