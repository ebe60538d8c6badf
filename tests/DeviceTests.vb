''' <summary>
''' Each job through Daisy against a fresh device stand-in (stubs/FiscalDevice), asserting on
''' Daisy's results and on what the stand-in printed.
''' </summary>
Public Class DeviceTests

    ''' <summary>Runs a job on a connected Daisy and returns what the stand-in printed; a job that
    ''' gets no answer fails within seconds instead of hanging.</summary>
    Private Shared Function OnDevice(ByVal job As Action(Of Daisy)) As String
        Dim paper As New StringWriter()
        ' Disposing the device only sets its stop flag. Its serving loop disposes the port once a
        ' read returns nothing after that.
        Using device As New FiscalDevice.Device(TextWriter.Synchronized(paper))
            device.Start()
            Dim daisy As New Daisy(device.Path, 9600, Parity.None, 8, StopBits.One)
            ' Running the job as a task lets Wait put a bound on it. DisConnect sits in Finally so
            ' the port is released even when an assertion inside the job throws.
            Dim run As Task = Task.Run(Sub()
                                           daisy.Connect()
                                           Try
                                               job(daisy)
                                           Finally
                                               daisy.DisConnect()
                                           End Try
                                       End Sub)
            ' If the wait times out, the task keeps running in the background; the assertion only
            ' reports the failure.
            Assert.True(run.Wait(TimeSpan.FromSeconds(30)), "The device gave no answer")
        End Using
        Return paper.ToString()
    End Function

    <Fact>
    Public Sub ConnectTwiceIsHarmlessAndDisConnectClosesThePort()
        OnDevice(Sub(daisy)
                     daisy.Connect()
                     Assert.Equal("0", daisy.LastDocNumber())
                     daisy.DisConnect()
                     Assert.Throws(Of InvalidOperationException)(Function() daisy.LastDocNumber())
                 End Sub)
    End Sub

    <Fact>
    Public Sub AReceiptByHandIsSoldPaidInPartsAndCounted()
        Dim paper As String = OnDevice(
            Sub(daisy)
                Dim all As Integer = -1, fiscal As Integer = -1, code As String = "", amount As Decimal
                daisy.PrintNonFiscalText("Welcome")
                daisy.OperatorLogin(1, "123456", all, fiscal)
                Assert.Equal({1, 0}, {all, fiscal})
                daisy.Sale("A", 2D, Text1:="Хляб")
                daisy.SaleAndDisplay(3D, "B", Text1:="Milk", QTY:=2)
                daisy.Total(Payment:="N", Amount:=5D, PaidCode:=code, Change:=amount)
                Assert.Equal(("D", 3D), (code, amount))
                daisy.Total(Payment:="P", Amount:=10D, PaidCode:=code, Change:=amount)
                Assert.Equal(("R", 7D), (code, amount))
                ' Closing the fiscal receipt adds one to both counters, giving 2,1.
                daisy.OperatorLogout(all, fiscal)
                Assert.Equal({2, 1}, {all, fiscal})
                Assert.Equal("2", daisy.LastDocNumber())
            End Sub)
        Assert.Contains(String.Join(Environment.NewLine, {"0 1,123456", "1 Хляб | A+2*1", "4 Milk | B+3*2"}), paper)
    End Sub

    <Fact>
    Public Sub PrintReceiptSellsItsItemsThenTakesCardAndCash()
        Dim items As New List(Of Item) From {
            New Item With {.productName = "Bread", .TaxGrp = "A", .Price = 10D, .Percent = 10D},
            New Item With {.productName = "Milk", .TaxGrp = "B", .Price = 2D}}
        Dim code As String = "", change As Decimal
        Dim paper As String = OnDevice(Sub(daisy)
                                           daisy.OperatorLogin(1, "1")
                                           daisy.PrintReceipt(items, AmountCard:=5D, AmountCash:=10D, PaidCode:=code, Change:=change)
                                           daisy.OperatorLogout()
                                       End Sub)
        Assert.Equal(("R", 2D), (code, change))
        Assert.Contains("4 Bread | A+10*1,10", paper)
        ' This line shows that the card part goes out as payment N with amount 5 and no text
        ' before the tab.
        Assert.Contains("5  | N5", paper)
    End Sub

    <Fact>
    Public Sub PrintReceiptSendsReturnLinesAndThrowsWhenNoReceiptIsOpen()
        Dim items As New List(Of Item) From {New Item With {.productName = "Milk", .TaxGrp = "B", .Price = 2D}}
        Dim paper As String = OnDevice(Sub(daisy)
                                           Dim code As String = "", change As Decimal = -1
                                           daisy.OperatorLogin(1, "1")
                                           daisy.PrintReceipt(items, IsReturnReceipt:=True, PaidCode:=code, Change:=change)
                                           Assert.Equal(("R", 0D), (code, change))
                                           daisy.OperatorLogout()
                                           Assert.Throws(Of DaisyException)(Sub() daisy.PrintReceipt(items))
                                       End Sub)
        Assert.Contains("4 Milk | B-2*1", paper)
    End Sub

    <Fact>
    Public Sub NonFiscalTextIsCutTo28AndItsDuplicatePrinted()
        Dim paper As String = OnDevice(Sub(daisy)
                                           ' The text is 32 characters. The newline right after
                                           ' "yz" in the assertion proves that only the first 28
                                           ' were sent.
                                           daisy.PrintNonFiscalText(New String("x"c, 26) & "yz-cut")
                                           daisy.PrintDuplicateDocument()
                                           daisy.PrintDuplicateDocument("15", 2)
                                       End Sub)
        Assert.Contains("* " & New String("x"c, 26) & "yz" & Environment.NewLine, paper)
        Assert.Contains("m 1 x duplicate of document 1", paper)
        Assert.Contains("m 2 x duplicate of document 15", paper)
    End Sub

    <Fact>
    Public Sub ReportsSendTheirTypeAndOnlyTheFullZReportClearsTheTotals()
        Dim items As New List(Of Item) From {New Item With {.TaxGrp = "A", .Price = 2D}}
        Dim paper As String = OnDevice(Sub(daisy)
                                           daisy.OperatorLogin(1, "1")
                                           daisy.PrintReceipt(items)
                                           daisy.OperatorLogout()
                                           daisy.XReport()
                                           daisy.ZReport(False)
                                           daisy.ZReport()
                                           daisy.XReport(False)
                                       End Sub)
        Assert.Contains(String.Join(Environment.NewLine, {"E 2 A 2.00", "E 1 A 2.00", "E 0 A 2.00", "E 3" & Environment.NewLine}), paper)
    End Sub

    <Fact>
    Public Sub GetTaxRatesWithAndWithoutADateRange()
        Dim paper As String = OnDevice(Sub(daisy)
                                           ' Without a range, the command carries empty data. With
                                           ' a range, it carries two six-digit day-month-year
                                           ' fields joined by a comma.
                                           Assert.Equal("18.00,0.00,0.00,0.00", daisy.GetTaxRates())
                                           Assert.Equal("18.00,0.00,0.00,0.00", daisy.GetTaxRates(#1/2/2026#, #12/31/2026#))
                                       End Sub)
        Assert.Contains("a " & Environment.NewLine & "a 020126,311226", paper)
    End Sub

    <Fact>
    Public Sub DateAndTimeAreSetReadAndDisplayed()
        Dim paper As String = OnDevice(Sub(daisy)
                                           Dim day As String = "", hour As String = ""
                                           daisy.SetDateAndTime("15-12-26", "10:30:00")
                                           daisy.GetDateAndTime(day, hour)
                                           Assert.Equal(("15-12-26", "10:30:00"), (day, hour))
                                           daisy.DisplayDateAndTime()
                                       End Sub)
        Assert.Contains("? 15-12-26 10:30:00", paper)
    End Sub

    <Fact>
    Public Sub FeedCutAndDiagnosticInfoArePrinted()
        Dim paper As String = OnDevice(Sub(daisy)
                                           daisy.Feed(3)
                                           daisy.Cut()
                                           daisy.PrintDiagnosticInfo()
                                       End Sub)
        Assert.Contains(", 3" & Environment.NewLine & "- 2" & Environment.NewLine & "G ", paper)
    End Sub

    <Fact>
    Public Sub OperatorsGetPasswordAndNameAndTheirReports()
        Dim paper As String = OnDevice(Sub(daisy)
                                           daisy.SetOperatorPassword(2, "0000", "1234")
                                           ' The listed name stops at 20 characters, "Anna Maria
                                           ' Beridze-L", and the newline in the assertion proves
                                           ' the rest was dropped.
                                           daisy.SetOperatorName(2, "1234", "Anna Maria Beridze-Long")
                                           daisy.ReportByOpeators()
                                           daisy.ResetSalesByOperators(2, "1234")
                                       End Sub)
        Assert.Contains("e 2,0000,1234", paper)
        Assert.Contains("i 2 Anna Maria Beridze-L" & Environment.NewLine, paper)
        Assert.Contains("h 2,1234", paper)
    End Sub

    <Fact>
    Public Sub SaleSendsItsQuantityWhateverTheCulture()
        Dim items As New List(Of Item) From {New Item With {.productCode = "7", .productName = "Eggs", .TaxGrp = "A", .Price = 2.5D, .Qty = 3}}
        Dim code As String = "", change As Decimal
        Dim paper As String = OnDevice(Sub(daisy)
                                           CultureInfo.CurrentCulture = New CultureInfo("de-DE")
                                           daisy.OperatorLogin(1, "1")
                                           daisy.PrintReceipt(items, AmountCash:=10D, PaidCode:=code, Change:=change, ShowOnDisplay:=False)
                                       End Sub)
        Assert.Equal(("R", 2.5D), (code, change))
        Assert.Contains("1 7 / Eggs | A+2.5*3", paper)
    End Sub

    <Fact>
    Public Sub SubTotalGivesTheSumAndEachGroupsPart()
        Dim paper As String = OnDevice(
            Sub(daisy)
                ' The -1 sentinels prove every output is written. The sales are A 2, B 1.5*2 = 3,
                ' and 1 in group " ". Group " " is not one of A, B, V or G, so it counts as
                ' tax-free, giving total 6, tax-free 1, A 2, B 3, V 0 and G 0.
                Dim sums As Decimal() = {-1, -1, -1, -1, -1, -1}
                CultureInfo.CurrentCulture = New CultureInfo("de-DE")
                daisy.OperatorLogin(1, "1")
                daisy.Sale("A", 2D)
                daisy.SaleAndDisplay(1.5D, "B", QTY:=2)
                daisy.Sale(" ", 1D)
                daisy.SubTotal(sums(0), sums(1), sums(2), sums(3), sums(4), sums(5))
                Assert.Equal({6D, 1D, 2D, 3D, 0D, 0D}, sums)
            End Sub)
        Assert.Contains("3 11" & Environment.NewLine, paper)
    End Sub

    <Fact>
    Public Sub FDStatusGivesTheSixStatusBytesWithTheFiscalReceiptBit()
        ' Login opens a fiscal receipt, so byte 2 carries bit 3 (0x88). Logout closes the receipt
        ' and clears that bit.
        OnDevice(Sub(daisy)
                     daisy.OperatorLogin(1, "1")
                     Assert.Equal(New Byte() {&H80, &H80, &H88, &H80, &H80, &H80}, daisy.FDStatus())
                     daisy.OperatorLogout()
                     Assert.Equal(New Byte() {&H80, &H80, &H80, &H80, &H80, &H80}, daisy.FDStatus())
                 End Sub)
    End Sub

End Class
