Public Class ErrorPathTests
    Inherits StandInTest

    <Fact>
    Public Sub absentAdapterIsNotFound()
        UsbHid.devices = New StandInDeviceList()
        Dim adapter As New USB_Adapter(&H1234, &H4D8)
        Dim ver As String = "unchanged"

        Assert.Equal(USB_Adapter.Status.deviceNotFound, adapter.register())
        Assert.False(adapter.targetAttached())
        Assert.Equal(USB_Adapter.Status.deviceNotFound, adapter.version(ver))
        Assert.Equal("unchanged", ver)
    End Sub

    <Fact>
    Public Sub commandsUseTheStateThatRegisterLastFound()
        UsbHid.devices = New StandInDeviceList()
        Assert.Equal(USB_Adapter.Status.deviceNotFound, mAdapter.register())
        Assert.Equal(USB_Adapter.Status.deviceNotFound, mAdapter.gpioWrite(1))

        UsbHid.devices = New StandInDeviceList(mStandIn)
        Assert.True(mAdapter.targetAttached())
        Assert.Equal(USB_Adapter.Status.deviceNotFound, mAdapter.gpioWrite(1))
        Assert.Equal(USB_Adapter.Status.success, mAdapter.register())
        Assert.Equal(USB_Adapter.Status.success, mAdapter.gpioWrite(1))
    End Sub

    <Fact>
    Public Sub i2cAddressAndLengthLimits()
        Dim value As Byte
        Dim data(61) As Byte
        Assert.Equal(USB_Adapter.Status.invalidAddress, mAdapter.i2cWrite(0, 0, 1, 0))
        Assert.Equal(USB_Adapter.Status.invalidAddress, mAdapter.i2cRead(128, 0, 1, value))
        Assert.Equal(USB_Adapter.Status.invalidAddress, mAdapter.i2cRead_auto(0, 0, 1, data))
        Assert.Equal(USB_Adapter.Status.invalidLength, mAdapter.i2cWrite(&H50, 0, 61, data))
        Assert.Equal(USB_Adapter.Status.invalidLength, mAdapter.i2cWrite(&H50, 0, 2, 0))
        Assert.Equal(USB_Adapter.Status.invalidLength, mAdapter.i2cRead(&H50, 0, 0, value))
        Assert.Equal(USB_Adapter.Status.invalidLength, mAdapter.i2cRead_auto(&H50, 0, 62, data))
        Assert.Equal(USB_Adapter.Status.success, mAdapter.i2cRead_auto(&H50, 0, 61, data))

        Dim stats As USB_Adapter.StatsBlock
        mAdapter.getStatistics(stats)
        Assert.Equal(3, stats.numInvalidAddress)
        Assert.Equal(4, stats.numInvalidLength)
    End Sub

    <Fact>
    Public Sub eepromAddressAndCountLimits()
        Dim data(32) As Byte
        Assert.Equal(USB_Adapter.Status.invalidAddress, mAdapter.writeEeprom(-1, 1, data))
        Assert.Equal(USB_Adapter.Status.invalidAddress, mAdapter.readEeprom(8192, 1, data))
        Assert.Equal(USB_Adapter.Status.invalidLength, mAdapter.writeEeprom(0, 33, data))
        Assert.Equal(USB_Adapter.Status.invalidLength, mAdapter.readEeprom(0, 0, data))
        Assert.Equal(USB_Adapter.Status.invalidLength, mAdapter.writeEeprom(8180, 13, data))
        Assert.Equal(USB_Adapter.Status.invalidLength, mAdapter.readEeprom(8191, 2, data))
        Assert.Equal(USB_Adapter.Status.success, mAdapter.readEeprom(8191, 1, data))
    End Sub

    <Fact>
    Public Sub unacknowledgedTargetIsAGeneralFailure()
        Dim value As Byte
        Assert.Equal(USB_Adapter.Status.generalFailure, mAdapter.i2cWrite(&H51, 0, 1, 0))
        Assert.Equal(USB_Adapter.Status.generalFailure, mAdapter.i2cRead(&H51, 0, 1, value))

        Dim stats As USB_Adapter.StatsBlock
        mAdapter.getStatistics(stats)
        Assert.Equal(2, stats.numGeneralFailure)
        Assert.Equal(0, stats.numI2cWrite + stats.numI2cRead)
    End Sub

    <Fact>
    Public Sub unpluggedAdapterOrLostResponseIsADriverErrorAndLaterCallsGoOn()
        Dim lines As Byte
        UsbHid.devices = New StandInDeviceList()
        Assert.Equal(USB_Adapter.Status.driverError, mAdapter.gpioWrite(&H3C))

        UsbHid.devices = New StandInDeviceList(mStandIn)
        Assert.Equal(USB_Adapter.Status.success, mAdapter.gpioWrite(&H3C))
        mStandIn.responding = False
        Dim lost As Task(Of USB_Adapter.Status) = Task.Run(Function() mAdapter.gpioRead(lines))
        Assert.True(lost.Wait(10000))
        Assert.Equal(USB_Adapter.Status.driverError, lost.Result)

        mStandIn.responding = True
        Assert.Equal(USB_Adapter.Status.success, mAdapter.gpioRead(lines))
        Assert.Equal(&H3C, lines)
    End Sub
End Class
