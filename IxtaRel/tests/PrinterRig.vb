Imports System.IO
Imports System.Threading
Imports Microsoft.PointOfService
Imports Microsoft.PointOfService.BaseServiceObjects
Imports PrinterStandIn
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A printer stand-in on a port of its own, a configuration file that names it, and the service
''' object the host creates from that file, with every event it delivers.
''' </summary>
Public Class PrinterRig
    Implements IDisposable

    ''' <summary>
    ''' Defaults written into every rig's configuration file. WriteConfiguration copies them, and
    ''' caller entries replace or add keys, so a test passes only the keys it cares about and still
    ''' gets a complete label setup.
    ''' </summary>
    Public Shared ReadOnly DefaultProperties As New Dictionary(Of String, String) From {
        {"labelWidth", "4.000"}, {"labelHeight", "1.500"}, {"gapHeight", "0.155"},
        {"distanceToRegistrationMark", "0.813"}, {"speed", "6.0"}, {"detectionMethod", "Black Line"},
        {"xOffset", "0.000"}, {"yOffset", "0.000"}, {"cutterMode", "Enabled"}, {"presenterMode", "Disabled"},
        {"labelLooping", "Enabled"}, {"presenterPaperPath", "Present Out Front, Eject Out Front"},
        {"ejectWaitFor", "Timeout"}, {"presenterTakeLabelTimeout", "30"}, {"maximumPresentDistance", "2.0"},
        {"loopLength", "4.0"}, {"prefeedSpeed", "8.0"}, {"presentSpeed", "8.0"}, {"retractSpeed", "8.0"}}
    ''' <summary>
    ''' Shared counter behind the port names. Interlocked.Increment gives each rig its own port, the
    ''' first being COM11, so no two rigs in one run share a port or a configuration file.
    ''' </summary>
    Private Shared portNumber As Integer = 10

    Public ReadOnly Printer As LabelPrinter
    Public ReadOnly ConfigurationFile As String
    Public ReadOnly Device As PosPrinterBase
    Public ReadOnly Events As New List(Of EventArgs)

    Public Sub New(Optional properties As Dictionary(Of String, String) = Nothing)
        Dim port As String = "COM" & Interlocked.Increment(portNumber)
        Printer = New LabelPrinter(port)
        ' The printer is started before the host reads the configuration, so it is already
        ' listening on the port when a test opens the device.
        Printer.Start()
        ConfigurationFile = Path.GetFullPath(port & ".xml")
        WriteConfiguration(ConfigurationFile, port, properties)
        ' Handlers are attached right after creation and before any Open, so no event from Open
        ' onward is missed.
        Device = PosHost.CreateInstance(ConfigurationFile, "Label")
        AddHandler Device.DirectIOEvent, AddressOf Record
        AddHandler Device.StatusUpdateEvent, AddressOf Record
        AddHandler Device.OutputCompleteEvent, AddressOf Record
        AddHandler Device.ErrorEvent, AddressOf Record
    End Sub

    Public Shared Sub WriteConfiguration(file As String, port As String, Optional properties As Dictionary(Of String, String) = Nothing)
        ' Copying into a new dictionary keeps the shared defaults untouched by a caller's
        ' overrides.
        Dim values As New Dictionary(Of String, String)(DefaultProperties)
        If properties IsNot Nothing Then
            For Each pair As KeyValuePair(Of String, String) In properties
                values(pair.Key) = pair.Value
            Next
        End If
        ' One Device element with every merged value as a Property child. Its logical name "Label"
        ' is the one CreateInstance is called with.
        Dim device As XElement = <Device HardwarePath=<%= port %> Enabled="yes" PnP="no"><LogicalName Name="Label"/></Device>
        For Each pair As KeyValuePair(Of String, String) In values
            device.Add(<Property Name=<%= pair.Key %> Value=<%= pair.Value %>/>)
        Next
        Dim config As XElement = <PointOfServiceConfig Version="1.0"><ServiceObject Type="PosPrinter" Name="ObtaDexPrinter"><%= device %></ServiceObject></PointOfServiceConfig>
        config.Save(file)
    End Sub

    Private Sub Record(sender As Object, e As EventArgs)
        ' Events arrive on the service object's own threads, so both this add and the snapshot in
        ' EventsOf lock the list.
        SyncLock Events
            Events.Add(e)
        End SyncLock
    End Sub

    ''' <summary>Opens, claims and enables the device.</summary>
    Public Function Enabled() As PrinterRig
        ' The order matters: Claim needs an open device, and enabling needs the claim.
        Device.Open()
        Device.Claim(1000)
        Device.DeviceEnabled = True
        Return Me
    End Function

    Public ReadOnly Property So As IxtaRelSO
        Get
            Return DirectCast(Device, IxtaRelSO)
        End Get
    End Property

    ''' <summary>Waits until the printer has printed count scripts in all, and returns the last.</summary>
    Public Function Script(Optional count As Integer = 1) As String
        ' Waits up to Until's default ten seconds. count is one-based and counts from the rig's
        ' start, so Script(2) is the second label printed, not the latest.
        Until(Function() Printer.Printed.Count >= count)
        SyncLock Printer.Printed
            Return Printer.Printed(count - 1)
        End SyncLock
    End Function

    Public Function EventsOf(Of T As EventArgs)() As List(Of T)
        SyncLock Events
            ' Returns a copy made under the lock, so a caller can enumerate it while new events
            ' keep arriving.
            Return Events.OfType(Of T)().ToList()
        End SyncLock
    End Function

    Public Shared Sub Until(condition As Func(Of Boolean), Optional seconds As Integer = 10)
        ' Polls every 50 ms. The condition is checked before the deadline, so one that is already
        ' true returns at once; otherwise a TimeoutException ends the wait after seconds.
        Dim deadline As DateTime = DateTime.Now.AddSeconds(seconds)
        While Not condition()
            If DateTime.Now > deadline Then Throw New TimeoutException("The condition did not come true in time.")
            Thread.Sleep(50)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Only a device that is not closed is closed. The Finally block stops the printer and
            ' deletes the file even when Close throws, so a failed test leaves no port or file
            ' behind.
            If Device.State <> ControlState.Closed Then Device.Close()
        Finally
            Printer.Stop()
            File.Delete(ConfigurationFile)
        End Try
    End Sub
End Class
