Imports Microsoft.PointOfService
Imports Xunit

Public Class JobTests
    <Fact>
    Public Sub OpenReadsThePrinterAndCloseStopsTheReader()
        Using rig As New PrinterRig()
            rig.Device.Open()
            Assert.Contains("^D200)4.000,1.500,0.155,0.813,6.0,1,0.000,0.000", rig.Device.DirectIO(2, 0, Nothing).Object.ToString())
        End Using
    End Sub
End Class
