' Stand-in for the POS for .NET host framework: the base class of a POS printer service object.
' It keeps the Open / Claim / DeviceEnabled / Close state, backs the UnifiedPOS properties with
' Properties, answers the device's configuration, keeps statistics, and delivers queued events to
' the application on a thread of its own, so a service object may queue events while it holds its
' locks.
Imports System.Collections.Concurrent
Imports System.Linq
Imports System.Threading
Imports System.Xml.Linq

Namespace Microsoft.PointOfService.BaseServiceObjects

    Public MustInherit Class PosPrinterBase

        ' Set by the host around the constructor call, so the configuration is there while the
        ' derived class's field initializers run.
        <ThreadStatic> Friend Shared hostDevicePath As String
        <ThreadStatic> Friend Shared hostConfiguration As Dictionary(Of String, String)

        Private ReadOnly configuration As Dictionary(Of String, String)
        Private ReadOnly statistics As New Dictionary(Of String, String)
        Private ReadOnly events As New BlockingCollection(Of EventArgs)

        Public ReadOnly Property Properties As New PosPrinterProperties()
        Public ReadOnly Property DevicePath As String

        Public Event DirectIOEvent As EventHandler(Of DirectIOEventArgs)
        Public Event StatusUpdateEvent As EventHandler(Of StatusUpdateEventArgs)
        Public Event OutputCompleteEvent As EventHandler(Of OutputCompleteEventArgs)
        Public Event ErrorEvent As EventHandler(Of DeviceErrorEventArgs)

        Protected Sub New()
            DevicePath = hostDevicePath
            configuration = If(hostConfiguration, New Dictionary(Of String, String))
            Dim deliverer As New Thread(AddressOf DeliverEvents) With {.IsBackground = True}
            deliverer.Start()
        End Sub

        Public Function GetConfigurationProperty(name As String) As String
            Dim value As String = Nothing
            configuration.TryGetValue(name, value)
            Return value
        End Function

        Public Sub SetConfigurationProperty(name As String, value As String)
            configuration(name) = value
        End Sub

        ''' <summary>
        ''' Queued events go to the delivering thread and are raised as soon as it takes them,
        ''' because this stub has no FreezeEvents. POS for .NET holds queued events back while the
        ''' application has frozen them.
        ''' </summary>
        Protected Sub QueueEvent(e As EventArgs)
            events.Add(e)
        End Sub

        Private Sub DeliverEvents()
            For Each e As EventArgs In events.GetConsumingEnumerable()
                Try
                    If TypeOf e Is DirectIOEventArgs Then
                        RaiseEvent DirectIOEvent(Me, DirectCast(e, DirectIOEventArgs))
                    ElseIf TypeOf e Is StatusUpdateEventArgs Then
                        RaiseEvent StatusUpdateEvent(Me, DirectCast(e, StatusUpdateEventArgs))
                    ElseIf TypeOf e Is OutputCompleteEventArgs Then
                        RaiseEvent OutputCompleteEvent(Me, DirectCast(e, OutputCompleteEventArgs))
                    ElseIf TypeOf e Is DeviceErrorEventArgs Then
                        RaiseEvent ErrorEvent(Me, DirectCast(e, DeviceErrorEventArgs))
                    End If
                Catch ex As Exception
                    ' A failing handler must not stop the delivery of later events.
                End Try
            Next
        End Sub

#Region "State"
        Public ReadOnly Property State As ControlState
            Get
                Return Properties.State
            End Get
        End Property

        Public Overridable Sub Open()
            If State <> ControlState.Closed Then Throw New PosControlException("The device is already open.", ErrorCode.Illegal)
            Properties.State = ControlState.Idle
        End Sub

        ''' <summary>
        ''' The timeout is ignored, and the claim succeeds whenever the device is open, even if
        ''' another instance holds it. In POS for .NET, a claim held elsewhere makes Claim wait up
        ''' to the timeout and then fail with a timeout error.
        ''' </summary>
        Public Overridable Sub Claim(timeout As Integer)
            If State = ControlState.Closed Then Throw New PosControlException("The device is not open.", ErrorCode.Closed)
            Properties.Claimed = True
        End Sub

        Public Overridable Property DeviceEnabled As Boolean
            Get
                Return Properties.DeviceEnabled
            End Get
            Set(value As Boolean)
                If Not Properties.Claimed Then Throw New PosControlException("The device is not claimed.", ErrorCode.NotClaimed)
                Properties.DeviceEnabled = value
            End Set
        End Property

        Public Overridable Sub Close()
            If State = ControlState.Closed Then Throw New PosControlException("The device is not open.", ErrorCode.Closed)
            Properties.DeviceEnabled = False
            Properties.Claimed = False
            Properties.State = ControlState.Closed
        End Sub
