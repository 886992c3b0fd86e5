' Stands in for Windows' device enumeration (Windows.Devices.Enumeration.Pnp) off Windows: the objects
' come from a JSON device store, the file named by PNP_DEVICES, else devices.json beside the program.
Namespace Windows.Devices.Enumeration.Pnp
    Public Enum PnpObjectType
        DeviceInterface
        DeviceContainer
        Device
        DeviceInterfaceClass
    End Enum

    Public Class PnpObject
        Private Type As PnpObjectType
        Private Id As String
        Public Property Properties As IReadOnlyDictionary(Of String, Object)

        Public Shared Function FindAllAsync(type As PnpObjectType, requestedProperties As IEnumerable(Of String), Optional aqsFilter As String = Nothing) As Task(Of IReadOnlyList(Of PnpObject))
            Dim found = Load().Where(Function(o) o.Type = type AndAlso (aqsFilter Is Nothing OrElse o.Passes(aqsFilter.Split(":="))))
            Return Task.FromResult(Of IReadOnlyList(Of PnpObject))(found.Select(Function(o) o.Pick(requestedProperties)).ToList())
        End Function

        Public Shared Function CreateFromIdAsync(type As PnpObjectType, id As String, requestedProperties As IEnumerable(Of String)) As Task(Of PnpObject)
            Return Task.FromResult(Load().First(Function(o) o.Type = type AndAlso o.Id = id).Pick(requestedProperties))
        End Function

        Private Shared Function Load() As List(Of PnpObject)
            Dim fn = If(Environment.GetEnvironmentVariable("PNP_DEVICES"), Path.Combine(AppContext.BaseDirectory, "devices.json"))
            Return JsonDocument.Parse(File.ReadAllText(fn)).RootElement.EnumerateArray().Select(Function(e) New PnpObject With {
                .Type = [Enum].Parse(Of PnpObjectType)(e.GetProperty("Type").GetString()),
                .Id = e.GetProperty("Id").GetString(),
                .Properties = e.GetProperty("Properties").EnumerateObject().ToDictionary(Function(p) p.Name, Function(p) ToValue(p.Value))}).ToList()
        End Function

        Private Shared Function ToValue(v As JsonElement) As Object
            Select Case v.ValueKind
                Case JsonValueKind.True, JsonValueKind.False : Return v.GetBoolean()
                ' Every number comes back as Int64, every all-numeric array as bytes, and anything
                ' else, a GUID included, as text; Windows keeps each property's own type, such as
                ' a Guid for a container id.
                Case JsonValueKind.Number : Return v.GetInt64()
                Case JsonValueKind.Array
                    Dim items = v.EnumerateArray().ToArray()
                    If items.All(Function(i) i.ValueKind = JsonValueKind.Number) Then Return items.Select(Function(i) i.GetByte()).ToArray()
                    Return items.Select(Function(i) i.ToString()).ToArray()
                Case Else : Return v.ToString()
            End Select
        End Function

        ' Only the AQS form "name:=value".
        Private Function Passes(filter() As String) As Boolean
            Dim value As Object = Nothing
            Properties.TryGetValue(filter(0), value)
            Return String.Equals(Convert.ToString(value), filter(1), StringComparison.OrdinalIgnoreCase)
        End Function

        ' Exactly the requested keys; "{guid},pid" comes back as "{guid} pid", a missing one as Nothing.
        Private Function Pick(requestedProperties As IEnumerable(Of String)) As PnpObject
            Dim props As New Dictionary(Of String, Object)
            For Each name In requestedProperties
                Dim key = name.Replace("},", "} "), value As Object = Nothing
                Properties.TryGetValue(key, value)
                props(key) = value
            Next
            ' The copy keeps neither the id nor the type, unlike Windows, where each returned
            ' object carries both.
            Return New PnpObject With {.Properties = props}
        End Function
    End Class
End Namespace
