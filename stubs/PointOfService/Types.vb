' Stand-in for the POS for .NET host framework: the exception, result, event argument and
' attribute classes the service object and its application use.
Namespace Microsoft.PointOfService

    Public Class PosControlException
        Inherits Exception

        Public ReadOnly Property ErrorCode As ErrorCode

        Public Sub New(message As String)
            Me.New(message, ErrorCode.Failure)
        End Sub

        Public Sub New(message As String, errorCode As ErrorCode)
            MyBase.New(message)
            Me.ErrorCode = errorCode
        End Sub
    End Class

    Public Class DirectIOData
        Public ReadOnly Property Data As Integer
        Public ReadOnly Property [Object] As Object

        Public Sub New(data As Integer, obj As Object)
            Me.Data = data
            Me.Object = obj
        End Sub
    End Class

    Public Class DirectIOEventArgs
        Inherits EventArgs

        Public ReadOnly Property EventNumber As Integer
        Public ReadOnly Property Data As Integer
        Public ReadOnly Property [Object] As Object

        Public Sub New(eventNumber As Integer, data As Integer, obj As Object)
            Me.EventNumber = eventNumber
            Me.Data = data
            Me.Object = obj
        End Sub
    End Class

    Public Class StatusUpdateEventArgs
        Inherits EventArgs

        Public ReadOnly Property Status As Integer

        Public Sub New(status As Integer)
            Me.Status = status
        End Sub
    End Class

    Public Class OutputCompleteEventArgs
        Inherits EventArgs

        Public ReadOnly Property OutputId As Integer

        Public Sub New(outputId As Integer)
            Me.OutputId = outputId
        End Sub
    End Class

    Public Class DeviceErrorEventArgs
        Inherits EventArgs

        Public ReadOnly Property ErrorCode As ErrorCode
        Public ReadOnly Property ErrorCodeExtended As Integer
        Public ReadOnly Property ErrorLocus As ErrorLocus
        Public ReadOnly Property ErrorResponse As ErrorResponse

        Public Sub New(errorCode As ErrorCode, errorCodeExtended As Integer, errorLocus As ErrorLocus, errorResponse As ErrorResponse)
            Me.ErrorCode = errorCode
            Me.ErrorCodeExtended = errorCodeExtended
            Me.ErrorLocus = errorLocus
            Me.ErrorResponse = errorResponse
        End Sub
    End Class

    ''' <summary>
    ''' Marks a class as a service object; the host matches Type and Name against the device's
    ''' ServiceObject element in the configuration file.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class ServiceObjectAttribute
        Inherits Attribute

        Public ReadOnly Property DeviceType As String
        Public ReadOnly Property Name As String

        ''' <summary>
        ''' The description and the UnifiedPOS version numbers are taken but dropped here. POS for
        ''' .NET keeps them on the attribute alongside the device type and name.
        ''' </summary>
        Public Sub New(deviceType As String, name As String, description As String, uposMajorVersion As Integer, uposMinorVersion As Integer)
            Me.DeviceType = deviceType
            Me.Name = name
        End Sub
    End Class

    ''' <summary>
    ''' This class is empty in the stub, whereas in POS for .NET a Statistic carries a name and a
    ''' value.
    ''' </summary>
    Public Class Statistic
    End Class

End Namespace

Namespace Microsoft.PointOfService.BaseServiceObjects

    Public Class PrinterState
    End Class

    Public Class PrintResults
    End Class

End Namespace
