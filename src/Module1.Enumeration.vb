' Lists Windows devices, device interfaces, interface classes and device containers, and passes
' each item's property bag with a source label to DumpProperties. Items are kept only if their
' display name matches a connected device container, except interface classes, which are all
' dumped. Devices found through DeviceInformation are sorted and deduplicated by instance id, and
' the first one kept is queried again by id at the end.
Imports Windows.Devices.Enumeration
Imports Windows.Devices.Enumeration.Pnp
Partial Module Module1
    Private Async Function MainAsync() As Task

        ' The STANDARDPROPS names followed by the PKEYS keys are requested in every later
        ' PnpObject query.
        Dim requestedProperties() = STANDARDPROPS.Concat(PKEYS.Keys).ToArray

        ' The AQS filter returns only containers marked connected, and only the two properties
        ' needed to build the name set are requested.
        Dim connectedContainers = Await PnpObject.FindAllAsync(PnpObjectType.DeviceContainer, {"System.ItemNameDisplay", "System.Devices.Connected"}, "System.Devices.Connected:=true")

        ' Matching is by display name, not container id, so any item whose name equals a connected
        ' container's name passes; duplicate names collapse into one entry.
        Dim connected = New HashSet(Of String)(connectedContainers.Select(Function(i) CStr(i.Properties("System.ItemNameDisplay"))))

        Dim firstConnectedId As String = Nothing


        STDOUT.WriteLine("---------------------------------------------------------")


        Dim devices = Await DeviceInformation.FindAllAsync


        Dim dumpedIds As New HashSet(Of String)

        ' Sorting by instance id means firstConnectedId is the lowest-sorting connected id, not
        ' the first one enumerated.
        For Each di In devices.OrderBy(Function(d) d.Properties("System.Devices.DeviceInstanceId"))

            Dim id As String = di.Properties("System.Devices.DeviceInstanceId")

            If Not connected.Contains(di.Properties("System.ItemNameDisplay")) Then
                ' do nothing
            ElseIf dumpedIds.Contains(id) Then
                ' do nothing
            Else
                ' A repeated instance id later in the sorted list hits the previous branch and is
                ' not dumped twice.
                dumpedIds.Add(id)

                DumpProperties(di.Properties, "DeviceInformation.FindAllAsync")

                If firstConnectedId Is Nothing Then
                    firstConnectedId = id
                End If
            End If

        Next


        STDOUT.WriteLine("---------------------------------------------------------")


        For Each interf In (Await PnpObject.FindAllAsync(PnpObjectType.DeviceInterface, requestedProperties)).OrderBy(Function(d) d.Properties("System.ItemNameDisplay"))

            If Not connected.Contains(interf.Properties("System.ItemNameDisplay")) Then
                ' skip
            Else
                DumpProperties(interf.Properties, "PnpObject.FindAllAsync(DeviceInterface)")
            End If
        Next


        STDOUT.WriteLine("---------------------------------------------------------")

        For Each device In Await PnpObject.FindAllAsync(PnpObjectType.Device, requestedProperties)

            If Not connected.Contains(device.Properties("System.ItemNameDisplay")) Then
                ' skip
            Else
                DumpProperties(device.Properties, "PnpObject.FindAllAsync(Device)")
            End If

        Next


        STDOUT.WriteLine("---------------------------------------------------------")

        ' No connected filter is applied here, so every interface class is dumped.
        For Each d In Await PnpObject.FindAllAsync(PnpObjectType.DeviceInterfaceClass, requestedProperties)

            DumpProperties(d.Properties, "PnpObject.FindAllAsync(DeviceInterfaceClass)")
        Next


        STDOUT.WriteLine("---------------------------------------------------------")

        For Each container In Await PnpObject.FindAllAsync(PnpObjectType.DeviceContainer, requestedProperties)

            If Not connected.Contains(container.Properties("System.ItemNameDisplay")) Then
                ' skip
            Else
                DumpProperties(container.Properties, "PnpObject.FindAllAsync(DeviceContainer)")
            End If

        Next


        STDOUT.WriteLine("---------------------------------------------------------")

        ' This must run after the first loop, which sets firstConnectedId; with no connected device it is skipped.
        If firstConnectedId IsNot Nothing Then
            ' The device instance id from the first loop serves directly as the Device object id.
            Dim o = Await PnpObject.CreateFromIdAsync(PnpObjectType.Device, firstConnectedId, requestedProperties)

            DumpProperties(o.Properties, "CreateFromIdAsync(" & firstConnectedId & ")")
        End If

    End Function


End Module
