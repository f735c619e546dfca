''' <summary>
''' Usage: Example VENDOR_ID PRODUCT_ID [--stand-in], the IDs in hex. With --stand-in the adapter
''' is the stand-in from stubs/ with one I2C target at &H50; else the real adapter is looked for.
''' </summary>
Module Program
    Private mAdapter As USB_Adapter

    Sub Main(ByVal args() As String)
        Dim vendorID As Int16 = Convert.ToInt16(args(0), 16)
        Dim productID As Integer = Convert.ToInt32(args(1), 16)
        If args.Contains("--stand-in") Then
            UsbHid.devices = New StandInDeviceList(New StandInAdapter(vendorID And &HFFFF, productID, &H50))
        End If

        mAdapter = New USB_Adapter(productID, vendorID)
        show("register", mAdapter.register())

        Dim ver As String = ""
        show("version", mAdapter.version(ver), ver)

        show("i2cWrite &HA5 to &H50 register &H10", mAdapter.i2cWrite(&H50, &H10, 1, &HA5))
        Dim value As Byte
        show("i2cRead &H50 register &H10", mAdapter.i2cRead(&H50, &H10, 1, value), Hex(value))

        Dim data() As Byte = {1, 2, 3, 4}
        show("writeEeprom 4 bytes at 0", mAdapter.writeEeprom(0, 4, data))
        Dim readBack(3) As Byte
        show("readEeprom 4 bytes at 0", mAdapter.readEeprom(0, 4, readBack), String.Join(" ", readBack))
    End Sub

    Private Sub show(ByVal what As String, ByVal code As USB_Adapter.Status, Optional ByVal result As String = "")
        Dim text As String = ""
        mAdapter.codeToString(code, text)
        Console.WriteLine(what & ": " & text & If(code = USB_Adapter.Status.success AndAlso result <> "", " (" & result & ")", ""))
    End Sub
End Module
