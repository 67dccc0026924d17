' A point-of-service receipt printer service object built on PosPrinterBase that talks to the
' device over a serial port and logs traffic to a folder under the user's application data.
' Property overrides pin unsupported stations and features (journal, slip, color cartridges,
' non-ASCII character sets, cartridge notification) to fixed values and reject any other value
' with an Illegal error. The page-mode direction and position setters keep a rotated coordinate
' pair in step with the print area. EventRaiser loops under dioMutex, draining the serial port,
' parsing each reply and queuing it as a DirectIO event, while InLineAndTransactionTimer prints a
' pending transaction once in-line activity has been idle past a timeout. CheckHealth sends a
' status command through DirectIO, retries up to three times, and turns the reply text into
' per-component lines that it caches for CheckHealthText.
Imports Microsoft.PointOfService
Imports Microsoft.PointOfService.BaseServiceObjects
Imports System.Collections.Generic
Imports System.threading
Imports System.Data.SqlTypes
Imports System.Drawing
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.io
Imports System.io.Ports
Imports System.IO.BinaryWriter
Imports System.math

<ServiceObject("PosPrinter", "ObtaDexPrinter", "Raltefen 426 438 Pos Printer SO", 1, 14)>
Partial Public Class IxtaRelSO
    Inherits PosPrinterBase

    'This is the top and bottom logo that is printed from the BMP SMALL LOGO function.
    Private topLogo As String = ""
    Private bottomLogo As String = ""
    ''' <summary>
    ''' Receives both communication and other log lines; it is built in the constructor with two
    ''' flags read from configuration that choose which kinds are written.
    ''' </summary>
    Private writer As LogWriter
    ''' <summary>
    ''' While this is False, the AsyncMode getter reports False whatever the base holds.
    ''' </summary>
    Private currentlyOpen As Boolean = False
    ''' <summary>
    ''' Created in the field initializer with fixed settings: COM1, 115200 baud, no parity, 8 data
    ''' bits, one stop bit. EventRaiser polls it with ReadExisting.
    ''' </summary>
    Private sPort As New System.IO.Ports.SerialPort("COM1", 115200, System.IO.Ports.Parity.None, 8, System.IO.Ports.StopBits.One)
    ''' <summary>
    ''' This map and the one below are exact inverses of each other; a detection name added to one
    ''' needs the same code added to the other, or a round trip between name and number fails.
    ''' </summary>
    Private detectionPropertyToNumber As Dictionary(Of String, String) = New Dictionary(Of String, String)() From {
        {"None/Continuous", "0"},
        {"Black Line", "1"},
        {"Die-Cut", "2"},
        {"Blow-Hole", "3"}
        }
    Private detectionNumberToProperty As Dictionary(Of String, String) = New Dictionary(Of String, String)() From {
        {"0", "None/Continuous"},
        {"1", "Black Line"},
        {"2", "Die-Cut"},
        {"3", "Blow-Hole"}
        }
        'Relays the state of the printer

    Private powerStateVal As PowerState = PowerState.Unknown
    'This is the mutex for asynchronous mode. No commands are executed while this is held by an executingC# thread
    Private asyncModeMutex As New Mutex(False, "asyncModeMutex")

    ''' <summary>
    ''' Field initializers, including the serial port and the LDS2Script with its configuration
    ''' reads, run before this body.
    ''' </summary>
    Public Sub New()
        Dim logFolder As String
        logFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\Raltefen OPOS Log"
        ' CreateDirectory does nothing when the folder already exists, so this is safe to repeat
        ' on every construction and must run before LogWriter uses the folder.
        System.IO.Directory.CreateDirectory(logFolder)
        writer = New LogWriter(logFolder, getLoggingCommunicationFromConfiguration(), getLoggingOtherFromConfiguration())
    End Sub

    Public Overrides ReadOnly Property RecSidewaysMaxChars() As Integer
        Get
            ' A page length of zero means no page size is known, so the base value is used
            ' instead. If currentFont has no underscore, IndexOf returns -1, the whole name is
            ' parsed, and that throws unless the name is all digits.
            If pageSizeY > 0 Then
                ' The page length is divided by the size after "_" in currentFont. For 610 and
                ' "@normal_12" that gives 50.83, returned as 50.
                Return Math.Floor(pageSizeY / Convert.ToSingle(Integer.Parse(currentFont.Substring(currentFont.IndexOf("_"C) + 1))))
            Else
                Return MyBase.RecSidewaysMaxChars
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property RecSidewaysMaxLines() As Integer
        Get
            Return MyBase.RecSidewaysMaxLines
        End Get
    End Property

    Public Overrides ReadOnly Property PowerState() As PowerState
        Get
            Return powerStateVal
        End Get
    End Property
    ''' <summary>
    ''' The setter always stores into the base, but the getter masks it while the device is not
    ''' open, so a value set early only shows once currentlyOpen becomes True.
    ''' </summary>
    Public Overrides Property AsyncMode() As Boolean
        Get
            Return currentlyOpen AndAlso MyBase.AsyncMode
        End Get
        Set(value As Boolean)
            MyBase.AsyncMode = value
        End Set
    End Property
    ''' <summary>
    ''' Always reads as Disabled; setting Disabled is a silent no-op, and setting Enabled throws.
    ''' </summary>
    Public Overrides Property CartridgeNotify() As PrinterCartridgeNotify
        Get
            Return PrinterCartridgeNotify.Disabled
        End Get
        Set(value As PrinterCartridgeNotify)
            If value = PrinterCartridgeNotify.Enabled Then
                Throw New PosControlException("Cartridge Notification is not supported.", ErrorCode.Illegal)
            End If
        End Set
    End Property
    Public Overrides Property CharacterSet() As Integer
        Get
            Return MyBase.CharacterSet
        End Get
        Set(value As Integer)
            ' The base value is forced to Ascii before the check, so even a rejected call leaves
            ' Ascii in place. The journal, slip and page-station setters below follow the same
            ' force-then-check pattern.
            MyBase.CharacterSet = CharacterSetCapability.Ascii
            If value <> CharacterSetCapability.Ascii Then
                Throw New PosControlException("Character sets other than ASCII are not supported.", ErrorCode.Illegal)
            End If
        End Set
    End Property
    Public Overrides Property JrnCurrentCartridge() As PrinterColors
        Get
            Return MyBase.JrnCurrentCartridge
        End Get
        Set(value As PrinterColors)
            MyBase.JrnCurrentCartridge = PrinterColors.None
            If value <> PrinterColors.None Then
                Throw New PosControlException("Journal station is not supported.", ErrorCode.Illegal)
            End If
        End Set
    End Property
    Public Overrides Property JrnLetterQuality() As Boolean
        Get
            Return MyBase.JrnLetterQuality
        End Get
        Set(value As Boolean)
            MyBase.JrnLetterQuality = False
            If value = True Then
                Throw New PosControlException("Journal station is not supported.", ErrorCode.Illegal)
            End If
        End Set
    End Property
    Public Overrides Property JrnLineChars() As Integer
        Get
            Return MyBase.JrnLineChars
        End Get
        Set(value As Integer)
            ' Unlike the other journal setters, the one accepted value here is 1, not 0.
            MyBase.JrnLineChars = 1
            If value <> 1 Then
                Throw New PosControlException("Journal station is not supported.", ErrorCode.Illegal)
            End If
        End Set
    End Property
    Public Overrides Property JrnLineHeight() As Integer
        Get
            Return MyBase.JrnLineHeight
        End Get
        Set(value As Integer)
            MyBase.JrnLineHeight = 0
            If value <> 0 Then
                Throw New PosControlException("Journal station is not supported", ErrorCode.Illegal)
            End If
        End Set
    End Property
    Public Overrides Property JrnLineSpacing() As Integer
        Get
            Return MyBase.JrnLineSpacing
        End Get
        Set(value As Integer)
            MyBase.JrnLineSpacing = 0
            If value <> 0 Then
                Throw New PosControlException("Journal station is not supported", ErrorCode.Illegal)
            End If
        End Set
    End Property
    Public Overrides Property PageModeStation() As PrinterStation
        Get
            Return MyBase.PageModeStation
        End Get
        Set(value As PrinterStation)
            ' Receipt is the only station stored, whatever was requested.
            MyBase.PageModeStation = PrinterStation.Receipt
            If value <> PrinterStation.Receipt Then
                Throw New PosControlException("Only receipt station is supported.", ErrorCode.Illegal)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Backing field kept in this class; the setter writes only here and never to the base's own
    ''' cartridge property.
    ''' </summary>
    Private RecCurrentCartridgeVal As PrinterColors
    Public Overrides Property RecCurrentCartridge() As PrinterColors
        Get
            Return RecCurrentCartridgeVal
        End Get
        Set(value As PrinterColors)
            RecCurrentCartridgeVal = PrinterColors.None
            If value <> PrinterColors.None Then
                Throw New PosControlException("Color cartridges are not supported.", ErrorCode.Illegal)
            End If
        End Set
    End Property
    Public Overrides Property RecLineChars() As Integer
        Get
            Return MyBase.RecLineChars
        End Get
        Set(value As Integer)
            ' Values up to getLineCharsLimit(), rounded as resetLineChars rounds it, are accepted,
            ' so a limit of 48 admits 48 and one of 41.6 admits 42.
            If value <= Convert.ToInt32(getLineCharsLimit()) Then
                MyBase.RecLineChars = value
            Else
                ' A plain Exception is thrown, and its message reports the unrounded limit.
                Throw New Exception(value & " Too Large, Maximum: " & getLineCharsLimit())
            End If
        End Set
    End Property
    'This variable keeps track of the rotation state when immediately rotating instead of waiting for the 
    'PageModePrintData to be called. Rotating immediately is calling printLDS2Script for each item printed
    '. Use of this variable: clockwise=1, counterclockwise=-1
    Private immediateRotation As Integer = 0
    ''' <summary>
    ''' Maps the direction to a rotation in degrees: BottomToTop 90, RightToLeft 180, TopToBottom
    ''' 270, and anything else (LeftToRight or None) 0. It also clears immediateRotation.
    ''' </summary>
    Public Overrides Property PageModePrintDirection() As PageModePrintDirection
        Get
            Return MyBase.PageModePrintDirection
        End Get
        Set(value As PageModePrintDirection)
            immediateRotation = 0
            If value = PageModePrintDirection.BottomToTop Then
                rotation = 90
            ElseIf value = PageModePrintDirection.RightToLeft Then
                rotation = 180
            ElseIf value = PageModePrintDirection.TopToBottom Then
                rotation = 270
            Else
                rotation = 0
            End If
            'Set includeBarCodesInRotation and includeBitmapsInRotation to default, true value now that we are rotating
            includeBarCodesInRotation = True
            includeBitmapsInRotation = True

            ' None is stored as LeftToRight, because the position setters only recompute for the
            ' four real directions.
            MyBase.PageModePrintDirection = value
            If value = PageModePrintDirection.None Then
                MyBase.PageModePrintDirection = PageModePrintDirection.LeftToRight
            End If
            ' Assigning each position to itself runs its overridden setter, which recomputes
            ' rotatedX and rotatedY for the new direction against the current print area.
            PageModeHorizontalPosition = PageModeHorizontalPosition
            PageModeVerticalPosition = PageModeVerticalPosition
        End Set
    End Property
    'When PageModePrintDirection is set, PageModePosition changes. When PageModeHorizontalPosition is set
    'or PageModeVerticalPosition is set rotationX and rotationY also need to be set, otherwise the Position
    'values will not be updated and you cannot GetPrintData AfterSetting the PrintDirection because the
    'PrintArea is not the same.
    Private rotatedX As Integer = 0
    Private rotatedY As Integer = 0
    ''' <summary>
    ''' The mapping works like this: with a print area 500 wide and 300 high, H=100 and V=40,
    ''' TopToBottom gives rotatedX=460, rotatedY=100, and RightToLeft gives rotatedX=400,
    ''' rotatedY=260. A direction outside the four leaves the pair unchanged.
    ''' </summary>
    Public Overrides Property PageModeHorizontalPosition() As Integer
        Get
            Return MyBase.PageModeHorizontalPosition
        End Get
        Set(value As Integer)
            MyBase.PageModeHorizontalPosition = value

            If PageModePrintDirection = PageModePrintDirection.LeftToRight Then
                rotatedX = PageModeHorizontalPosition
                rotatedY = PageModeVerticalPosition
            ElseIf PageModePrintDirection = PageModePrintDirection.TopToBottom Then
                rotatedX = PageModePrintArea.Width - PageModeVerticalPosition
                rotatedY = PageModeHorizontalPosition
            ElseIf PageModePrintDirection = PageModePrintDirection.RightToLeft Then
                rotatedX = PageModePrintArea.Width - PageModeHorizontalPosition
                rotatedY = PageModePrintArea.Height - PageModeVerticalPosition
            ElseIf PageModePrintDirection = PageModePrintDirection.BottomToTop Then
                rotatedX = PageModeVerticalPosition
                rotatedY = PageModePrintArea.Height - PageModeHorizontalPosition
            End If
        End Set
    End Property
    ''' <summary>
    ''' Uses the same mapping as the horizontal setter, so a change to one must be made to both or
    ''' the pair will depend on which position was set last.
    ''' </summary>
    Public Overrides Property PageModeVerticalPosition() As Integer
        Get
            Return MyBase.PageModeVerticalPosition
        End Get
        Set(value As Integer)
            MyBase.PageModeVerticalPosition = value
            If PageModePrintDirection = PageModePrintDirection.LeftToRight Then
                rotatedX = PageModeHorizontalPosition
                rotatedY = PageModeVerticalPosition
            ElseIf PageModePrintDirection = PageModePrintDirection.TopToBottom Then
                rotatedX = PageModePrintArea.Width - PageModeVerticalPosition
                rotatedY = PageModeHorizontalPosition
            ElseIf PageModePrintDirection = PageModePrintDirection.RightToLeft Then
                rotatedX = PageModePrintArea.Width - PageModeHorizontalPosition
                rotatedY = PageModePrintArea.Height - PageModeVerticalPosition
            ElseIf PageModePrintDirection = PageModePrintDirection.BottomToTop Then
                rotatedX = PageModeVerticalPosition
                rotatedY = PageModePrintArea.Height - PageModeHorizontalPosition
            End If
        End Set
    End Property
    ''' <summary>
    ''' Rebuilds a D200 command from lastD200 with a new value in its fifth field. The size starts
    ''' at 8, is multiplied by 2.54 when lds2Units is millimeters, then by 0.25 when letter quality
    ''' is requested; for millimeters and True that gives 8 × 2.54 × 0.25 = 5.08.
    ''' </summary>
    Public Overrides Property RecLetterQuality() As Boolean
        Get
            Return MyBase.RecLetterQuality
        End Get
        Set(value As Boolean)
            'This is the report on present settings D200 command result
            ' ,D1,S2,B2,R8,F0,P1
            Dim size As Single = 8
            If lds2Units = LDS2POSUnitConverter.LDS2Measurement.Millimeters Then
                size = size * 2.54
            End If
            If value = True Then
                size = size * 0.25
            End If
            Dim front As String = ""
            Dim back As String = ""
            Dim comma As Integer = 0
            ' Front keeps everything up to and including the fourth comma, back keeps everything
            ' from the fifth comma on, and the text between them is dropped. For
            ' ",D1,S2,B2,R8,F0,P1", front is ",D1,S2,B2," and back is ",F0,P1", so inches with
            ' False send ",D1,S2,B2,8,F0,P1".
            For i As Integer = 0 To lastD200.Length() - 1
                If lastD200(i) = "," Then
                    comma += 1
                    If comma <= 4 Then
                        front += ","
                    Else
                        back += ","
                    End If
                Else
                    If comma < 4 Then
                        front += lastD200(i)
                    ElseIf comma > 4 Then
                        back += lastD200(i)
                    End If
                End If
            Next
            'I need to make sure the string to send is not missing portions.
            If front.Length > 0 AndAlso size.ToString().Length > 0 AndAlso back.Length > 0 Then
                DirectIO(3, 0, front + size.ToString() + back)
            End If
        End Set
    End Property
    Public Overrides Property SlpLetterQuality() As Boolean
        Get
            Return MyBase.SlpLetterQuality
        End Get
        Set(value As Boolean)
            MyBase.SlpLetterQuality = False
            If value = True Then
                Throw New PosControlException("Slip station is not supported.", ErrorCode.Illegal)
            End If
        End Set
    End Property
    Public Overrides Property SlpLineChars() As Integer
        Get
            Return MyBase.SlpLineChars
        End Get
        Set(value As Integer)
            MyBase.SlpLineChars = 0
            If value <> 0 Then
                Throw New PosControlException("Slip station is not supported.", ErrorCode.Illegal)
            End If
        End Set
    End Property
    Public Overrides Property SlpLineHeight() As Integer
        Get
            Return MyBase.SlpLineHeight
        End Get
        Set(value As Integer)
            MyBase.SlpLineHeight = 0
            If value <> 0 Then
                Throw New PosControlException("Slip station is not supported.", ErrorCode.Illegal)
            End If
        End Set
    End Property
    Public Overrides Property SlpLineSpacing() As Integer
        Get
            Return MyBase.SlpLineSpacing
        End Get
        Set(value As Integer)
            MyBase.SlpLineSpacing = 0
            If value <> 0 Then
                Throw New PosControlException("Slip station is not supported.", ErrorCode.Illegal)
            End If
        End Set
    End Property

    Public Overrides Property PowerNotify() As PowerNotification
        Get
            Return MyBase.PowerNotify
        End Get
        Set(value As PowerNotification)
            MyBase.PowerNotify = value
        End Set
    End Property

    Private OutputIdVal As Integer = 0
    'Every time an asynchronous output request is aded the output id should increment.
    Private outputIDMutex As New Mutex(False, "outputIDMutex")
    Public Overrides ReadOnly Property OutputId() As Integer
        Get
            Return OutputIdVal
        End Get
    End Property
    ''' <summary>
    ''' The new value is copied while the mutex is still held, so each caller gets its own id even
    ''' if another thread increments right after; reading OutputIdVal after the release could return
    ''' a later id.
    ''' </summary>
    Public Function incrementAndGetOutputIDSemaphored() As Integer
        outputIDMutex.WaitOne()
        OutputIdVal = OutputIdVal + 1
        Dim newOutputId As Integer = OutputIdVal
        outputIDMutex.ReleaseMutex()
        Return newOutputId
    End Function

    Private dpiVal As Single
    ''' <summary>
    ''' The setter also writes the type-level LDS2POSUnitConverter.dpi, so it affects every
    ''' conversion made through that converter, not just this instance's.
    ''' </summary>
    Public Property dpi() As Single
        Get
            Return dpiVal
        End Get
        Set(value As Single)
            LDS2POSUnitConverter.dpi = value
            dpiVal = value
        End Set
    End Property
    Private updateFNLocations As Boolean = True
    Private TransactionPageSizeVal As Rectangle
    ''' <summary>
    ''' Outside transaction mode, a set is silently ignored and the value is not stored. The height
    ''' is treated as dots whatever MapMode is, and it is converted to LDS2 units before being
    ''' passed to the script.
    ''' </summary>
    Public Property TransactionPageSize() As System.Drawing.Rectangle
        Get
            Return TransactionPageSizeVal
        End Get
        Set(value As System.Drawing.Rectangle)
            If inTransactionMode Then
                TransactionPageSizeVal = value
                script.SetTransactionPageSize(Me, LDS2POSUnitConverter.ToLDS2UnitsFrom(Me, value.Height, MapMode.Dots), updateFNLocations)
            End If
        End Set
    End Property
    Private TransactionPagePositionBeforeInLineTransaction As Integer = 0
    Private TransactionPagePositionVal As Integer = 0
    Public Property TransactionPagePosition() As Integer
        Get
            Return TransactionPagePositionVal
        End Get
        Set(value As Integer)
            TransactionPagePositionVal = value
        End Set
    End Property

    Private dotCount As Integer = 0

    ''' <summary>
    ''' RecLetterQuality reads this as the source for the command it rebuilds; it stays empty until
    ''' something assigns it.
    ''' </summary>
    Public lastD200 As String = ""
    ''' <summary>
    ''' The configuration getters run once per instance, in this field initializer, before the
    ''' constructor body.
    ''' </summary>
    Private script As New LDS2Script(getCutterParameterFromConfiguration(), getPresenterD575ModeParameterFromConfiguration(), getPrefeedSpeedFromConfiguration(), getPresentSpeedFromConfiguration(), getRetractSpeedFromConfiguration(), getPresentDistanceFromConfiguration(), getLoopLengthFromConfiguration(), getTakeLabelTimeoutFromConfiguration())
    Private scaleX As Integer = 1
    Private scaleY As Integer = 1
    Private reverseVideo As Boolean = False
    Private rotation As Integer = 0
    Private includeBarCodesInRotation As Boolean = True
    Private includeBitmapsInRotation As Boolean = True
    Private textJustification As String = "11" 'set to left bottom by default
    Private temporaryImageCount As Integer = 0
    ''' <summary>
    ''' Zero means no page length is known; RecSidewaysMaxChars and distanceCovered both treat it as
    ''' "no page".
    ''' </summary>
    Private pageSizeY As Integer = 0
    Private pageSizeX As Integer = 0
    Private inPageMode As Boolean = False
    Private inTransactionMode As Boolean = False
    Private inLineMode As Boolean = True
    Private inLineTemp As Boolean = False
    Private inLineAndTransaction As Boolean = False
    Private timeOfLastInLine As Long = 0
    Private distanceRemainder As Integer = 0
    Private distanceToPaperCut As Integer = 0
    Private log As String = ""
    Private distanceCoveredVal As Integer = 0
    ''' <summary>
    ''' The setter derives the lines left to the paper cut. With pageSizeY 610, distance 1500 and a
    ''' line spacing of 40 dots, the remainder is 1500 mod 610 = 280, and (610 − 280) / 40 = 8.25,
    ''' stored as 8. With no page size the result is 0.
    ''' </summary>
    Public Property distanceCovered As Integer
        Get
            Return distanceCoveredVal
        End Get
        Set(value As Integer)
            distanceCoveredVal = value
            If pageSizeY > 0 Then
                distanceRemainder = distanceCovered Mod pageSizeY

            Else
                distanceRemainder = 0
            End If
            distanceToPaperCut = (pageSizeY - distanceRemainder) / LDS2POSUnitConverter.POSToPOS(Me.RecLineSpacing, MyBase.MapMode, MapMode.Dots)
            ' The result is published through the base's RecLinesToPaperCut property.
            Me.Properties.RecLinesToPaperCut = distanceToPaperCut
        End Set
    End Property
    ''' <summary>
    ''' Defaults to inches; RecLetterQuality scales its size by 2.54 when this is set to
    ''' millimeters.
    ''' </summary>
    Public lds2Units As LDS2POSUnitConverter.LDS2Measurement = LDS2POSUnitConverter.LDS2Measurement.Inches
    Private currentFontVal As String = "@normal_12"
    Private bitmapNames As List(Of String) = New List(Of String)
    Private bitmapComments As List(Of String) = New List(Of String)
    Private bitmapNumbers As New Dictionary(Of Integer, String)
    Private mostRecentCheckHealthText As String = ""
    Private Property currentFont() As String
        Get
            Return currentFontVal
        End Get
        Set(value As String)
            Try
                ' If either name lacks a number after its underscore, the parse throws, rescaling
                ' is skipped, and the new name is still stored below.
                Dim currentFontSize As Integer = Integer.Parse(currentFontVal.Split("_"c)(1))
                Dim newFontSize As Integer = Integer.Parse(value.Split("_"c)(1))
                Me.RecLineHeight = (Convert.ToSingle(newFontSize) / Convert.ToSingle(currentFontSize) * Me.RecLineHeight)
                Me.RecLineSpacing = (Convert.ToSingle(newFontSize) / Convert.ToSingle(currentFontSize) * Me.RecLineSpacing)
                resetLineChars()
            Catch ex As Exception

            End Try
            currentFontVal = value
        End Set
    End Property

    Private eventThread As Thread
    ''' <summary>
    ''' EventRaiser keeps looping while this is True; clearing it stops the loop after the pass in
    ''' progress finishes.
    ''' </summary>
    Private keepCatchingDirectIO As Boolean = True
    Private semaphoreA As Integer = 0
    Private semaphoreB As Integer = 0
    Private releaseDeadlock = False
    ''' <summary>
    ''' Each pass takes dioMutex and reads the port every 700 ms until a read comes back empty, so a
    ''' reply is gathered until the line has been quiet for 700 ms. Any data is logged, marks the
    ''' printer Online, is parsed, and is queued as DirectIO event 0. Exceptions are queued as event
    ''' 1 with their text.
    ''' </summary>
    Sub EventRaiser()
        While keepCatchingDirectIO
            dioMutex.WaitOne()
            Try
                Dim data As String
                Dim fullData As String = ""
                Dim noData As Boolean = False
                data = ""
                While noData = False
                    ' Because the sleep comes before each read, every pass holds dioMutex for at
                    ' least 700 ms, even when the port is idle.
                    Thread.Sleep(700)
                    data = sPort.ReadExisting
                    fullData += data
                    If data.Length < 1 Then
                        noData = True
                    End If
                End While

                If fullData.Length > 0 Then
                    Writer.WriteCommunication(getTimeNowString() & ": readData in EventRaiser: " & fullData & System.Environment.NewLine)
                    powerStateVal = PowerState.Online
                    ParsePrinterResponse(fullData)
                    MyBase.QueueEvent(New DirectIOEventArgs(0, 0, fullData))
                End If
            Catch e As Exception
                Writer.WriteCommunication(getTimeNowString() & ": Exception in EventRaiser: " & e.ToString & System.Environment.NewLine)
                MyBase.QueueEvent(New DirectIOEventArgs(1, 0, e.ToString))
            End Try
            ' The release sits outside the Try, so both the normal path and the failure path free
            ' the mutex. A Mutex must be released by the thread that acquired it.
            dioMutex.ReleaseMutex()

            ' This pause, taken with dioMutex free, gives other threads waiting on the mutex a
            ' chance to take it between passes.
            Thread.Sleep(200)
        End While

    End Sub
    ''' <summary>
    ''' All three values are milliseconds compared against Environment.TickCount. The pause value,
    ''' Long.MaxValue, can never be exceeded, so while it is in force the timer never fires.
    ''' </summary>
    Private usualInLineTransactionTimeout As Long = 500
    Private pauseInLineTransactionTimeout As Long = Long.MaxValue
    Private inLineTransactionTimeout As Long = usualInLineTransactionTimeout
    Private dioMutex As New Mutex(False, "dioMutex")
    Private claimStatusException As PosControlException = Nothing
    Private statisticsUpdated As Boolean = False
    ''' <summary>
    ''' Loops while inLineAndTransaction is True. Once more than inLineTransactionTimeout
    ''' milliseconds have passed since timeOfLastInLine, it prints the receipt transaction;
    ''' otherwise it polls every 5 ms. The loop resets neither the flag nor the timestamp itself.
    ''' </summary>
    Sub InLineAndTransactionTimer()
        Writer.WriteOther(getTimeNowString() & ": InLineAndTransactionTimer" & System.Environment.NewLine)
        timeOfLastInLine = Environment.TickCount
        While inLineAndTransaction
            'get tick count and say 
            If Environment.TickCount - timeOfLastInLine > inLineTransactionTimeout Then
                ' No caller waits on this thread, so a failed print goes out as DirectIO event 1,
                ' as the event thread's failures do.
                Try
                    TransactionPrint(PrinterStation.Receipt, PrinterTransactionControl.Normal)
                Catch e As Exception
                    Writer.WriteOther(getTimeNowString() & ": Exception in InLineAndTransactionTimer: " & e.ToString & System.Environment.NewLine)
                    MyBase.QueueEvent(New DirectIOEventArgs(1, 0, e.ToString))
                End Try
            Else
                Thread.Sleep(5)
            End If
        End While
    End Sub
    ''' <summary>
    ''' Setting the current mode is a no-op. Otherwise the page-mode area, print area, positions and
    ''' receipt line measures are converted from the old mode to the new one before the base mode
    ''' changes. The conversions read Me.MapMode as their source, so MyBase.MapMode must be assigned
    ''' last.
    ''' </summary>
    Public Overrides Property MapMode() As MapMode
        Get
            Return MyBase.MapMode
        End Get
        Set(value As MapMode)

            If value = MyBase.MapMode Then
                Return
            End If

            '::convert PageModePrintArea too:
            Properties.PageModeArea = New Point(LDS2POSUnitConverter.POSToPOS(Properties.PageModeArea.X, Me.MapMode, value), LDS2POSUnitConverter.POSToPOS(Properties.PageModeArea.Y, Me.MapMode, value))
            Properties.PageModePrintArea = New Rectangle(LDS2POSUnitConverter.POSToPOS(Properties.PageModePrintArea.X, Me.MapMode, value),
            LDS2POSUnitConverter.POSToPOS(Properties.PageModePrintArea.Y, Me.MapMode, value),
            LDS2POSUnitConverter.POSToPOS(Properties.PageModePrintArea.Width, Me.MapMode, value),
            LDS2POSUnitConverter.POSToPOS(Properties.PageModePrintArea.Height, Me.MapMode, value))

            '::convert PageMode position too:
            Properties.PageModeHorizontalPosition = LDS2POSUnitConverter.POSToPOS(Properties.PageModeHorizontalPosition, Me.MapMode, value)
            ' The positions are written through Properties, which bypasses the overridden setters,
            ' so rotatedX and rotatedY are not recomputed here.
            Properties.PageModeVerticalPosition = LDS2POSUnitConverter.POSToPOS(Properties.PageModeVerticalPosition, Me.MapMode, value)

            '::convert RecLine Measurements:
            Properties.RecLineHeight = LDS2POSUnitConverter.POSToPOS(Properties.RecLineHeight, Me.MapMode, value)
            Properties.RecLineSpacing = LDS2POSUnitConverter.POSToPOS(Properties.RecLineSpacing, Me.MapMode, value)
            Properties.RecLineWidth = LDS2POSUnitConverter.POSToPOS(Properties.RecLineWidth, Me.MapMode, value)
            ' resetLineChars runs while the base still holds the old mode.
            resetLineChars()
            MyBase.MapMode = value
        End Set
    End Property
    Private serialNum As String = "Not Found"
    Private transactionMutex As New Mutex(False, "transactionMutex")
    Private secondsUntilTimeout As Integer = 0
    ''' <summary>
    ''' While True, CheckHealth returns a countdown message built from secondsUntilTimeout and never
    ''' contacts the printer.
    ''' </summary>
    Private firmwareUpdateInProgress As Boolean = False
    Private xDefault As String = "2"
    Private yDefault As String = "2"
    Private gapDefault As String = "0"
    Private drmDefault As String = "0"
    Private speedDefault As String = "6"
    Private detDefault As String = "0"
    Private xOffDefault As String = "0"
    Private yOffDefault As String = "0"
    ''' <summary>
    ''' These are Shared fields, so every instance in the process sees a single value for each.
    ''' </summary>
    Private Shared cutterParameter As String = ""
    Private Shared presenterD575ModeParameter As Integer = -1
    Private Shared ejectWaitForParameter As String = ""
    Private Shared presentDistanceParameter As String = ""
    Private Shared loopLengthParameter As String = ""
    Private Shared prefeedSpeedParameter As String = ""
    Private Shared presentSpeedParameter As String = ""
    Private Shared retractSpeedParameter As String = ""
    Private Shared takeLabelTimeoutParameter As String = ""
    ''' <summary>
    ''' The Internal level sends "^E", External sends "^D960)2", and any other level also sends
    ''' "^E". Each is sent through DirectIO with a "10:" prefix, up to three times until a non-empty
    ''' reply arrives.
    ''' </summary>
    Public Overrides Function CheckHealth(ByVal level As HealthCheckLevel) As String
        Writer.WriteOther(getTimeNowString() & ": CheckHealth" & System.Environment.NewLine)
        Dim attempts As Integer
        Dim returnStatus As String = "No Communication with Printer"
        Dim statusCommand As String
        If firmwareUpdateInProgress = True Then
            returnStatus = ("Firmware Update in Progress, " + secondsUntilTimeout.ToString + " Seconds Until Timeout")
        Else
            If (level = HealthCheckLevel.Internal) Then
                statusCommand = "^E"
            ElseIf (level = HealthCheckLevel.External) Then
                statusCommand = "^D960)2"
            Else
                statusCommand = "^E"
            End If
            attempts = 0
            Dim reply As String = ""
            While (attempts < 3 AndAlso reply.Length < 1)
                reply = DirectIO(0, 2, "10:" + statusCommand).Object.ToString()
                attempts += 1
            End While

            If reply.Length > 0 Then
                returnStatus = reply
            End If
            ' For any level other than Internal and External, the raw reply is replaced by a
            ' report built from the level's bits: 4 input 1, 8 input 2, 16 stock, 32 presenter, 64
            ' cutter. Level 20 with a reply containing "LOW STOCK" yields "INPUT 1: INACTIVE" and
            ' "STOCK: LOW". With no reply, the checked components read INACTIVE or READY.
            If Not level = HealthCheckLevel.Internal AndAlso Not level = HealthCheckLevel.External Then
                returnStatus = ""
                If ((CInt(level) And 4) > 0) Then
                    ' Input 1 is reported active whenever input 2, AP READY or PRINT appears as
                    ' well, so an active input 2 always implies an active input 1.
                    If reply.Contains("INPUT 1") OrElse reply.Contains("INPUT 2") OrElse reply.Contains("AP READY") OrElse reply.Contains("PRINT") Then
                        returnStatus += "INPUT 1: ACTIVE" + System.Environment.NewLine
                    Else
                        returnStatus += "INPUT 1: INACTIVE" + System.Environment.NewLine
                    End If
                End If
                If ((CInt(level) And 8) > 0) Then
                    If reply.Contains("INPUT 2") OrElse reply.Contains("AP READY") OrElse reply.Contains("PRINT") Then
                        returnStatus += "INPUT 2: ACTIVE" + System.Environment.NewLine
                    Else
                        returnStatus += "INPUT 2: INACTIVE" + System.Environment.NewLine
                    End If
                End If
                If ((CInt(level) And 16) > 0) Then
                    ' The checks run in order, so a reply containing both JAMMED and OUT reports
                    ' JAMMED.
                    If reply.Contains("STOCK JAMMED") Then
                        returnStatus += "STOCK: JAMMED" + System.Environment.NewLine
                    ElseIf reply.Contains("STOCK OUT") Then
                        returnStatus += "STOCK: OUT" + System.Environment.NewLine
                    ElseIf reply.Contains("LOW STOCK") Then
                        returnStatus += "STOCK: LOW" + System.Environment.NewLine
                    Else
                        returnStatus += "STOCK: READY" + System.Environment.NewLine
                    End If
                End If
                If ((CInt(level) And 32) > 0) Then
                    If reply.Contains("PRESENTER ERROR") Then
                        returnStatus += "PRESENTER: ERROR" + System.Environment.NewLine
                    Else
                        returnStatus += "PRESENTER: READY" + System.Environment.NewLine
                    End If
                End If
                If ((CInt(level) And 64) > 0) Then
                    If reply.Contains("CUTTER ERROR") Then
                        returnStatus += "CUTTER: ERROR" + System.Environment.NewLine
                    ElseIf reply.Contains("CUTTER JAMMED") Then
                        returnStatus += "CUTTER: JAMMED" + System.Environment.NewLine
                    ElseIf reply.Contains("CUTTER INOPERATIVE") Then
                        returnStatus += "CUTTER: INOPERATIVE" + System.Environment.NewLine
                    Else
                        returnStatus += "CUTTER: READY" + System.Environment.NewLine
                    End If
                End If
            End If
        End If
        ' Every outcome is cached here, including the firmware-update message and the "No
        ' Communication" default, for CheckHealthText to return.
        mostRecentCheckHealthText = returnStatus
        Writer.WriteOther(getTimeNowString() & ": returned status: " & returnStatus & System.Environment.NewLine)
        Return returnStatus
    End Function
    ''' <summary>
    ''' Returns an empty string until CheckHealth has run at least once.
    ''' </summary>
    Public Overrides ReadOnly Property CheckHealthText() As String
        Get
            Return mostRecentCheckHealthText
        End Get
    End Property

End Class
