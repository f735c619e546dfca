' The device list, rxBuffer and dataRxDone are shared, so no two tests may run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts with a new stand-in adapter, with one I2C target at &H50, and a USB_Adapter
''' that found it.
''' </summary>
Public MustInherit Class StandInTest
    Protected mStandIn As New StandInAdapter(&H4D8, &H1234, &H50)
    Protected mAdapter As USB_Adapter

    Protected Sub New()
        UsbHid.devices = New StandInDeviceList(mStandIn)
        mAdapter = New USB_Adapter(&H1234, &H4D8)
    End Sub
End Class

Public Class JobTests
    Inherits StandInTest

    <Fact>
    Public Sub attachFindsTheAdapterByItsIDs()
        Assert.Equal(USB_Adapter.Status.success, mAdapter.register())
        Assert.True(mAdapter.targetAttached())
        Assert.False(New USB_Adapter(&H1235, &H4D8).targetAttached())
    End Sub

    <Fact>
    Public Sub unregisterIsUnsupported()
        Assert.Equal(USB_Adapter.Status.unsupportedFeature, mAdapter.unregister())
    End Sub

    <Fact>
    Public Sub i2cWriteIsReadBackByI2cRead()
        Dim value As Byte
        Assert.Equal(USB_Adapter.Status.success, mAdapter.i2cWrite(&H50, &H10, 1, &HA5))
        Assert.Equal(USB_Adapter.Status.success, mAdapter.i2cRead(&H50, &H10, 1, value))
        Assert.Equal(&HA5, value)
    End Sub

    <Fact>
    Public Sub i2cReadAutoReadsTheWholeBlock()
        Assert.Equal(USB_Adapter.Status.success, mAdapter.i2cWrite(&H50, &H20, 3, 7, 8, 9))
        Dim data(2) As Byte
        Assert.Equal(USB_Adapter.Status.success, mAdapter.i2cRead_auto(&H50, &H20, 3, data))
        Assert.Equal(New Byte() {7, 8, 9}, data)
    End Sub

    <Fact>
    Public Sub gpioWriteIsReadBackByGpioRead()
        Dim lines As Byte
        Assert.Equal(USB_Adapter.Status.success, mAdapter.gpioWrite(&H3C))
        Assert.Equal(USB_Adapter.Status.success, mAdapter.gpioRead(lines))
        Assert.Equal(&H3C, lines)
    End Sub

    <Fact>
    Public Sub gpioReadP34ReadsTheInputLine()
        Dim level As Byte
        mStandIn.p3_4Level = 1
        Assert.Equal(USB_Adapter.Status.success, mAdapter.gpioRead_P3_4(level))
        Assert.Equal(1, level)
    End Sub

    <Fact>
    Public Sub setBusSpeedReachesTheAdapter()
        Assert.Equal(USB_Adapter.Status.success, mAdapter.setBusSpeed(USB_Adapter.BusSpeed.speed400KHz))
        Assert.Equal(1, mStandIn.busSpeed)
    End Sub

    <Fact>
    Public Sub resetLineIsSetAndRead()
        Dim level As USB_Adapter.LogicLevel
        Assert.Equal(USB_Adapter.Status.success, mAdapter.setReset(USB_Adapter.LogicLevel.low))
        Assert.Equal(USB_Adapter.Status.success, mAdapter.getReset(level))
        Assert.Equal(USB_Adapter.LogicLevel.low, level)
        mAdapter.setReset(USB_Adapter.LogicLevel.high)
        mAdapter.getReset(level)
        Assert.Equal(USB_Adapter.LogicLevel.high, level)
    End Sub

    <Fact>
    Public Sub selfTestPasses()
        Assert.Equal(USB_Adapter.Status.success, mAdapter.runTestProgram())
    End Sub

    <Fact>
    Public Sub versionIsTheAdaptersFirmware()
        Dim ver As String = ""
        Assert.Equal(USB_Adapter.Status.success, mAdapter.version(ver))
        Assert.Equal(String.Join(".", mStandIn.firmwareVersion), ver)
    End Sub

    <Fact>
    Public Sub eepromWriteIsReadBackToTheLastAddress()
        Dim data(31) As Byte
        For i = 0 To 31
            data(i) = i + 100
        Next
        Dim readBack(31) As Byte
        Assert.Equal(USB_Adapter.Status.success, mAdapter.writeEeprom(8160, 32, data))
        Assert.Equal(USB_Adapter.Status.success, mAdapter.readEeprom(8160, 32, readBack))
        Assert.Equal(data, readBack)
    End Sub

    <Fact>
    Public Sub debugCaptureLogsEachExchange()
        Dim log As String = System.IO.Path.GetTempFileName()
        Try
            Dim ver As String = ""
            Assert.True(mAdapter.debugCapture(True, log))
            mAdapter.version(ver)
            Assert.True(mAdapter.debugCapture(False, log))
            Dim text As String = System.IO.File.ReadAllText(log)
            Assert.StartsWith("IO Debug:", text)
            Assert.Contains("Entering version()", text)
            Assert.Contains("rxBuffer[0-63]:" & Environment.NewLine & "80 01 04 02 00 ", text)
        Finally
            System.IO.File.Delete(log)
        End Try
    End Sub

    <Fact>
    Public Sub statisticsCountEachTransferAndClear()
        Dim stats As USB_Adapter.StatsBlock
        Dim value As Byte
        mAdapter.register()
        mAdapter.i2cWrite(&H50, 0, 1, 1)
        mAdapter.i2cRead(&H50, 0, 1, value)
        mAdapter.gpioWrite(1)
        mAdapter.getStatistics(stats)
        Assert.Equal(1, stats.numI2cWrite)
        Assert.Equal(1, stats.numI2cRead)
        Assert.Equal(1, stats.numGpioReadWrite)
        Assert.Equal(0, stats.numDriverError)

        mAdapter.clearStatistics()
        mAdapter.getStatistics(stats)
        Assert.Equal(0, stats.numI2cWrite)
    End Sub

    <Fact>
    Public Sub codeToStringNamesEachStatus()
        Dim text As String = ""
        mAdapter.codeToString(USB_Adapter.Status.deviceNotFound, text)
        Assert.Equal("Device Not Found", text)
        mAdapter.codeToString(CType(99, USB_Adapter.Status), text)
        Assert.Equal("Unknown Code", text)
    End Sub

    <Fact>
    Public Sub transportIsUsbHid()
        Assert.Equal(USB_Adapter.TransportType.usbHid, mAdapter.type())
        Assert.Equal("USB HID", mAdapter.typeString())
    End Sub

    <Fact>
    Public Sub sendAndReceiveExchangesARawReport()
        mAdapter.gpioWrite(&H5A)
        Dim request(63) As Byte
        request(0) = &H17
        Assert.True(mAdapter.sendAndReceive(request))
        Assert.Equal(New Byte() {&H97, 0, &H5A}, mAdapter.ResponseBuffer.Take(3))
    End Sub
End Class