#End Region

#Region "Statistics"
        Protected Sub SetStatisticValue(name As String, value As Object)
            statistics(name) = Convert.ToString(value)
        End Sub

        Public Overridable Function RetrieveStatistics() As String
            Return StatisticsXml(statistics.Keys)
        End Function

        Public Overridable Function RetrieveStatistics(names() As String) As String
            For Each name As String In names
                If Not statistics.ContainsKey(name) Then Throw New PosControlException("Unknown statistic " & name, ErrorCode.Illegal)
            Next
            Return StatisticsXml(names)
        End Function

        ''' <summary>
        ''' Manufacturer-defined statistics are the ones named with the "M_" prefix; every other
        ''' one is UnifiedPOS-defined.
        ''' </summary>
        Public Overridable Function RetrieveStatistics(category As StatisticCategories) As String
            Return StatisticsXml(statistics.Keys.Where(Function(name) category = StatisticCategories.All OrElse
                                                          (category = StatisticCategories.Manufacturer) = name.StartsWith("M_")))
        End Function

        Public Overridable Function RetrieveStatistic(name As String) As String
            Return RetrieveStatistics(New String() {name})
        End Function

        ''' <summary>
        ''' The XML holds only a UPOSStat root with one Statistic element per name, with the name
        ''' and value as attributes. It has none of the equipment section or the Parameter name and
        ''' value elements of the UnifiedPOS statistics XML.
        ''' </summary>
        Private Function StatisticsXml(names As IEnumerable(Of String)) As String
            Return New XElement("UPOSStat", names.Select(Function(name) New XElement("Statistic", New XAttribute("Name", name), New XAttribute("Value", statistics(name))))).ToString()
        End Function

        Public MustOverride Sub UpdateStatistic(name As String, value As Object)
        Public MustOverride Sub UpdateStatistics(category As StatisticCategories, value As Object)
        Public MustOverride Sub UpdateStatistics(statistics() As Statistic)
#End Region

#Region "Properties"
        Public Overridable Property AsyncMode As Boolean
            Get
                Return Properties.AsyncMode
            End Get
            Set(value As Boolean)
                Properties.AsyncMode = value
            End Set
        End Property

        Public Overridable Property PowerNotify As PowerNotification
            Get
                Return Properties.PowerNotify
            End Get
            Set(value As PowerNotification)
                Properties.PowerNotify = value
            End Set
        End Property

        Public Overridable Property MapMode As MapMode
            Get
                Return Properties.MapMode
            End Get
            Set(value As MapMode)
                Properties.MapMode = value
            End Set
        End Property

        Public Overridable Property CharacterSet As Integer
            Get
                Return Properties.CharacterSet
            End Get
            Set(value As Integer)
                Properties.CharacterSet = value
            End Set
        End Property

        Public ReadOnly Property FontTypefaceList As String()
            Get
                Return Properties.FontTypefaceList
            End Get
        End Property

        Public ReadOnly Property RotateSpecial As PrinterRotation
            Get
                Return Properties.RotateSpecial
            End Get
        End Property

        Public Overridable Property JrnCurrentCartridge As PrinterColors
            Get
                Return Properties.JrnCurrentCartridge
            End Get
            Set(value As PrinterColors)
                Properties.JrnCurrentCartridge = value
            End Set
        End Property

        Public Overridable Property JrnLetterQuality As Boolean
            Get
                Return Properties.JrnLetterQuality
            End Get
            Set(value As Boolean)
                Properties.JrnLetterQuality = value
            End Set
        End Property

        Public Overridable Property JrnLineChars As Integer
            Get
                Return Properties.JrnLineChars
            End Get
            Set(value As Integer)
                Properties.JrnLineChars = value
            End Set
        End Property

        Public Overridable Property JrnLineHeight As Integer
            Get
                Return Properties.JrnLineHeight
            End Get
            Set(value As Integer)
                Properties.JrnLineHeight = value
            End Set
        End Property

        Public Overridable Property JrnLineSpacing As Integer
            Get
                Return Properties.JrnLineSpacing
            End Get
            Set(value As Integer)
                Properties.JrnLineSpacing = value
            End Set
        End Property

        Public Overridable Property RecLetterQuality As Boolean
            Get
                Return Properties.RecLetterQuality
            End Get
            Set(value As Boolean)
                Properties.RecLetterQuality = value
            End Set
        End Property

        Public Overridable Property RecLineChars As Integer
            Get
                Return Properties.RecLineChars
            End Get
            Set(value As Integer)
                Properties.RecLineChars = value
            End Set
        End Property

        Public Property RecLineHeight As Integer
            Get
                Return Properties.RecLineHeight
            End Get
            Set(value As Integer)
                Properties.RecLineHeight = value
            End Set
        End Property

        Public Property RecLineSpacing As Integer
            Get
                Return Properties.RecLineSpacing
            End Get
            Set(value As Integer)
                Properties.RecLineSpacing = value
            End Set
        End Property

        Public Property RecLineWidth As Integer
            Get
                Return Properties.RecLineWidth
            End Get
            Set(value As Integer)
                Properties.RecLineWidth = value
            End Set
        End Property

        Public Overridable ReadOnly Property RecSidewaysMaxChars As Integer
            Get
                Return Properties.RecSidewaysMaxChars
            End Get
        End Property

        Public Overridable ReadOnly Property RecSidewaysMaxLines As Integer
            Get
                Return Properties.RecSidewaysMaxLines
            End Get
        End Property

        Public Overridable Property SlpLetterQuality As Boolean
            Get
                Return Properties.SlpLetterQuality
            End Get
            Set(value As Boolean)
                Properties.SlpLetterQuality = value
            End Set
        End Property

        Public Overridable Property SlpLineChars As Integer
            Get
                Return Properties.SlpLineChars
            End Get
            Set(value As Integer)
                Properties.SlpLineChars = value
            End Set
        End Property

        Public Overridable Property SlpLineHeight As Integer
            Get
                Return Properties.SlpLineHeight
            End Get
            Set(value As Integer)
                Properties.SlpLineHeight = value
            End Set
        End Property

        Public Overridable Property SlpLineSpacing As Integer
            Get
                Return Properties.SlpLineSpacing
            End Get
            Set(value As Integer)
                Properties.SlpLineSpacing = value
            End Set
        End Property

        Public ReadOnly Property PageModeArea As Point
            Get
                Return Properties.PageModeArea
            End Get
        End Property

        Public Property PageModePrintArea As Rectangle
            Get
                Return Properties.PageModePrintArea
            End Get
            Set(value As Rectangle)
                Properties.PageModePrintArea = value
            End Set
        End Property

        Public Overridable Property PageModePrintDirection As PageModePrintDirection
            Get
                Return Properties.PageModePrintDirection
            End Get
            Set(value As PageModePrintDirection)
                Properties.PageModePrintDirection = value
            End Set
        End Property

        Public Overridable Property PageModeHorizontalPosition As Integer
            Get
                Return Properties.PageModeHorizontalPosition
            End Get
            Set(value As Integer)
                Properties.PageModeHorizontalPosition = value
            End Set
        End Property

        Public Overridable Property PageModeVerticalPosition As Integer
            Get
                Return Properties.PageModeVerticalPosition
            End Get
            Set(value As Integer)
                Properties.PageModeVerticalPosition = value
            End Set
        End Property

        Public Overridable Property PageModeStation As PrinterStation
            Get
                Return Properties.PageModeStation
            End Get
            Set(value As PrinterStation)
                Properties.PageModeStation = value
                ' UnifiedPOS keeps None for no valid station; a selected station prints left to right.
                Properties.PageModePrintDirection = If(value = PrinterStation.None, PageModePrintDirection.None, PageModePrintDirection.LeftToRight)
            End Set
        End Property

        Public MustOverride ReadOnly Property PowerState As PowerState
        Public MustOverride ReadOnly Property OutputId As Integer
        Public MustOverride ReadOnly Property CheckHealthText As String
        Public MustOverride Property CartridgeNotify As PrinterCartridgeNotify
        Public MustOverride Property RecCurrentCartridge As PrinterColors
#End Region

#Region "Methods"
        Public MustOverride Function CheckHealth(level As HealthCheckLevel) As String
        Public MustOverride Function DirectIO(command As Integer, data As Integer, obj As Object) As DirectIOData
        Public MustOverride Sub PrintNormal(station As PrinterStation, data As String)
        Public MustOverride Sub PrintImmediate(station As PrinterStation, data As String)
        Public MustOverride Sub PrintBarCode(station As PrinterStation, data As String, symbology As BarCodeSymbology, height As Integer, width As Integer, alignment As Integer, textPosition As BarCodeTextPosition)
        Public MustOverride Sub PrintBitmap(station As PrinterStation, fileName As String, width As Integer, alignment As Integer)
        Public MustOverride Sub PrintMemoryBitmap(station As PrinterStation, data As Bitmap, width As Integer, alignment As Integer)
        Public MustOverride Sub SetBitmap(bitmapNumber As Integer, station As PrinterStation, fileName As String, width As Integer, alignment As Integer)
        Public MustOverride Sub DrawRuledLine(station As PrinterStation, positionList As String, direction As LineDirection, lineWidth As Integer, style As LineStyle, lineColor As Integer)
        Public MustOverride Sub RotatePrint(station As PrinterStation, rotation As PrintRotation)
        Public MustOverride Sub CutPaper(percentage As Integer)
        Public MustOverride Sub TransactionPrint(station As PrinterStation, control As PrinterTransactionControl)
        Public MustOverride Sub PageModePrint(control As PageModePrintControl)
        Public MustOverride Sub ClearPrintArea()
        Public MustOverride Sub ClearOutput()
        Public MustOverride Sub UpdateFirmware(firmwareFileName As String)
        Public MustOverride Sub ValidateData(station As PrinterStation, data As String)
        Protected MustOverride Sub ValidateDataImpl(station As PrinterStation, data As String)
        Protected MustOverride Function PrintNormalImpl(station As PrinterStation, printerState As PrinterState, data As String) As PrintResults

        ''' <summary>
        ''' The printer has one station, so printing on two at once is never possible.
        ''' </summary>
        Public Overridable Sub PrintTwoNormal(stations As PrinterStation, data1 As String, data2 As String)
            Throw New PosControlException("The device cannot print on two stations.", ErrorCode.Illegal)
        End Sub

        Public Overridable Sub MarkFeed(type As PrinterMarkFeeds)
            If (Properties.CapRecMarkFeed And type) = 0 Then Throw New PosControlException("The device does not support this mark feed.", ErrorCode.Illegal)
        End Sub

        ''' <summary>
        ''' The logo data is printed by the service object itself, so nothing is kept here.
        ''' </summary>
        Public Overridable Sub SetLogo(location As PrinterLogoLocation, data As String)
        End Sub
#End Region

    End Class

End Namespace
