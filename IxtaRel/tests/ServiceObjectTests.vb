Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Microsoft.PointOfService
Imports Microsoft.PointOfService.BaseServiceObjects
Imports Xunit

''' <summary>
''' The service object's jobs, through the host stand-in, against the printer stand-in.
''' </summary>
Public Class ServiceObjectTests
    ''' <summary>
    ''' ESC followed by a bar starts each print sequence, as in "|cA".
    ''' </summary>
    Private Shared ReadOnly Esc As String = ChrW(27) & "|"
    Private Const Receipt As PrinterStation = PrinterStation.Receipt

    ''' <summary>
    ''' Returns the ^D200 fields after the six-character prefix: width, height, gap, mark distance,
    ''' speed, detection value and two offsets, in the order the configuration defaults fill them.
    ''' </summary>
    Private Shared Function D200(script As String) As String()
        Return script.Split(ChrW(10)).First(Function(l) l.StartsWith("^D200)")).Substring(6).Split(","c)
    End Function

    ''' <summary>The fields of the element whose text line ends in text: x, y, font or symbology, ...</summary>
    Private Shared Function Element(script As String, text As String) As String()
        Dim lines As String() = script.Split(ChrW(10))
        ' Each element is an ^F line followed by its ^T line, so the fields come from the line
        ' before the matching text. A text that appears nowhere leaves index -1 and fails with an
        ' index error.
        Dim index As Integer = Array.FindIndex(lines, Function(l) l.StartsWith("^T") AndAlso l.EndsWith(")" & text))
        Return lines(index - 1).Substring(lines(index - 1).IndexOf(")"c) + 1).Split(","c)
    End Function

    Private Shared Function Bmp(name As String, width As Integer, height As Integer) As String
        Dim file As String = Path.GetFullPath(name)
        ' Saves a blank bitmap of the given pixel size as a real BMP file that SetBitmap and
        ' PrintBitmap can read, and returns its full path.
        Using picture As New Bitmap(width, height)
            picture.Save(file, Imaging.ImageFormat.Bmp)
        End Using
        Return file
    End Function

    Private Shared Sub Transaction(rig As PrinterRig, print As Action(Of PosPrinterBase))
        ' Everything printed between the two calls goes into one label, which is sent when the
        ' transaction ends.
        rig.Device.TransactionPrint(Receipt, PrinterTransactionControl.Transaction)
        print(rig.Device)
        rig.Device.TransactionPrint(Receipt, PrinterTransactionControl.Normal)
    End Sub

    Private Shared Function Script(device As PosPrinterBase) As String
        ' DirectIO command 2 returns the label script still pending, without printing it.
        Return device.DirectIO(2, 0, Nothing).Object.ToString()
    End Function

#Region "1 Open and Close"
    <Fact>
    Public Sub OpenReadsThePrinterAndSetsTheLabelFromTheConfiguration()
        Using rig As New PrinterRig()
            ' On a port where nothing answers, Open fails and closes again, so it can be tried again.
            rig.Printer.Stop()
            ' Links the port path to a second pseudo-terminal that nothing reads, so the service
            ' object finds the port but never gets an answer.
            Dim silent As Process = Process.Start(New ProcessStartInfo("socat", String.Format("pty,raw,echo=0,link={0} pty,raw,echo=0,link={0}.silent", rig.Printer.PortName)) With {.UseShellExecute = False})
            ' Waits for the link to exist before trying Open.
            PrinterRig.Until(Function() File.Exists(rig.Printer.PortName))
            Assert.Equal(ErrorCode.Failure, Assert.Throws(Of PosControlException)(Sub() rig.Device.Open()).ErrorCode)
            silent.Kill()
            silent.WaitForExit()
            ' With the printer listening again, the same object opens, which relies on the failed
            ' Open having closed it.
            rig.Printer.Start()
            rig.Device.Open()
            ' Open queries the printer with exactly these three commands, in this order.
            Assert.Equal({"^D324)", "^D341)", "^D647)"}, rig.Printer.Received)
            ' The pending script's ^D200 comes from the configuration, with "Black Line" written
            ' as detection value 1.
            Assert.Equal({"4.000", "1.500", "0.155", "0.813", "6.0", "1", "0.000", "0.000"}, D200(Script(rig.Device)))
            Assert.Equal({"@normal_12", "@bold_12", "@normal_24", "@bold_24"}, rig.Device.FontTypefaceList)
        End Using
    End Sub

    <Fact>
    Public Sub ClosePrintsThePendingLabelDeletesTemporaryGraphicsAndStopsTheReader()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            ' The memory bitmap is uploaded at once as temporary graphic temp0, before anything
            ' prints.
            rig.Device.PrintMemoryBitmap(Receipt, New Bitmap(16, 8), 16, -1)
            rig.Device.PrintNormal(Receipt, "Pending")
            Assert.True(rig.Printer.Graphics.ContainsKey("temp0"))
            ' The private reader thread is taken before Close so the test can check that Close
            ' ends it.
            Dim reader As Thread = DirectCast(GetType(IxtaRelSO).GetField("eventThread", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(rig.So), Thread)

            ' Close sends the pending label with its text and temp0, then deletes temp0 from the
            ' printer and lets the reader finish within five seconds.
            rig.Device.Close()
            Assert.Contains(")Pending", rig.Script())
            Assert.Contains(",temp0,", rig.Script())
            PrinterRig.Until(Function() Not rig.Printer.Graphics.ContainsKey("temp0"))
            Assert.True(reader.Join(5000))
        End Using
    End Sub
#End Region

#Region "2 Claim and DeviceEnabled"
    <Fact>
    Public Sub ClaimIsRefusedWithThePrintersFaultsAndGrantedWhenReady()
        Using rig As New PrinterRig()
            ' Before Open the port is closed: Claim fails, and the port's lock is free for other threads.
            Assert.ThrowsAny(Of InvalidOperationException)(Sub() rig.Device.Claim(1000))
            rig.Printer.Faults = "STOCK OUT"
            ' Open runs on another thread. Finishing within 30 seconds shows the failed Claim left
            ' the port's lock free.
            Assert.True(Task.Run(Sub() rig.Device.Open()).Wait(30000))
            ' A printer fault refuses the claim with the fault text as the message. STOCK OUT
            ' alone gives code 242.
            Dim refusal As PosControlException = Assert.Throws(Of PosControlException)(Sub() rig.Device.Claim(1000))
            Assert.Equal(242, CInt(refusal.ErrorCode))
            Assert.Equal("STOCK OUT", refusal.Message)

            rig.Printer.Faults = ""
            ' Once the printer reports no faults, claim and enable succeed and the device is idle.
            rig.Device.Claim(1000)
            rig.Device.DeviceEnabled = True
            Assert.Equal(ControlState.Idle, rig.Device.State)
        End Using
    End Sub

    <Fact>
    Public Sub ClaimAddsOneBitForEachFault()
        Using rig As New PrinterRig()
            rig.Printer.Faults = "STOCK OUT, STOCK JAMMED, PRESENTER ERROR, CUTTER JAMMED"
            rig.Device.Open()
            Dim refusal As PosControlException = Assert.Throws(Of PosControlException)(Sub() rig.Device.Claim(1000))
            ' Four faults add four bits to a base of 114, and STOCK OUT alone is 114 + 128. The
            ' message reports CUTTER JAMMED as CUTTER ERROR.
            Assert.Equal(114 + 128 + 256 + 512 + 1024, CInt(refusal.ErrorCode))
            Assert.Equal("STOCK OUT, STOCK JAMMED, PRESENTER ERROR, CUTTER ERROR", refusal.Message)
        End Using
    End Sub

    <Fact>
    Public Sub EnablingSetsTheLineFromThePrintersDotsAndUnits()
        Using rig As New PrinterRig()
            ' The printer reports millimetres, so enabling sets lds2Units to match.
            rig.Printer.Millimetres = True
            rig.Enabled()
            ' 832 dots at a line height of 40 dots give 832 / 20 = 41.6 characters.
            Assert.Equal(832, rig.Device.RecLineWidth)
            ' 41.6 characters are reported as 42.
            Assert.Equal(42, rig.Device.RecLineChars)
            Assert.Equal(LDS2POSUnitConverter.LDS2Measurement.Millimeters, rig.So.lds2Units)
        End Using
    End Sub
#End Region

#Region "3 Line mode, 4 Transactions"
    <Fact>
    Public Sub LineModeTextIsPrintedAsOneLabelAfterHalfASecondIdle()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            ' Outside a transaction, each PrintNormal joins one pending label, and nothing prints
            ' until line mode has been idle for half a second.
            rig.Device.PrintNormal(Receipt, "First")
            rig.Device.PrintNormal(Receipt, "Second")
            Assert.Empty(rig.Printer.Printed)
            ' rig.Script waits for that label, which holds both texts.
            Dim printed As String = rig.Script()
            Assert.Contains(")First", printed)
            Assert.Contains(")Second", printed)
            ' Another second passes without a second label.
            Thread.Sleep(1000)
            Assert.Single(rig.Printer.Printed)
        End Using
    End Sub

    <Fact>
    Public Sub ATransactionPrintsEverythingInOneLabelThatGrowsWithIt()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            Transaction(rig, Sub(d) d.PrintNormal(Receipt, "Text"))
            Transaction(rig, Sub(d)
                                 d.PrintNormal(Receipt, "Text")
                                 d.PrintBarCode(Receipt, "123456", BarCodeSymbology.Itf, 100, 400, -1, BarCodeTextPosition.None)
                                 d.PrintMemoryBitmap(Receipt, New Bitmap(20, 30), 20, -1)
                                 d.DrawRuledLine(Receipt, "0,400", LineDirection.Horizontal, 4, LineStyle.SingleSolid, 0)
                             End Sub)
            ' Script(1) and Script(2) are the two transactions' labels, in order.
            Dim small As String = rig.Script(1), large As String = rig.Script(2)
            Assert.Contains(")Text", large)
            Assert.Contains(",@i25,", large)
            Assert.Contains(",temp0,", large)
            Assert.Contains(",@line,", large)
            ' The label height, the second ^D200 field, is larger for the label with more content.
            Assert.True(Single.Parse(D200(large)(1)) > Single.Parse(D200(small)(1)))
        End Using
    End Sub
#End Region

#Region "5 Page mode"
    <Fact>
    Public Sub PageModeKeepsThePageOnPrintSaveAndDropsItOnNormalAndCancel()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            ' Page mode collects output in PageModePrintArea until another PageModePrint call ends
            ' or prints it.
            rig.Device.PageModePrint(PageModePrintControl.PageMode)
            rig.Device.PageModePrintArea = New Rectangle(0, 0, 400, 200)
            rig.Device.PrintNormal(Receipt, "Page")
            ' PrintSave prints the page and keeps it. Normal prints it again and leaves page mode,
            ' clearing the pending script.
            rig.Device.PageModePrint(PageModePrintControl.PrintSave)
            Assert.Contains(")Page", rig.Script(1))
            rig.Device.PageModePrint(PageModePrintControl.Normal)
            Assert.Contains(")Page", rig.Script(2))
            Assert.DoesNotContain(")Page", Script(rig.Device))

            ' Cancel leaves page mode without printing. Half a second later there are still only
            ' two labels, and the pending script has lost the text.
            rig.Device.PageModePrint(PageModePrintControl.PageMode)
            rig.Device.PrintNormal(Receipt, "Dropped")
            rig.Device.PageModePrint(PageModePrintControl.Cancel)
            Thread.Sleep(500)
            Assert.Equal(2, rig.Printer.Printed.Count)
            Assert.DoesNotContain(")Dropped", Script(rig.Device))
        End Using
    End Sub

    <Fact>
    Public Sub PageModePlacesTextByPositionDirectionAndArea()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            rig.Device.PageModePrint(PageModePrintControl.PageMode)
            rig.Device.PageModePrintArea = New Rectangle(0, 0, 400, 200)
            rig.Device.PageModeHorizontalPosition = 50
            rig.Device.PageModeVerticalPosition = 30
            ' With no direction set, the receipt station prints left to right from the position.
            rig.Device.PrintNormal(Receipt, "Plain")
            Dim plain As String() = Element(Script(rig.Device), "Plain")
            ' x is the horizontal position in dots divided by the device's dpi. y is measured from
            ' the bottom: the page-area height less the vertical position.
            Assert.Equal(50 / rig.So.dpi, Single.Parse(plain(0)), 4)
            Assert.Equal((rig.Device.PageModeArea.Y - 30) / rig.So.dpi, Single.Parse(plain(1)), 4)
            rig.Device.PageModePrintDirection = PageModePrintDirection.TopToBottom
            rig.Device.PrintNormal(Receipt, "Turned")
            ' Top to bottom: x is the width less the vertical position, 370 dots, and y is the
            ' horizontal position, 50 dots from the top; the text is turned by 270 degrees.
            Dim fields As String() = Element(Script(rig.Device), "Turned")
            Assert.Equal(370 / rig.So.dpi, Single.Parse(fields(0)), 4)
            Assert.Equal((rig.Device.PageModeArea.Y - 50) / rig.So.dpi, Single.Parse(fields(1)), 4)
            ' Field 7 of an element is its rotation.
            Assert.Equal("270", fields(7))
        End Using
    End Sub

    <Fact>
    Public Sub ClearPrintAreaRemovesOnlyTheElementsInsideTheArea()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            rig.Device.PageModePrint(PageModePrintControl.PageMode)
            rig.Device.PageModePrintArea = New Rectangle(0, 0, 400, 100)
            rig.Device.PrintNormal(Receipt, "Inside")
            rig.Device.PageModePrintArea = New Rectangle(0, 200, 400, 100)
            rig.Device.PrintNormal(Receipt, "Outside")
            rig.Device.PageModePrintArea = New Rectangle(0, 0, 400, 100)
            ' With the first area set again, clearing removes only the element placed inside it.
            rig.Device.ClearPrintArea()
            Assert.DoesNotContain(")Inside", Script(rig.Device))
            Assert.Contains(")Outside", Script(rig.Device))
        End Using
    End Sub

    <Fact>
    Public Sub PageModeIsRefusedInsideATransaction()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            rig.Device.TransactionPrint(Receipt, PrinterTransactionControl.Transaction)
            ' An open transaction makes page mode fail with Illegal.
            Dim refusal As PosControlException = Assert.Throws(Of PosControlException)(Sub() rig.Device.PageModePrint(PageModePrintControl.PageMode))
            Assert.Equal(ErrorCode.Illegal, refusal.ErrorCode)
            ' And a transaction inside page mode.
            rig.Device.TransactionPrint(Receipt, PrinterTransactionControl.Normal)
            rig.Device.PageModePrint(PageModePrintControl.PageMode)
            refusal = Assert.Throws(Of PosControlException)(Sub() rig.Device.TransactionPrint(Receipt, PrinterTransactionControl.Transaction))
            Assert.Equal(ErrorCode.Illegal, refusal.ErrorCode)
        End Using
    End Sub
#End Region

#Region "6 Escape sequences"
    <Fact>
    Public Sub EscapeSequencesSetAlignmentFontScaleAndReverseForTheirText()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            Transaction(rig, Sub(d)
                                 ' Each sequence acts on the text after it in the same call. The
                                 ' last field is the justification: 11 left, 12 centre, 13 right.
                                 d.PrintNormal(Receipt, Esc & "cA" & "Centre")
                                 d.PrintNormal(Receipt, Esc & "rA" & "Right")
                                 ' The written-out "esc|cA" is read like the escape form, so
                                 ' "Spelled" becomes its own centred element.
                                 d.PrintNormal(Receipt, Esc & "rA" & "Right again" & "esc|cA" & "Spelled")
                                 ' Bold switches to the bold face, "4C" doubles both scales, "3hC"
                                 ' and "2vC" each set one scale, and "rvC" sets the reverse field
                                 ' to 2.
                                 d.PrintNormal(Receipt, Esc & "bC" & "Bold")
                                 d.PrintNormal(Receipt, Esc & "4C" & "Double")
                                 d.PrintNormal(Receipt, Esc & "3hC" & "Wide")
                                 d.PrintNormal(Receipt, Esc & "2vC" & "Tall")
                                 d.PrintNormal(Receipt, Esc & "rvC" & "Reverse")
                                 ' A call made only of sequences still affects the next call, so
                                 ' "Large bold" prints in @bold_24.
                                 d.PrintNormal(Receipt, Esc & "3fT" & Esc & "bC")
                                 d.PrintNormal(Receipt, "Large bold")
                                 ' "!bC" turns bold off and "lA" aligns left, while the size
                                 ' chosen by "3fT" stays, giving @normal_24.
                                 d.PrintNormal(Receipt, Esc & "!bC" & Esc & "lA" & "Plain")
                             End Sub)
            Dim printed As String = rig.Script()
            ' Skipping x and y leaves only the style fields to compare.
            Dim style = Function(text As String) String.Join(",", Element(printed, text).Skip(2))
            Assert.Equal("@normal_12,1,1,0,1,0,12", style("Centre"))
            Assert.Equal("@normal_12,1,1,0,1,0,13", style("Right"))
            Assert.Equal("@normal_12,1,1,0,1,0,12", style("Spelled"))
            Assert.Equal("@bold_12,1,1,0,1,0,11", style("Bold"))
            Assert.Equal("@normal_12,2,2,0,1,0,11", style("Double"))
            Assert.Equal("@normal_12,3,1,0,1,0,11", style("Wide"))
            Assert.Equal("@normal_12,1,2,0,1,0,11", style("Tall"))
            Assert.Equal("@normal_12,1,1,2,1,0,11", style("Reverse"))
            Assert.Equal("@bold_24,1,1,0,1,0,11", style("Large bold"))
            Assert.Equal("@normal_24,1,1,0,1,0,11", style("Plain"))
        End Using
    End Sub

    <Fact>
    Public Sub EscapeSequencesCutPrintBitmapsBarcodesLogosAndPassDataThrough()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            ' Bitmap 2 is stored at 32 dots for its 16 pixels, so it prints at scale 2.
            rig.Device.SetBitmap(2, Receipt, Bmp("stamp.bmp", 16, 16), 32, -1)
            rig.Device.SetLogo(PrinterLogoLocation.Top, "Top logo")
            rig.Device.SetLogo(PrinterLogoLocation.Bottom, "Bottom logo")
            rig.Device.TransactionPrint(Receipt, PrinterTransactionControl.Transaction)
            ' In one call, "tL" prints the top logo and "2B" prints bitmap 2. "R…e" is a barcode
            ' whose "s108" selects Code 39 over the data "ABC", and "bL" prints the bottom logo.
            rig.Device.PrintNormal(Receipt, Esc & "tL" & Esc & "2B" & Esc & "Rs108h50w390a-1t-11dABCe" & Esc & "bL")
            ' "E" passes the rest straight to the printer, so "^D564)2" arrives as a command and
            ' is not printed.
            rig.Device.PrintNormal(Receipt, Esc & "E^D564)2")
            ' "40P" is a 40 percent cut, which the label writes as "^D740)0".
            rig.Device.PrintNormal(Receipt, Esc & "40P")
            Dim printed As String = rig.Script()
            Assert.Contains(")Top logo", printed)
            Assert.Equal({"stamp", "2", "2"}, Element(printed, "stamp").Skip(2).Take(3))
            Assert.Equal("@code39", Element(printed, "ABC")(2))
            Assert.Contains(")Bottom logo", printed)
            Assert.Contains("^D740)0", printed)
            Assert.Contains("^D564)2", rig.Printer.Received)
        End Using
    End Sub
#End Region

#Region "7 PrintImmediate, 12 CutPaper, 14 ClearOutput"
    <Fact>
    Public Sub PrintImmediateSendsItsOwnLabelAndLeavesTheTransaction()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            rig.Device.TransactionPrint(Receipt, PrinterTransactionControl.Transaction)
            rig.Device.PrintNormal(Receipt, "Queued")
            ' PrintImmediate bypasses the open transaction. It prints its own label at once, with
            ' each line as its own element and "^D740)1", while "Queued" stays pending.
            rig.Device.PrintImmediate(Receipt, "Now" & Environment.NewLine & "At once")
            Dim printed As String = rig.Script()
            Assert.Contains(")Now", printed)
            Assert.Contains(")At once", printed)
            Assert.DoesNotContain(")Queued", printed)
            Assert.Contains("^D740)1", printed)
            Assert.Contains(")Queued", Script(rig.Device))
        End Using
    End Sub

    <Fact>
    Public Sub CutPaperPrintsTheLabelWithAFullOrPartialCut()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            rig.Device.PrintNormal(Receipt, "Cut")
            ' CutPaper sends the pending line-mode label at once, and 100 percent writes
            ' "^D740)1".
            rig.Device.CutPaper(100)
            Assert.Contains("^D740)1", rig.Script(1))
            Transaction(rig, Sub(d)
                                 d.PrintNormal(Receipt, "Partial")
                                 ' Inside a transaction, a 20 percent cut gives the transaction's
                                 ' label "^D740)0".
                                 d.CutPaper(20)
                             End Sub)
            Assert.Contains("^D740)0", rig.Script(2))
            Assert.Contains(")Partial", rig.Script(2))
            ' ESC|P without a number cuts in full.
            rig.Device.PrintNormal(Receipt, Esc & "P")
            Assert.Contains("^D740)1", rig.Script(3))
            ' A label that cannot be sent is the caller's error.
            rig.Device.PrintNormal(Receipt, "Lost")
            rig.Printer.Stop()
            ' With the printer stopped, the pending "Lost" label cannot go out, and CutPaper
            ' throws TimeoutException.
            Assert.Throws(Of TimeoutException)(Sub() rig.Device.CutPaper(100))
        End Using
    End Sub

    <Fact>
    Public Sub ClearOutputDropsTheTransaction()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            rig.Device.TransactionPrint(Receipt, PrinterTransactionControl.Transaction)
            rig.Device.PrintNormal(Receipt, "Dropped")
            ' ClearOutput discards the transaction's content, so ending the transaction sends
            ' nothing, even a second later.
            rig.Device.ClearOutput()
            rig.Device.TransactionPrint(Receipt, PrinterTransactionControl.Normal)
            Thread.Sleep(1000)
            Assert.Empty(rig.Printer.Printed)
            Assert.DoesNotContain(")Dropped", Script(rig.Device))
        End Using
    End Sub
#End Region

#Region "8 Barcodes"
    <Fact>
    Public Sub PrintBarCodeWritesEachSymbologyForThePrinter()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            Transaction(rig, Sub(d)
                                 d.PrintBarCode(Receipt, "A123B", BarCodeSymbology.Codabar, 100, 580, -1, BarCodeTextPosition.Below)
                                 d.PrintBarCode(Receipt, "*ABC*", BarCodeSymbology.Code39, 100, 650, -2, BarCodeTextPosition.Above)
                                 d.PrintBarCode(Receipt, "12345", BarCodeSymbology.Itf, 100, 500, -3, BarCodeTextPosition.None)
                                 d.PrintBarCode(Receipt, "{A12{{3", BarCodeSymbology.Code128, 100, 400, -1, BarCodeTextPosition.Below)
                                 d.PrintBarCode(Receipt, "{C1234", BarCodeSymbology.Code128Parsed, 100, 400, -1, BarCodeTextPosition.None)
                                 d.PrintBarCode(Receipt, "DM", CType(&H18180000 Or &H2000 Or 203, BarCodeSymbology), 0, 96, -1, BarCodeTextPosition.None)
                                 d.PrintBarCode(Receipt, "PDF", CType((5 << 25) Or (2 << 18) Or (3 << 13) Or (2 << 9) Or 201, BarCodeSymbology), 100, 476, -1, BarCodeTextPosition.None)
                                 d.PrintBarCode(Receipt, "12345", CType(504, BarCodeSymbology), 100, 400, -1, BarCodeTextPosition.None)
                             End Sub)
            Dim printed As String = rig.Script()
            ' Codabar: 116 modules over 580 dots; Code 39: 5 characters of 13 over 650; ITF: 50 over 500.
            Assert.Equal({"@codabar", "5"}, Element(printed, "A123B").Skip(2).Take(2))
            ' Field 5 holds the Codabar ratio. The readable text "123" leaves out the start and
            ' stop characters A and B.
            Assert.Equal("5:2", Element(printed, "A123B")(5))
            Assert.Contains(")123" & vbLf, printed)
            Assert.Equal({"@code39", "10"}, Element(printed, "ABC").Skip(2).Take(2))
            Assert.Equal({"@i25", "10"}, Element(printed, "12345").Skip(2).Take(2))
            ' Code128 is written as @code128auto with its data converted and its readable text
            ' shown below. Code128Parsed is written as @code128.
            Assert.Equal("@code128auto", Element(printed, "#712{3")(2))
            Assert.Contains(")12{3" & vbLf, printed)
            Assert.Equal("@code128", Element(printed, "#91234")(2))
            ' &H18180000 puts 24 in both dimension fields and &H2000 puts encoding value 1,
            ' written as "24X24" and "ASCII". The 4 is the 96 dots over 24.
            Assert.Equal({"@datamatrix", "24X24", "ASCII", "4", "0"}, Element(printed, "DM").Skip(2).Take(5))
            ' PDF417: ratio 4:12, 2 columns, 5 rows, 3 codewords, ECC 2.
            Assert.Equal({"@pdf417", "4:12", "2", "5", "3", "0", "2"}, Element(printed, "PDF").Skip(2))
            ' The Postnet type 504 prints with @postnet.
            Assert.Contains(",@postnet,", printed)
        End Using
    End Sub

    <Fact>
    Public Sub BarcodesFollowTheirAlignmentAndRotation()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            Transaction(rig, Sub(d)
                                 d.PrintBarCode(Receipt, "LEFT", BarCodeSymbology.Code39, 100, 400, -1, BarCodeTextPosition.None)
                                 d.PrintBarCode(Receipt, "RIGHT", BarCodeSymbology.Code39, 100, 400, -3, BarCodeTextPosition.None)
                                 ' RotatePrint with the Barcode flag turns the barcodes that
                                 ' follow, and Left90 writes rotation 90.
                                 d.RotatePrint(Receipt, PrintRotation.Left90 Or PrintRotation.Barcode)
                                 d.PrintBarCode(Receipt, "TURNED", BarCodeSymbology.Code39, 100, 400, -1, BarCodeTextPosition.None)
                             End Sub)
            Dim printed As String = rig.Script()
            Assert.Equal("0", Element(printed, "LEFT")(0))
            ' Alignment -1 puts the barcode at x 0. Alignment -3 puts it at the label width less
            ' the 400-dot width, in inches.
            Assert.Equal(Single.Parse(D200(printed)(0)) - 400 / rig.So.dpi, Single.Parse(Element(printed, "RIGHT")(0)), 2)
            Assert.Equal("0", Element(printed, "LEFT")(7))
            Assert.Equal("90", Element(printed, "TURNED")(7))
        End Using
    End Sub
#End Region

#Region "9 Bitmaps, 10 Ruled lines, 11 RotatePrint, 13 Logos"
    <Fact>
    Public Sub BitmapsAreUploadedWithTheirSizeAndPrintedByNameOrNumber()
        Using rig As New PrinterRig()
            ' A graphic is placed on the printer before enabling, with an empty comment; that
            ' empty comment decides its scale later.
            rig.Printer.Graphics("plain") = New KeyValuePair(Of String, Byte())("", New Byte() {0})
            rig.Enabled()
            Dim file As String = Bmp("Logo.Main.bmp", 40, 20)
            rig.Device.SetBitmap(1, Receipt, file, 120, -2)
            ' The file name "Logo.Main" is stored as graphic "logoma". Its comment holds the
            ' 40-pixel width, the 120-dot width and the 20-pixel height.
            Assert.Equal("WWA:40 120 c d 20", rig.Printer.Graphics("logoma").Key)
            Transaction(rig, Sub(d)
                                 ' "1B" prints bitmap 1 under its stored name. PrintBitmap uploads
                                 ' the file as temp0, which is deleted from the printer after the
                                 ' label prints.
                                 d.PrintNormal(Receipt, Esc & "1B")
                                 d.PrintBitmap(Receipt, file, 80, -1)
                             End Sub)
            Dim printed As String = rig.Script()
            ' 120 dots over 40 pixels print at scale 3, 80 dots at scale 2.
            Assert.Equal({"logoma", "3", "3"}, Element(printed, "logoma").Skip(2).Take(3))
            Assert.Equal({"temp0", "2", "2"}, Element(printed, "temp0").Skip(2).Take(3))
            PrinterRig.Until(Function() Not rig.Printer.Graphics.ContainsKey("temp0"))

            Dim broken As String = Path.GetFullPath("broken.bmp")
            IO.File.WriteAllText(broken, "not a picture")
            ' A file that is not a picture is refused with an ArgumentException.
            Assert.ThrowsAny(Of ArgumentException)(Sub() rig.Device.PrintBitmap(Receipt, broken, 80, -1))

            ' A second service object reads the stored files from the registry; the graphic with
            ' no comment keeps its own, so it prints at scale 1.
            rig.Device.Close()
            Dim again As PosPrinterBase = PosHost.CreateInstance(rig.ConfigurationFile, "Label")
            again.Open()
            again.Claim(1000)
            again.DeviceEnabled = True
            again.TransactionPrint(Receipt, PrinterTransactionControl.Transaction)
            again.PrintBitmap(Receipt, "plain", 120, -1)
            again.TransactionPrint(Receipt, PrinterTransactionControl.Normal)
            ' This label is the rig's second one; the first came from the transaction above.
            Assert.Equal({"plain", "1", "1"}, Element(rig.Script(2), "plain").Skip(2).Take(3))
            again.Close()
        End Using
    End Sub

    <Fact>
    Public Sub RuledLinesAreDrawnAsSegmentsOfTheirStyle()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            Transaction(rig, Sub(d)
                                 d.DrawRuledLine(Receipt, "0,406", LineDirection.Horizontal, 4, LineStyle.SingleSolid, 0)
                                 d.DrawRuledLine(Receipt, "0,406", LineDirection.Horizontal, 4, LineStyle.DoubleSolid, 0)
                                 d.DrawRuledLine(Receipt, "0,406", LineDirection.Horizontal, 4, LineStyle.Broken, 0)
                                 d.DrawRuledLine(Receipt, "0,406", LineDirection.Vertical, 4, LineStyle.Chain, 0)
                             End Sub)
            ' Each segment is an ^F1 line. Field 3 is its horizontal extent and field 4 its
            ' vertical extent, in inches.
            Dim segments As List(Of String()) = rig.Script().Split(ChrW(10)).Where(Function(l) l.StartsWith("^F1)")).
                Select(Function(l) l.Substring(4).Split(","c)).ToList()
            ' 406 dots are 2 inches: solid is one segment, double one of twice the thickness, broken
            ' 2 * 2.5 + 2.5 = 7 segments, and chain the next odd count, 7, standing upright.
            Assert.Equal(1 + 1 + 7 + 7, segments.Count)
            Assert.Equal(2.0F, Single.Parse(segments(0)(3)), 2)
            Assert.Equal(2 * Single.Parse(segments(0)(4)), Single.Parse(segments(1)(4)), 4)
            ' The last segment belongs to the vertical chain line, so it is taller than it is
            ' wide.
            Assert.True(Single.Parse(segments(15)(4)) > Single.Parse(segments(15)(3)))
        End Using
    End Sub

    <Fact>
    Public Sub RotatePrintTurnsTheFollowingText()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            Transaction(rig, Sub(d)
                                 ' Rotate180 writes 180 and Right90 writes 270, and Normal sets
                                 ' the rotation back to 0.
                                 d.RotatePrint(Receipt, PrintRotation.Rotate180)
                                 d.PrintNormal(Receipt, "Upside down")
                                 d.RotatePrint(Receipt, PrintRotation.Right90)
                                 d.PrintNormal(Receipt, "Right")
                                 d.RotatePrint(Receipt, PrintRotation.Normal)
                                 d.PrintNormal(Receipt, "Straight")
                             End Sub)
            Dim printed As String = rig.Script()
            Assert.Equal("180", Element(printed, "Upside down")(7))
            Assert.Equal("270", Element(printed, "Right")(7))
            Assert.Equal("0", Element(printed, "Straight")(7))
        End Using
    End Sub
#End Region

#Region "15 CheckHealth, 16 Statistics"
    <Fact>
    Public Sub CheckHealthReportsThePrintersStatusWholeOrByPart()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            ' The internal check returns the printer's status line, ending in a line feed.
            Assert.Equal("READY" & vbLf, rig.Device.CheckHealth(HealthCheckLevel.Internal))
            rig.Printer.Faults = "INPUT 2 STOCK JAMMED CUTTER INOPERATIVE"
            rig.Device.AsyncMode = True
            ' The external check sends "^D960)2" and returns the fault text.
            Assert.Equal("INPUT 2 STOCK JAMMED CUTTER INOPERATIVE" & vbLf, rig.Device.CheckHealth(HealthCheckLevel.External))
            Assert.Contains("^D960)2", rig.Printer.Received)
            ' Levels 4 to 64 ask for five parts, each on its own line, and the result is also kept
            ' as CheckHealthText.
            Dim parts As String = rig.Device.CheckHealth(CType(4 Or 8 Or 16 Or 32 Or 64, HealthCheckLevel))
            Dim nl As String = Environment.NewLine
            Assert.Equal("INPUT 1: ACTIVE" & nl & "INPUT 2: ACTIVE" & nl & "STOCK: JAMMED" & nl & "PRESENTER: READY" & nl & "CUTTER: INOPERATIVE" & nl, parts)
            Assert.Equal(parts, rig.Device.CheckHealthText)
        End Using
    End Sub

    <Fact>
    Public Sub StatisticsComeFromThePrinterAndAreReadAgainOnUpdate()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            ' Statistics come back as XML whose children carry Name and Value attributes.
            Dim value = Function(xml As String, name As String) XElement.Parse(xml).Elements().Single(Function(e) e.@Name = name).@Value
            Dim all As String = rig.Device.RetrieveStatistics()
            Assert.Equal("43800117", value(all, "SerialNumber"))
            Assert.Equal("438", value(all, "ModelName"))
            Assert.Equal("2.10", value(all, "FirmwareRevision"))
            Assert.Equal("0", value(all, "HoursPoweredCount"))
            Assert.Equal("Serial", value(rig.Device.RetrieveStatistic("Interface"), "Interface"))
            ' Asking by name returns only those entries. The Upos category equals all of them, and
            ' the Manufacturer category is empty.
            Assert.Equal(2, XElement.Parse(rig.Device.RetrieveStatistics({"ModelName", "SerialNumber"})).Elements().Count())
            Assert.Equal(all, rig.Device.RetrieveStatistics(StatisticCategories.Upos))
            Assert.Empty(XElement.Parse(rig.Device.RetrieveStatistics(StatisticCategories.Manufacturer)).Elements())

            rig.Printer.SerialNumber = "43800999"
            ' Updating queries the printer again, so the changed serial number is returned
            ' afterwards.
            rig.Device.UpdateStatistics(StatisticCategories.All, Nothing)
            Assert.Equal("43800999", value(rig.Device.RetrieveStatistic("SerialNumber"), "SerialNumber"))
            rig.Device.UpdateStatistic("SerialNumber", Nothing)
            rig.Device.UpdateStatistics(New Statistic() {})
            Assert.Equal(4, rig.Printer.Received.Where(Function(c) c = "^D324)").Count())
        End Using
    End Sub
#End Region

#Region "17 DirectIO, 18 UpdateFirmware"
    <Fact>
    Public Sub DirectIOSendsRawReadsFilesAndEditsTheScript()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            ' Command 0 sends raw text. Data 0 returns the printer's answer, data 1 sends without
            ' waiting, and data 2 takes a prefix before the colon.
            Assert.Equal("1" & vbLf, rig.Device.DirectIO(0, 0, "^D564").Object)
            Assert.Equal("Printer Response Not Requested", rig.Device.DirectIO(0, 1, "^D740)1").Object)
            Assert.Equal("832,8" & vbLf, rig.Device.DirectIO(0, 2, "1:^D647)").Object)

            rig.Device.PrintMemoryBitmap(Receipt, New Bitmap(8, 8), 8, -1)
            ' Command 1 lists the temporary graphics, here the bitmap just uploaded.
            Assert.Equal({"temp0"}, DirectCast(rig.Device.DirectIO(1, 0, Nothing).Object, List(Of String)))

            ' Command 3 merges lines into the pending script and returns it. The new ^D200 also
            ' updates the configuration (labelWidth 3.000, detection value 2 saved as "Die-Cut")
            ' and the page area, 2 inches high, so 2 × dpi.
            Dim edited As String = rig.Device.DirectIO(3, 0, "^D200)3.000,2.000,0.1,0,6.0,2,0,0^F9)1,1,@normal_12,1,1,0,1,0,11^T9)Added").Object.ToString()
            Assert.Contains("^D200)3.000,2.000,0.1,0,6.0,2,0,0", edited)
            Assert.Contains("^T9)Added", edited)
            Assert.Equal("3.000", rig.Device.GetConfigurationProperty("labelWidth"))
            Assert.Equal("Die-Cut", rig.Device.GetConfigurationProperty("detectionMethod"))
            Assert.Equal(rig.So.dpi * 2, rig.Device.PageModeArea.Y, 0)

            ' Command 4 removes the lines that start with each given prefix.
            edited = rig.Device.DirectIO(4, 0, "^T9)^D200)").Object.ToString()
            Assert.DoesNotContain("^T9)", edited)
            Assert.DoesNotContain("^D200)", edited)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateFirmwareSendsEachFileOfAFolderAndEndsOnRestarted()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            Dim folder As String = Path.GetFullPath("firmware")
            Directory.CreateDirectory(folder)
            File.WriteAllText(Path.Combine(folder, "boot.bin"), "BOOT IMAGE" & vbLf & "0102030405")
            File.WriteAllText(Path.Combine(folder, "main.bin"), "MAIN IMAGE 2.11")
            rig.Device.UpdateFirmware(folder)
            ' Each firmware file sent raises DirectIO event 12, so two files give two events.
            Assert.Equal(2, rig.EventsOf(Of DirectIOEventArgs)().Where(Function(e) e.EventNumber = 12).Count())
            Directory.Delete(folder, True)
        End Using
    End Sub
#End Region

#Region "19 Property rules"
    <Fact>
    Public Sub MapModeConvertsTheStoredMeasures()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            rig.Device.MapMode = MapMode.English
            ' 40 dots at 203.2 dots an inch are 197 thousandths of an inch.
            Assert.Equal(197, rig.Device.RecLineHeight)
            ' 832 dots are 4.0945 inches, 4094 thousandths. The 1.5-inch page is 305 dots, read
            ' back as 1501.
            Assert.Equal(4094, rig.Device.RecLineWidth)
            Assert.Equal(1501, rig.Device.PageModeArea.Y)
            rig.Device.MapMode = MapMode.Metric
            ' 40 dots are 5.0 mm, which is 500 hundredths.
            Assert.Equal(500, rig.Device.RecLineHeight)
        End Using
    End Sub

    <Fact>
    Public Sub LineCharsLetterQualityAndSidewaysCharsFollowTheLabel()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            rig.Device.RecLineChars = 42
            ' 43 characters do not fit the 832-dot line, so the setter fails with a message
            ' starting "43 Too Large" and the old value stays.
            Dim tooMany As Exception = Assert.ThrowsAny(Of Exception)(Sub() rig.Device.RecLineChars = 43)
            Assert.StartsWith("43 Too Large", tooMany.Message)
            Assert.Equal(42, rig.Device.RecLineChars)

            ' Letter quality sets the ^D200 speed field to 2 and draft sets it to 8. The speed is
            ' also saved to the configuration.
            rig.Device.RecLetterQuality = True
            Assert.Equal("2", D200(Script(rig.Device))(4))
            rig.Device.RecLetterQuality = False
            Assert.Equal("8", D200(Script(rig.Device))(4))
            Assert.Equal("8", rig.Device.GetConfigurationProperty("speed"))

            ' 1.5 inches are 305 dots, which hold 25 characters of the 12-dot font.
            Assert.Equal(25, rig.Device.RecSidewaysMaxChars)
        End Using
    End Sub

    <Fact>
    Public Sub JournalSlipColourAndCharacterSetSettingsAreRefused()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            Dim refusals As Action() = {
                Sub() rig.Device.JrnLineChars = 40, Sub() rig.Device.JrnLineHeight = 10, Sub() rig.Device.JrnLineSpacing = 10,
                Sub() rig.Device.JrnLetterQuality = True, Sub() rig.Device.JrnCurrentCartridge = PrinterColors.Primary,
                Sub() rig.Device.SlpLineChars = 40, Sub() rig.Device.SlpLineHeight = 10, Sub() rig.Device.SlpLineSpacing = 10,
                Sub() rig.Device.SlpLetterQuality = True, Sub() rig.Device.RecCurrentCartridge = PrinterColors.Primary,
                Sub() rig.Device.CartridgeNotify = PrinterCartridgeNotify.Enabled, Sub() rig.Device.CharacterSet = 437,
                Sub() rig.Device.PageModeStation = PrinterStation.Slip}
            For Each refused As Action In refusals
                ' Each setter is refused with Illegal, which leaves CharacterSet at 998 and
                ' JrnLineChars at 1. Setting those same values afterwards is accepted.
                Assert.Equal(ErrorCode.Illegal, Assert.Throws(Of PosControlException)(refused).ErrorCode)
            Next
            Assert.Equal(998, rig.Device.CharacterSet)
            Assert.Equal(1, rig.Device.JrnLineChars)
            rig.Device.JrnLineChars = 1
            rig.Device.CharacterSet = 998
        End Using
    End Sub

    <Fact>
    Public Sub AsyncModeNumbersTheOutputsAndReportsEachComplete()
        Using rig As New PrinterRig()
            ' Before the device is enabled, AsyncMode stays False.
            rig.Device.AsyncMode = True
            Assert.False(rig.Device.AsyncMode)
            rig.Enabled()
            rig.Device.AsyncMode = True
            rig.Device.PrintNormal(Receipt, "One")
            rig.Device.PrintBarCode(Receipt, "123", BarCodeSymbology.Code39, 100, 400, -1, BarCodeTextPosition.None)
            rig.Device.CutPaper(100)
            ' Each async output takes the next id, so three outputs end at 3, and their completion
            ' events arrive in that order.
            Assert.Equal(3, rig.Device.OutputId)
            PrinterRig.Until(Function() rig.EventsOf(Of OutputCompleteEventArgs)().Count = 3)
            Assert.Equal({1, 2, 3}, rig.EventsOf(Of OutputCompleteEventArgs)().Select(Function(e) e.OutputId))
        End Using
    End Sub
#End Region

#Region "20 Status, 21 Logging, 22 The rest"
    <Fact>
    Public Sub ThePrintersStatusReachesTheApplication()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            rig.Device.CheckHealth(HealthCheckLevel.Internal)
            ' A health check with the printer ready raises status 1001. With STOCK OUT it raises
            ' 24, and RecEmpty becomes True.
            PrinterRig.Until(Function() rig.EventsOf(Of StatusUpdateEventArgs)().Any(Function(e) e.Status = 1001))
            rig.Printer.Faults = "STOCK OUT"
            rig.Device.CheckHealth(HealthCheckLevel.Internal)
            PrinterRig.Until(Function() rig.EventsOf(Of StatusUpdateEventArgs)().Any(Function(e) e.Status = 24))
            Assert.True(rig.Device.Properties.RecEmpty)

            rig.Printer.Faults = "CUTTER ERROR"
            ' A synchronous check turns a printer error into an exception. In async mode it
            ' becomes an ErrorEvent at the output locus, with level Recoverable and the device in
            ' the Error state.
            Assert.StartsWith("Error Detected in Printer Response", Assert.Throws(Of PosControlException)(Sub() rig.Device.CheckHealth(HealthCheckLevel.Internal)).Message)
            rig.Device.AsyncMode = True
            rig.Device.CheckHealth(HealthCheckLevel.Internal)
            PrinterRig.Until(Function() rig.EventsOf(Of DeviceErrorEventArgs)().Any())
            Assert.Equal(ErrorLocus.Output, rig.EventsOf(Of DeviceErrorEventArgs)()(0).ErrorLocus)
            Assert.Equal(PrinterErrorLevel.Recoverable, rig.Device.Properties.ErrorLevel)
            Assert.Equal(ControlState.Error, rig.Device.State)
        End Using
    End Sub

    <Fact>
    Public Sub LoggingFollowsTheConfigurationAndDirectIO5()
        Dim folder As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Raltefen OPOS Log"
        Dim log As String = folder & "\OPOS log"
        ' The log is deleted first so only this run's entries are read.
        File.Delete(log)
        ' Both logging keys are switched on from the configuration, in either letter case.
        Using rig As New PrinterRig(New Dictionary(Of String, String) From {{"loggingCommunication", "Enabled"}, {"loggingOther", "enabled"}})
            rig.Device.Open()
            ' Open logs its own entry and one for each command it sends.
            Assert.Contains(": Open" & Environment.NewLine, File.ReadAllText(log))
            Assert.Contains(": DirectIO command 0: ^D647)", File.ReadAllText(log))

            ' DirectIO command 5 sets the logging mode from its object. Mode 0 stops both logs, so
            ' the next DirectIO leaves the file length unchanged.
            Assert.Equal(0, rig.Device.DirectIO(5, 0, 0).Object)
            Dim length As Long = New FileInfo(log).Length
            rig.Device.DirectIO(0, 1, "^D740)1")
            Assert.Equal(length, New FileInfo(log).Length)
            ' Mode 3 keeps only the other log and saves the switches, as setLoggingMode(3) does.
            rig.Device.DirectIO(5, 0, 3)
            Assert.Equal("logging communication:False" & Environment.NewLine & "logging other:True", File.ReadAllText(folder & "\OPOS Logger Enabled"))
        End Using
    End Sub

    <Fact>
    Public Sub PrintTwoNormalAndMarkFeedAreRefusedAndValidateDataActsOffTheReceipt()
        Using rig As PrinterRig = New PrinterRig().Enabled()
            Dim refused = Function(action As Action) Assert.Throws(Of PosControlException)(action).ErrorCode
            ' Printing to two stations at once and MarkFeed are refused with Illegal.
            Assert.Equal(ErrorCode.Illegal, refused(Sub() rig.Device.PrintTwoNormal(PrinterStation.Receipt Or PrinterStation.Journal, "One", "Two")))
            Assert.Equal(ErrorCode.Illegal, refused(Sub() rig.Device.MarkFeed(PrinterMarkFeeds.ToCutter)))
            ' ValidateData on the receipt sends nothing, as the later check that "^D564)2" never
            ' arrived shows.
            rig.Device.ValidateData(Receipt, Esc & "E^D564)2")
            rig.Device.AsyncMode = True
            ' In async mode the refused outputs are still completed.
            refused(Sub() rig.Device.PrintTwoNormal(PrinterStation.Receipt Or PrinterStation.Journal, "One", "Two"))
            refused(Sub() rig.Device.MarkFeed(PrinterMarkFeeds.ToCutter))
            PrinterRig.Until(Function() rig.EventsOf(Of OutputCompleteEventArgs)().Count = 2)
            ' A second later, still nothing has printed.
            Thread.Sleep(1000)
            Assert.Empty(rig.Printer.Printed)
            Assert.DoesNotContain("^D564)2", rig.Printer.Received)
            ' Only stations other than the receipt act on the sequences.
            rig.Device.ValidateData(PrinterStation.Slip, Esc & "E^D564)2")
            ' On the slip station the same data passes through and reaches the printer.
            PrinterRig.Until(Function() rig.Printer.Received.Contains("^D564)2"))
        End Using
    End Sub
#End Region
End Class
