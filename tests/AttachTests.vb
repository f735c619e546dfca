' The device list, rxBuffer and dataRxDone are shared, so no two tests may run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class AttachTests
    <Fact>
    Public Sub absentAdapterIsNotFound()
        UsbHid.devices = New NoDevices()
        Dim adapter As New USB_Adapter(&H1234, &H4D8)
        Dim ver As String = "unchanged"

        Assert.Equal(USB_Adapter.Status.deviceNotFound, adapter.register())
        Assert.False(adapter.targetAttached())
        Assert.Equal(USB_Adapter.Status.deviceNotFound, adapter.version(ver))
        Assert.Equal("unchanged", ver)
    End Sub

    Private Class NoDevices
        Inherits DeviceList

        Public Overrides ReadOnly Property AreDriversBeingInstalled As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Function GetAllDevices() As IEnumerable(Of Device)
            Return New Device() {}
        End Function
    End Class
End Class
