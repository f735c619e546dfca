''' <summary>
''' The receive array and completion flag that UsbHid fills and USB_Adapter reads.
''' </summary>
Public Module UsbHidBuffers
    Public rxBuffer(63) As Byte
    Public dataRxDone As Boolean
End Module

''' <summary>
''' The HID transport: finds the adapter by vendor and product ID and exchanges one report with it.
''' </summary>
Public Class UsbHid
    ''' <summary>
    ''' The HID devices this transport looks in; this machine's by default.
    ''' </summary>
    Public Shared devices As DeviceList = DeviceList.Local

    Private mProductID As Integer
    Private mVendorID As Integer
    Private mStream As HidStream

    Public Sub New(ByVal productID As Integer, ByVal vendorID As Int16)
        mProductID = productID
        ' A vendor ID above &H7FFF arrives negative in an Int16.
        mVendorID = vendorID And &HFFFF
    End Sub

    Public Function deviceIsAttached() As Boolean
        Return devices.GetHidDevices(mVendorID, mProductID).Any()
    End Function

    ''' <summary>
    ''' Writes the report ID and length bytes of outputReport, then waits up to 3 seconds for one
    ''' input report, copies it less its report ID into inputReport and sets dataRxDone. Throws when
    ''' the adapter is gone or no report comes in time.
    ''' </summary>
    Public Sub ExchangeInputAndOutputReports(ByVal outputReport() As Byte, ByVal length As Integer, ByVal inputReport() As Byte, ByVal reportID As Byte)
        Try
            If mStream Is Nothing Then
                mStream = devices.GetHidDevices(mVendorID, mProductID).First().Open()
                mStream.ReadTimeout = 3000
            End If

            Dim report(length) As Byte
            report(0) = reportID
            Array.Copy(outputReport, 0, report, 1, length)
            mStream.Write(report)

            Dim response() As Byte = mStream.Read()
            Array.Copy(response, 1, inputReport, 0, Math.Min(response.Length - 1, inputReport.Length))
            dataRxDone = True
        Catch
            ' The next exchange opens the adapter anew, so a response that comes late is not taken
            ' for the next one's.
            mStream?.Dispose()
            mStream = Nothing
            Throw
        End Try
    End Sub
End Class
