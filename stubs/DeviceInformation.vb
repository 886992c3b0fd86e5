' Stands in for Windows' device enumeration (Windows.Devices.Enumeration) off Windows.
Imports Windows.Devices.Enumeration.Pnp

Namespace Windows.Devices.Enumeration
    Public Class DeviceInformation
        Public Property Properties As IReadOnlyDictionary(Of String, Object)

        ' As on Windows: the device interfaces, with the default properties.
        Public Shared Async Function FindAllAsync() As Task(Of IReadOnlyList(Of DeviceInformation))
            Dim interfaces = Await PnpObject.FindAllAsync(PnpObjectType.DeviceInterface, {"System.ItemNameDisplay", "System.Devices.DeviceInstanceId", "System.Devices.Icon", "System.Devices.GlyphIcon", "System.Devices.InterfaceEnabled", "System.Devices.IsDefault", "System.Devices.PhysicalDeviceLocation", "System.Devices.ContainerId"})
            Return interfaces.Select(Function(i) New DeviceInformation With {.Properties = i.Properties}).ToList()
        End Function
    End Class
End Namespace
