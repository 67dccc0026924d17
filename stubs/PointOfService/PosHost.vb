' Stand-in for the POS for .NET host framework: the host's part. It reads a configuration file,
' finds the device of a logical name, and creates the service object whose ServiceObject
' attribute matches the device's ServiceObject element, from the assemblies in the application's
' folder.
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Xml.Linq
Imports Microsoft.PointOfService.BaseServiceObjects

Namespace Microsoft.PointOfService

    Public Module PosHost

        ''' <summary>
        ''' In POS for .NET, PosExplorer.CreateInstance takes a DeviceInfo and returns a PosDevice.
        ''' This takes a file and a logical name and returns the service object typed as
        ''' PosPrinterBase, so the caller calls it directly.
        ''' </summary>
        Public Function CreateInstance(configurationFile As String, logicalName As String) As PosPrinterBase
            Dim device As XElement = XDocument.Load(configurationFile).Descendants("Device").FirstOrDefault(
                Function(d) d.Elements("LogicalName").Any(Function(l) l.@Name = logicalName))
            If device Is Nothing Then Throw New PosControlException("No device is named " & logicalName, ErrorCode.NoExist)
            Dim serviceObject As XElement = device.Parent

            Dim loaded As List(Of String) = AppDomain.CurrentDomain.GetAssemblies().Select(Function(a) a.GetName().Name).ToList()
            For Each file As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
                If Not loaded.Contains(Path.GetFileNameWithoutExtension(file)) Then
                    Try
                        Assembly.LoadFrom(file)
                    Catch ex As BadImageFormatException
                    End Try
                End If
            Next
            Dim serviceObjectType As Type = AppDomain.CurrentDomain.GetAssemblies().SelectMany(AddressOf LoadableTypes).FirstOrDefault(
                Function(t)
                    Dim attribute As ServiceObjectAttribute = t.GetCustomAttribute(Of ServiceObjectAttribute)()
                    Return attribute IsNot Nothing AndAlso
                        String.Equals(attribute.DeviceType, serviceObject.@Type, StringComparison.OrdinalIgnoreCase) AndAlso
                        String.Equals(attribute.Name, serviceObject.@Name, StringComparison.OrdinalIgnoreCase)
                End Function)
            If serviceObjectType Is Nothing Then Throw New PosControlException("No service object is named " & serviceObject.@Name, ErrorCode.NoService)

            PosPrinterBase.hostDevicePath = device.@HardwarePath
            PosPrinterBase.hostConfiguration = device.Elements("Property").ToDictionary(Function(p) p.@Name, Function(p) p.@Value)
            Try
                Return DirectCast(Activator.CreateInstance(serviceObjectType), PosPrinterBase)
            Finally
                PosPrinterBase.hostDevicePath = Nothing
                PosPrinterBase.hostConfiguration = Nothing
            End Try
        End Function

        Private Function LoadableTypes(assembly As Assembly) As IEnumerable(Of Type)
            Try
                Return assembly.GetTypes()
            Catch ex As ReflectionTypeLoadException
                Return ex.Types.Where(Function(t) t IsNot Nothing)
            End Try
        End Function

    End Module

End Namespace
