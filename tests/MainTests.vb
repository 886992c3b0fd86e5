' Runs the program through Module1.Main on the sample store in stubs/.
Public Class MainTests
    ''' <summary>
    ''' xUnit builds a new instance per test, so each test starts from its own run of Main.
    ''' </summary>
    Private ConsoleText, ReportFile, Report As String

    Public Sub New()
        Dim out As New StringWriter, original = Console.Out
        ' Restoring in Finally gives the console back even when Main throws.
        Console.SetOut(out)
        Try
            Module1.Main()
        Finally
            Console.SetOut(original)
        End Try
        ConsoleText = out.ToString()
        ' With a first line of "Writing output to r.txt", the path taken is r.txt.
        ReportFile = ConsoleText.Split(Environment.NewLine)(0).Substring("Writing output to ".Length)
        Report = File.ReadAllText(ReportFile)
    End Sub

    Private Function Count(text As String) As Integer
        ' Splitting on the whole text gives one piece more than its occurrences: "a-b-a" split on
        ' "a" gives three pieces, a count of two.
        Return Report.Split(text).Length - 1
    End Function

    <Fact>
    Public Sub RunWritesSixSections()
        Assert.StartsWith("Writing output to ", ConsoleText)
        Assert.Contains("Written output to ", ConsoleText)
        ' MainAsync writes six separator lines, one before each section and one before the lookup.
        Assert.Equal(6, Count(New String("-"c, 57) & Environment.NewLine))
    End Sub

    <Fact>
    Public Sub ListsConnectedDevicesOnce()
        Assert.Equal(1, Count("[DeviceInformation.FindAllAsync] - USB Keyboard"))
        Assert.DoesNotContain("Old Printer", Report)
    End Sub

    <Fact>
    Public Sub ListsEachKind()
        Assert.Equal(2, Count("[PnpObject.FindAllAsync(DeviceInterface)] - USB Keyboard"))
        Assert.Equal(1, Count("[PnpObject.FindAllAsync(Device)] - USB Keyboard"))
        Assert.Equal(1, Count("[PnpObject.FindAllAsync(DeviceInterfaceClass)] - "))
        Assert.Contains("[PnpObject.FindAllAsync(DeviceInterfaceClass)] - Keyboard", Report)
        Assert.Contains("[PnpObject.FindAllAsync(DeviceContainer)] - USB Keyboard", Report)
    End Sub

    <Fact>
    Public Sub LooksUpTheFirstConnectedDevice()
        ' If the header is missing, IndexOf gives -1 and Substring throws, failing the test.
        Dim entry = Report.Substring(Report.IndexOf("[CreateFromIdAsync(USB\VID_1234&PID_0001\1)] - USB Keyboard"))
        Assert.Contains("    DEVPKEY_Device_DeviceDesc=USB Input Device", entry)
    End Sub

    <Fact>
    Public Sub SkipsTheLookupWhenNoDeviceIsConnected()
        Dim store = Path.GetTempFileName()
        File.WriteAllText(store, "[{""Type"": ""DeviceContainer"", ""Id"": ""c"", ""Properties"": {""System.ItemNameDisplay"": ""Hub"", ""System.Devices.Connected"": true}}]")
        ' Load reads the file this names, so the run sees one connected container and no device,
        ' leaving firstConnectedId unset.
        Environment.SetEnvironmentVariable("PNP_DEVICES", store)
        Try
            Module1.Main()
        Finally
            ' Cleared so later tests load the default store again.
            Environment.SetEnvironmentVariable("PNP_DEVICES", Nothing)
        End Try
        ' This reads the path from the constructor's run, relying on Main writing to the same file
        ' each time.
        Report = File.ReadAllText(ReportFile)
        Assert.Contains("[PnpObject.FindAllAsync(DeviceContainer)] - Hub", Report)
        Assert.DoesNotContain("CreateFromIdAsync", Report)
    End Sub

    <Fact>
    Public Sub WritesPropertiesByTheirRules()
        Assert.Contains("    DEVPKEY_Device_HardwareIds={USB\VID_1234&PID_0001,USB\VID_1234}", Report)
        Assert.Contains("    System.Devices.PhysicalDeviceLocation={1,2,3}", Report)
        Assert.Contains("    System.Devices.InterfaceEnabled=True", Report)
        Assert.DoesNotContain("System.Devices.IpAddress", Report)
    End Sub
End Class
