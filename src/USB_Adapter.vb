Public Class USB_Adapter
    Public Enum TransportType
        stub
        usbHid
        Ev2300
    End Enum

    Public Enum Status
        success = 0
        generalFailure = 1
        invalidAddress = 2
        invalidLength = 3
        invalidResponse = 4
        driverError = 5
        deviceNotFound = 6
        unsupportedFeature = 7
    End Enum

    Public Enum ResistorValue
        openDrain
        ohm22k
        ohm1k
        ohm668
    End Enum

    Public Enum ControlLine
        CONTROL_1
        CONTROL_2
        CONTROL_3
        CONTROL_4
        CONTROL_5
    End Enum

    Public Enum LogicLevel
        low
        high
    End Enum

    Public Enum BusSpeed
        speed100KHz
        speed400KHz
    End Enum



    ''' <summary>
    ''' Each response code is its request code with bit 0x80 set. For example, setBusSpeed 0x1B is
    ''' answered by 0x9B.
    ''' </summary>
    Private Enum UsbCommand
        '/// <summary>
        '/// Request to read the USB Device Class firmware version
        '/// </summary>
        version = &H0

        '/// <summary>
        '/// Request to send out a single byte and STOP on the bus
        '/// </summary>
        sendByte = &H1

        '/// <summary>
        '/// Request to read a single byte from the bus, followed by STOP.
        '/// </summary>
        receiveByte = &H2

        '/// <summary>
        '/// Request to write a single byte to a device at the indicated address or command
        '/// </summary>
        writeByte = &H3

        '/// <summary>
        '/// Request to write a word to a device at the indicated address or command
        '/// </summary>
        writeWord = &H4

        '/// <summary>
        '/// Request to read a byte from a device at the indicated address or command
        '/// </summary>
        readByte = &H5

        '/// <summary>
        '/// Request to read a word from a device at the indicated address or command
        '/// </summary>
        readWord = &H6

        '/// <summary>
        '/// Request to write and read two words to a device at the indicated address
        '/// </summary>
        processCall = &H7

        '/// <summary>
        '/// Request to write a block of data to the device at a given command
        '/// </summary>
        blockWrite = &H8

        '/// <summary>
        '/// Request to read a block of data from a device at a given command
        '/// </summary>
        blockRead = &H9

        '/// <summary>
        '/// Request to write a block of data and subsequently read a block of data
        '/// </summary>
        blockReadProcessCall = &HA

        '/// <summary>
        '/// Request to send a block of commands, each followed with a STOP on the bus
        '/// </summary>
        groupCommand = &HB

        '/// <summary>
        '/// Request to set the open-drain / active-low output value
        '/// </summary>
        setControl = &HC

        '/// <summary>
        '/// Request to set the RESET line
        '/// </summary>
        setReset = &HD

        '/// <summary>
        '/// Request for setting WP line of SMBExpress
        '/// </summary>
        setWriteProtect = &HE

        '/// <summary>
        '/// Request to poll the PMBus signal lines
        '/// </summary>
        pollPmbusSignalLines = &HF

        '/// <summary>
        '/// Request from the host to the adapter to enable/disable PEC for subsequent
        '/// SMBus commands.
        '/// </summary>
        enablePec = &H11

        '/// <summary>
        '/// Request to write data to an I2C device
        '/// </summary>
        i2cWrite = &H14

        '/// <summary>
        '/// Request to read data from an I2C device
        '/// </summary>
        i2cRead = &H15

        '/// <summary>
        '/// Request to set the state of the GPIO lines
        '/// </summary>
        gpioWrite = &H16

        '/// <summary>
        '/// Request to get the state of the GPIO lines
        '/// </summary>
        gpioRead = &H17

        '/// <summary>
        '/// Request to get the state of the GPIO line P3_4
        '/// </summary>
        gpioRead_P3_4 = &H18

        '/// <summary>
        '/// Write data to eeprom of size EEPROM_PAGE_SIZE
        '/// </summary>
        eepromBlockWrite = &H18

        '/// <summary>
        '/// Read data from eeprom of size EEPROM_PAGE_SIZE
        '/// </summary>
        eepromBlockRead = &H19

        '/// <summary>
        '/// Request to set the state of the GPIO lines
        '/// </summary>
        setPullUps = &H17

        '/// <summary>
        '/// Request to set the bus speed (100 or 400 kHz)
        '/// </summary>
        setBusSpeed = &H1B

        '/// <summary>
        '/// Request to write data to an I2C device
        '/// </summary>
        i2cWriteGeneric = &H1C

        '/// <summary>
        '/// Request to read data from an I2C device
        '/// </summary>
        i2cReadGeneric = &H1D

        '/// <summary>
        '/// Request to run the onboard test program
        '/// </summary>
        runTestProgram = &H7F


        '/// <summary>
        '/// Version response including one byte for major, one byte for minor, and one
        '/// byte for minorest version
        '/// </summary>
        versionResponse = &H80

        '/// <summary>
        '/// Response to a sendByte request.
        '/// </summary>
        sendByteResponse = &H81

        '/// <summary>
        '/// Response to a receiveByte request.
        '/// </summary>
        receiveByteResponse = &H82

        '/// <summary>
        '/// Response to a writeByte request.
        '/// </summary>
        writeByteResponse = &H83

        '/// <summary>
        '/// Response to a writeWord request.
        '/// </summary>
        writeWordResponse = &H84

        '/// <summary>
        '/// Response to a readByte request.
        '/// </summary>
        readByteResponse = &H85

        '/// <summary>
        '/// Response to a readWord request.
        '/// </summary>
        readWordResponse = &H86

        '/// <summary>
        '/// Response to a processCall request.
        '/// </summary>
        processCallResponse = &H87

        '/// <summary>
        '/// Response to a blockWrite request.
        '/// </summary>
        blockWriteResponse = &H88

        '/// <summary>
        '/// Response to a blockRead request.
        '/// </summary>
        blockReadResponse = &H89

        '/// <summary>
        '/// Response to a blockReadProcessCall request
        '/// </summary>
        blockReadProcessCallResponse = &H8A

        '/// <summary>
        '/// Response to a groupCommand request
        '/// </summary>
        groupCommandResponse = &H8B

        '/// <summary>
        '/// Response to a setControl request
        '/// </summary>
        setControlResponse = &H8C

        '/// <summary>
        '/// Response to a setReset request
        '/// </summary>
        setResetResponse = &H8D

        '/// <summary>
        '/// Response to a setWriteProtect request
        '/// </summary>
        setWriteProtectResponse = &H8E

        '/// <summary>
        '/// Response to a pollPmbusSignalLines request
        '/// </summary>
        pollPmbusSignalLinesResponse = &H8F

        '/// <summary>
        '/// Response code that indicates a line has changed state
        '/// </summary>
        alertLineAction = &H90

        '/// <summary>
        '/// Response to a enablePec request
        '/// </summary>
        enablePecResponse = &H91

        '/// <summary>
        '/// Response to an i2cWrite request
        '/// </summary>
        i2cWriteResponse = &H94

        '/// <summary>
        '/// Response to an i2cRead request
        '/// </summary>
        i2cReadResponse = &H95

        '/// <summary>
        '/// Response to a gpioWrite request
        '/// </summary>
        gpioWriteResponse = &H96

        '/// <summary>
        '/// Response to a gpioRead request
        '/// </summary>
        gpioReadResponse = &H97

        '/// <summary>
        '/// Response to a gpioRead_P3_4 request
        '/// </summary>
        gpioRead_P3_4_Response = &H98

        '/// <summary>
        '/// Response to a blockEepromWrite request
        '/// </summary>
        eepromBlockWriteResponse = &H98

        '/// <summary>
        '/// Response to a blockEepromRead request
        '/// </summary>
        eepromBlockReadResponse = &H99

        '/// <summary>
        '/// Response to a setPullUps request
        '/// </summary>
        setPullUpsResponse = &H9A

        '/// <summary>
        '/// Response to a setBusSpeed request
        '/// </summary>
        setBusSpeedResponse = &H9B

        '/// <summary>
        '/// Response to an i2cWriteGeneric request
        '/// </summary>
        i2cWriteGenericResponse = &H9C

        '/// <summary>
        '/// Response to an i2cReadGeneric request
        '/// </summary>
        i2cReadGenericResponse = &H9D

        '/// <summary>
        '/// Response to a runTestProgram request
        '/// </summary>
        runTestProgramResponse = &HFF
    End Enum

    Private mUsbHid As UsbHid
    Private mPecEnabled As Boolean
    Private mDeviceAttached As Boolean
    Private mUsbHidInUse As Boolean
    Private mReceiveWaitSpins As Integer
    Private mDebugCapture As Boolean
    Private mDebugFile As System.IO.StreamWriter
    Private mBusSpeed As BusSpeed
    Private mStats As StatsBlock


    ''' <summary>
    ''' This returns the receive array itself, so its contents change with every later exchange.
    ''' Copy it if the values must be kept.
    ''' </summary>
    Public ReadOnly Property ResponseBuffer() As Byte()
        Get
            Return rxBuffer
        End Get
    End Property


    ''' <summary>
    ''' The attached state is sampled once here. The command methods test this cached flag rather
    ''' than the live device. register() refreshes it, and targetAttached() queries the device
    ''' directly each time.
    ''' </summary>
    Public Sub New(ByVal MyProductID As Integer, ByVal MyVendorID As Int16)
        mUsbHid = New UsbHid(MyProductID, MyVendorID)
        mDeviceAttached = mUsbHid.deviceIsAttached()
        mUsbHidInUse = False
        mReceiveWaitSpins = 0
        mDebugCapture = False
        mBusSpeed = BusSpeed.speed100KHz
        clearStatistics()
    End Sub

    ''' <summary>
    ''' This re-reads the device's presence and updates the cached flag that all command methods
    ''' check.
    ''' </summary>
    Public Function register() As Status
        If mUsbHid.deviceIsAttached() Then
            mDeviceAttached = True
            Return Status.success
        Else
            mDeviceAttached = False
            Return Status.deviceNotFound
        End If
    End Function

    Public Function unregister() As Status
        ' No release step exists, so this always returns unsupportedFeature.
        Return Status.unsupportedFeature
    End Function

    Public Function i2cWrite(ByVal devAddr As Byte, ByVal command As Byte, ByVal dataLen As Integer, ByVal ParamArray data() As Byte) As Status
        debug("Entering i2cWrite()")

        If mDeviceAttached = False Then
            debug("i2cWrite: adapter not attached")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.deviceNotFound
        End If

        If (devAddr < 1) Or (devAddr > 127) Then
            debug("i2cWrite: invalid devAddr: " & devAddr)
            mStats.numInvalidAddress = mStats.numInvalidAddress + 1
            Return Status.invalidAddress
        End If

        ' The length is limited to 1..60 bytes per transfer, the room after the 4 header bytes, and
        ' to the bytes given.
        If (dataLen < 1) Or (dataLen > 60) Or (dataLen > data.Length) Then
            debug("i2cWrite: invalid length: " & dataLen)
            mStats.numInvalidLength = mStats.numInvalidLength + 1
            Return Status.invalidLength
        End If

        ' Wait for Hid to not be busy
        SyncLock mUsbHid
            While (mUsbHidInUse = True)
                ' Sleep(0) gives up the rest of the time slice to other ready threads. The loop has
                ' no timeout.
                System.Threading.Thread.Sleep(0)
            End While

            ' Every return path after this point sets mUsbHidInUse back to False. A path that
            ' returned with it still True would leave every later call spinning in the wait loop
            ' forever. The lock lets only one thread at a time see the flag clear and set it. The
            ' same rules hold in each command method below.
            mUsbHidInUse = True
        End SyncLock

        ' Dim outBuf(64) creates 65 elements, 0 through 64. Only the first 64 are sent, so index
        ' 64 is never transmitted. Unused bytes stay 0.
        Dim outBuf(64) As Byte
        outBuf(0) = UsbCommand.i2cWrite
        ' The 7-bit device address is shifted left one bit to form the bus address with the write
        ' bit clear. For example, 0x50 becomes 0xA0. The 1..127 range check keeps the result
        ' within a byte.
        outBuf(1) = CByte(devAddr * 2)
        outBuf(2) = command
        outBuf(3) = dataLen
        For i = 0 To dataLen - 1
            outBuf(i + 4) = data(i)
        Next

        ' send to the adapter & receive a response
        If sendAndReceive(outBuf) = False Then
            mUsbHidInUse = False
            debug("i2cWrite: driver error")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        ' Check response from the adapter
        If (rxBuffer(0) <> UsbCommand.i2cWriteResponse) Then
            mUsbHidInUse = False
            debug("i2cWrite: invalid opcode in response from adapter")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        ' A status byte of 0 means the target completed the transfer. Any other value is reported
        ' as generalFailure. A wrong opcode in byte 0, by contrast, counts as driverError.
        If (rxBuffer(1) = 0) Then
            ' Command succeeded
            mUsbHidInUse = False
            mStats.numI2cWrite = mStats.numI2cWrite + 1
            Return Status.success
        Else
            mUsbHidInUse = False
            debug("i2cWrite: error from target device")
            mStats.numGeneralFailure = mStats.numGeneralFailure + 1
            Return Status.generalFailure
        End If

    End Function


    Public Function i2cRead(ByVal devAddr As Byte, ByVal command As Byte, ByVal dataLen As Integer, ByRef data As Byte) As Status
        debug("Entering i2cRead()")

        If mDeviceAttached = False Then
            debug("i2cRead: adapter not attached")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.deviceNotFound
        End If

        If (devAddr < 1) Or (devAddr > 127) Then
            debug("i2cRead: invalid devAddr: " & devAddr)
            mStats.numInvalidAddress = mStats.numInvalidAddress + 1
            Return Status.invalidAddress
        End If

        If (dataLen < 1) Or (dataLen > 61) Then
            debug("i2cRead: invalid length: " & dataLen)
            mStats.numInvalidLength = mStats.numInvalidLength + 1
            Return Status.invalidLength
        End If

        ' Wait for Hid to not be busy
        SyncLock mUsbHid
            While (mUsbHidInUse = True)
                System.Threading.Thread.Sleep(0)
            End While

            mUsbHidInUse = True
        End SyncLock

        Dim outBuf(64) As Byte
        outBuf(0) = UsbCommand.i2cRead
        outBuf(1) = CByte(devAddr * 2)
        outBuf(2) = command
        ' This is the same shifted address with bit 0 set to mark the read phase. For example,
        ' 0x50 becomes 0xA1. At the top of the range, 127 * 2 + 1 = 255, which still fits CByte.
        outBuf(3) = CByte(devAddr * 2 + 1)
        outBuf(4) = dataLen

        ' send to the adapter & receive a response
        If sendAndReceive(outBuf) = False Then
            mUsbHidInUse = False
            debug("i2cRead: driver error")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        ' Check response from the adapter
        If (rxBuffer(0) <> UsbCommand.i2cReadResponse) Then
            mUsbHidInUse = False
            debug("i2cRead: invalid opcode in response from adapter")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        ' Check for success
        If rxBuffer(1) <> 0 Then
            mUsbHidInUse = False
            debug("i2cRead: error received from target device")
            mStats.numGeneralFailure = mStats.numGeneralFailure + 1
            Return Status.generalFailure
        Else
            ' Only the first data byte is returned here, even when dataLen is greater than 1.
            ' i2cRead_auto copies the whole block.
            data = rxBuffer(2)
            mUsbHidInUse = False
            mStats.numI2cRead = mStats.numI2cRead + 1
            Return Status.success
        End If

    End Function

    ''' <summary>
    ''' This does the same transfer as i2cRead but returns all dataLen bytes in data().
    ''' </summary>
    Public Function i2cRead_auto(ByVal devAddr As Byte, ByVal command As Byte, ByVal dataLen As Integer, ByRef data() As Byte) As Status
        debug("Entering i2cRead()")

        If mDeviceAttached = False Then
            debug("i2cRead: adapter not attached")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.deviceNotFound
        End If

        If (devAddr < 1) Or (devAddr > 127) Then
            debug("i2cRead: invalid devAddr: " & devAddr)
            mStats.numInvalidAddress = mStats.numInvalidAddress + 1
            Return Status.invalidAddress
        End If

        If (dataLen < 1) Or (dataLen > 61) Then
            debug("i2cRead: invalid length: " & dataLen)
            mStats.numInvalidLength = mStats.numInvalidLength + 1
            Return Status.invalidLength
        End If

        ' Wait for Hid to not be busy
        SyncLock mUsbHid
            While (mUsbHidInUse = True)
                System.Threading.Thread.Sleep(0)
            End While

            mUsbHidInUse = True
        End SyncLock

        Dim outBuf(64) As Byte
        outBuf(0) = UsbCommand.i2cRead
        outBuf(1) = CByte(devAddr * 2)
        outBuf(2) = command
        outBuf(3) = CByte(devAddr * 2 + 1)
        outBuf(4) = dataLen

        ' send to the adapter & receive a response
        If sendAndReceive(outBuf) = False Then
            mUsbHidInUse = False
            debug("i2cRead: driver error")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        ' Check response from the adapter
        If (rxBuffer(0) <> UsbCommand.i2cReadResponse) Then
            mUsbHidInUse = False
            debug("i2cRead: invalid opcode in response from adapter")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        ' Check for success
        If rxBuffer(1) <> 0 Then
            mUsbHidInUse = False
            debug("i2cRead: error received from target device")
            mStats.numGeneralFailure = mStats.numGeneralFailure + 1
            Return Status.generalFailure
        Else
            ' The response carries the opcode in byte 0, the status in byte 1 and the data from
            ' byte 2. For dataLen = 61 this reads rxBuffer(2) to rxBuffer(62). The caller's array
            ' is not resized, so it must already hold at least dataLen elements or this loop
            ' throws.
            For i = 0 To dataLen - 1
                data(i) = rxBuffer(i + 2)
            Next
            mUsbHidInUse = False
            mStats.numI2cRead = mStats.numI2cRead + 1
            Return Status.success
        End If

    End Function


    Public Function gpioWrite(ByRef writeData As Byte) As Status
        debug("Entering gpioReadWrite()")

        ' Make sure the adapter has been opened
        If (mDeviceAttached = False) Then
            debug("gpioReadWrite: adapter not attached")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.deviceNotFound
        End If

        ' Wait for Hid to not be busy
        SyncLock mUsbHid
            While (mUsbHidInUse = True)
                System.Threading.Thread.Sleep(0)
            End While

            mUsbHidInUse = True
        End SyncLock

        ' Build the output packet
        Dim outBuf(64) As Byte
        outBuf(0) = UsbCommand.gpioWrite
        outBuf(1) = writeData

        ' send to the adapter & receive a response
        If sendAndReceive(outBuf) = False Then
            mUsbHidInUse = False
            debug("gpioReadWrite: driver error")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        ' Check response from the adapter
        If (rxBuffer(0) <> UsbCommand.gpioWriteResponse) Then
            mUsbHidInUse = False
            debug("gpioReadWrite: invalid opcode in response from adapter")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        ' Check for success
        If rxBuffer(1) <> 0 Then
            mUsbHidInUse = False
            debug("gpioReadWrite: error received from target device")
            mStats.numGeneralFailure = mStats.numGeneralFailure + 1
            Return Status.generalFailure
        End If

        mUsbHidInUse = False
        mStats.numGpioReadWrite = mStats.numGpioReadWrite + 1
        Return Status.success

    End Function


    Public Function gpioRead(ByRef readData As Byte) As Status
        debug("Entering gpioReadWrite()")

        ' Make sure the adapter has been opened
        If (mDeviceAttached = False) Then
            debug("gpioReadWrite: adapter not attached")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.deviceNotFound
        End If

        ' Wait for Hid to not be busy
        SyncLock mUsbHid
            While (mUsbHidInUse = True)
                System.Threading.Thread.Sleep(0)
            End While

            mUsbHidInUse = True
        End SyncLock

        ' Build the output packet
        Dim outBuf(64) As Byte
        outBuf(0) = UsbCommand.gpioRead

        ' send to the adapter & receive a response
        If sendAndReceive(outBuf) = False Then
            mUsbHidInUse = False
            debug("gpioReadWrite: driver error")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        ' Check response from the adapter
        If (rxBuffer(0) <> UsbCommand.gpioReadResponse) Then
            mUsbHidInUse = False
            debug("gpioReadWrite: invalid opcode in response from adapter")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        ' Check for success
        If rxBuffer(1) <> 0 Then
            mUsbHidInUse = False
            debug("gpioReadWrite: error received from target device")
            mStats.numGeneralFailure = mStats.numGeneralFailure + 1
            Return Status.generalFailure
        End If

        ' Save off the read value
        readData = rxBuffer(2)
        mUsbHidInUse = False
        mStats.numGpioReadWrite = mStats.numGpioReadWrite + 1
        Return Status.success

    End Function

    Public Function gpioRead_P3_4(ByRef readData As Byte) As Status
        debug("Entering gpioReadWrite()")

        ' Make sure the adapter has been opened
        If (mDeviceAttached = False) Then
            debug("gpioReadWrite: adapter not attached")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.deviceNotFound
        End If

        ' Wait for Hid to not be busy
        SyncLock mUsbHid
            While (mUsbHidInUse = True)
                System.Threading.Thread.Sleep(0)
            End While

            mUsbHidInUse = True
        End SyncLock

        ' Build the output packet
        Dim outBuf(64) As Byte
        outBuf(0) = UsbCommand.gpioRead_P3_4

        ' send to the adapter & receive a response
        If sendAndReceive(outBuf) = False Then
            mUsbHidInUse = False
            debug("gpioReadWrite: driver error")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        ' Check response from the adapter
        If (rxBuffer(0) <> UsbCommand.gpioRead_P3_4_Response) Then
            mUsbHidInUse = False
            debug("gpioReadWrite: invalid opcode in response from adapter")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        ' Check for success
        If rxBuffer(1) <> 0 Then
            mUsbHidInUse = False
            debug("gpioReadWrite: error received from target device")
            mStats.numGeneralFailure = mStats.numGeneralFailure + 1
            Return Status.generalFailure
        End If

        ' Save off the read value
        readData = rxBuffer(2)
        mUsbHidInUse = False
        mStats.numGpioReadWrite = mStats.numGpioReadWrite + 1
        Return Status.success

    End Function

    Public Function setBusSpeed(ByVal speed As BusSpeed) As Status
        debug("Entering setBusSpeed()")

        ' Make sure the driver has been opened
        If (mDeviceAttached = False) Then
            debug("setBusSpeed: adapter not attached")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.deviceNotFound
        End If

        ' Wait for Hid to not be busy
        SyncLock mUsbHid
            While (mUsbHidInUse = True)
                System.Threading.Thread.Sleep(0)
            End While

            mUsbHidInUse = True
        End SyncLock

        ' Build the output packet
        Dim outBuf(64) As Byte
        outBuf(0) = UsbCommand.setBusSpeed

        ' The adapter takes 0 for 100 kHz and 1 for any other speed. On the way back, only the
        ' response opcode is checked; the status byte is not.
        If (speed = BusSpeed.speed100KHz) Then
            outBuf(1) = 0
        Else
            outBuf(1) = 1
        End If

        ' send to the adapter & receive a response
        If sendAndReceive(outBuf) = False Then
            mUsbHidInUse = False
            debug("setBusSpeed: driver error")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        ' Check response from the adapter
        If (rxBuffer(0) <> UsbCommand.setBusSpeedResponse) Then
            mUsbHidInUse = False
            debug("setBusSpeed: invalid opcode in response from driver")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        mUsbHidInUse = False
        Return Status.success
    End Function


    Public Function debugCapture(ByVal enabled As Boolean, ByVal filename As String) As Boolean
        If enabled = True Then
            ' Enabling capture while it is already on returns True and keeps the current file. The
            ' new filename is ignored.
            If mDebugCapture = True Then
                Return True
            End If

            mDebugCapture = True

            Try
                ' This StreamWriter constructor creates the file or overwrites an existing one, so
                ' each new capture starts with an empty log.
                mDebugFile = New System.IO.StreamWriter(filename)
                mDebugFile.WriteLine("IO Debug:")
                Return True
            Catch ex As Exception
                ' Failed to open file.
                If mDebugFile IsNot Nothing Then
                    mDebugFile.Close()
                End If
                ' If the file cannot be opened, capture stays off and debug() writes nothing.
                mDebugCapture = False
                Return False
            End Try

        Else
            If mDebugCapture = False Then
                Return True
            End If

            mDebugFile.Close()
            mDebugCapture = False
            Return True
        End If

    End Function

    Public Function getReset(ByRef level As LogicLevel) As Status
        debug("Entering getReset()")

        ' Make sure the adapter has been opened
        If (mDeviceAttached = False) Then
            debug("getReset: adapter not attached")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.deviceNotFound
        End If

        ' Wait for Hid to not be busy
        SyncLock mUsbHid
            While (mUsbHidInUse = True)
                System.Threading.Thread.Sleep(0)
            End While

            mUsbHidInUse = True
        End SyncLock

        ' Build the output packet
        Dim outBuf(64) As Byte
        ' The reset level is obtained through the signal-line poll command, not through a
        ' dedicated reset query.
        outBuf(0) = UsbCommand.pollPmbusSignalLines

        ' send to the adapter & receive a response
        If sendAndReceive(outBuf) = False Then
            mUsbHidInUse = False
            debug("getReset: driver error")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        ' Update parameters
        If (rxBuffer(0) = UsbCommand.pollPmbusSignalLinesResponse) Then
            ' Bit 0x40 of byte 3 is read as inverted: when the bit is set the reset line is
            ' reported low, and when it is clear it is reported high. This path does not check the
            ' status byte in rxBuffer(1).
            If (rxBuffer(3) And &H40) Then
                level = LogicLevel.low
            Else
                level = LogicLevel.high
            End If
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            debug("getReset: invalid opcode in response from adapter")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If
    End Function

    Public Function setReset(ByVal level As LogicLevel) As Status
        debug("Entering setReset()")

        ' Make sure the driver has been opened
        If (mDeviceAttached = False) Then
            debug("setReset: adapter not attached")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.deviceNotFound
        End If


        ' Wait for Hid to not be busy
        SyncLock mUsbHid
            While (mUsbHidInUse = True)
                System.Threading.Thread.Sleep(0)
            End While

            mUsbHidInUse = True
        End SyncLock

        ' Build the output packet
        Dim outBuf(64) As Byte
        outBuf(0) = UsbCommand.setReset
        ' The adapter takes 1 for high and 0 for low.
        If (level = LogicLevel.high) Then
            outBuf(1) = 1
        Else
            outBuf(1) = 0
        End If

        ' send to the adapter & receive a response
        If sendAndReceive(outBuf) = False Then
            mUsbHidInUse = False
            debug("setReset: driver error")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        ' Check response from the adapter
        If (rxBuffer(0) <> UsbCommand.setResetResponse) Then
            mUsbHidInUse = False
            debug("setReset: invalid opcode in response from adapter")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        If (rxBuffer(1) = 0) Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            debug("setReset: error received from target device")
            mStats.numGeneralFailure = mStats.numGeneralFailure + 1
            Return Status.generalFailure
        End If
    End Function

    Public Sub codeToString(ByVal code As Status, ByRef str As String)
        Select Case (code)
            Case USB_Adapter.Status.success
                str = "Success"
            Case USB_Adapter.Status.generalFailure
                str = "General Failure"
            Case USB_Adapter.Status.invalidAddress
                str = "Invalid Address"
            Case USB_Adapter.Status.invalidLength
                str = "Invalid Data Length"
            Case USB_Adapter.Status.invalidResponse
                str = "Invalid Response from target"
            Case USB_Adapter.Status.driverError
                str = "Driver error"
            Case USB_Adapter.Status.deviceNotFound
                str = "Device Not Found"
            Case USB_Adapter.Status.unsupportedFeature
                str = "Unsupported Feature"
            ' This catches integer values cast to Status that have no named member.
            Case Else
                str = "Unknown Code"
        End Select
    End Sub

    ''' <summary>
    ''' This always reports usbHid, whatever the device answers.
    ''' </summary>
    Public Function type() As TransportType
        Return USB_Adapter.TransportType.usbHid
    End Function

    Public Function typeString() As String
        Return "USB HID"
    End Function

    ''' <summary>
    ''' This queries the device each time. It neither reads nor changes the cached flag used by the
    ''' command methods.
    ''' </summary>
    Public Function targetAttached() As Boolean
        Return mUsbHid.deviceIsAttached()
    End Function

    Public Function runTestProgram() As Status
        debug("Entering runTestProgram()")

        ' Make sure the driver has been opened
        If (mDeviceAttached = False) Then
            debug("runTestProgram: adapter not attached")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.deviceNotFound
        End If

        ' Wait for Hid to not be busy
        SyncLock mUsbHid
            While (mUsbHidInUse = True)
                System.Threading.Thread.Sleep(0)
            End While

            mUsbHidInUse = True
        End SyncLock

        ' Build the output packet
        Dim outBuf(64) As Byte
        outBuf(0) = UsbCommand.runTestProgram

        ' send to the adapter & receive a response
        If sendAndReceive(outBuf) = False Then
            mUsbHidInUse = False
            debug("runTestProgram: driver error")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        ' Check response from the adapter
        If (rxBuffer(0) <> UsbCommand.runTestProgramResponse) Then
            mUsbHidInUse = False
            debug("runTestProgram: invalid opcode in response from adapter")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        ' A nonzero byte 1 means the adapter's self-test reported an error.
        If (rxBuffer(1) = 0) Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            debug("runTestProgram: received error from adapter")
            mStats.numGeneralFailure = mStats.numGeneralFailure + 1
            Return Status.generalFailure
        End If
    End Function

    ''' <summary>
    ''' ver is assigned only on success. On any failure it keeps the caller's value.
    ''' </summary>
    Public Function version(ByRef ver As String) As Status
        debug("Entering version()")

        ' Make sure the driver has been opened
        If (mDeviceAttached = False) Then
            debug("version: adapter not attached")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.deviceNotFound
        End If

        ' Wait for driver to be idle
        SyncLock mUsbHid
            While (mUsbHidInUse = True)
                System.Threading.Thread.Sleep(0)
            End While

            mUsbHidInUse = True
        End SyncLock

        ' Build the output packet
        Dim outBuf(64) As Byte
        outBuf(0) = UsbCommand.version

        ' send to the adapter & receive a response
        If sendAndReceive(outBuf) = False Then
            mUsbHidInUse = False
            debug("version: driver error")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        ' Check response from the adapter
        If (rxBuffer(0) <> UsbCommand.versionResponse) Then
            mUsbHidInUse = False
            debug("version: invalid opcode in response from adapter")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        ' Update parameters
        ver = rxBuffer(1) & "." & rxBuffer(2) & "." & rxBuffer(3)
        mUsbHidInUse = False
        Return Status.success

    End Function


    Public Structure StatsBlock
        Public numReceiveByte As Int32
        Public numReadByte As Int32
        Public numReadWord As Int32
        Public numReadBlock As Int32
        Public numSendByte As Int32
        Public numWriteByte As Int32
        Public numWriteWord As Int32
        Public numWriteBlock As Int32
        Public numProcessCall As Int32
        Public numBlockWriteBlockReadProcessCall As Int32
        Public numGroupCommand As Int32
        Public numI2cWrite As Int32
        Public numI2cRead As Int32
        Public numGpioReadWrite As Int32
        Public numSendEZScale As Int32
        Public numGeneralFailure As Int32
        Public numInvalidAddress As Int32
        Public numInvalidLength As Int32
        Public numDriverError As Int32
    End Structure

    ''' <summary>
    ''' The constructor calls this, so all counters start at 0. Each counter is an Int32.
    ''' </summary>
    Public Sub clearStatistics()
        mStats.numReceiveByte = 0
        mStats.numReadByte = 0
        mStats.numReadWord = 0
        mStats.numReadBlock = 0
        mStats.numSendByte = 0
        mStats.numWriteByte = 0
        mStats.numWriteWord = 0
        mStats.numWriteBlock = 0
        mStats.numProcessCall = 0
        mStats.numBlockWriteBlockReadProcessCall = 0
        mStats.numGroupCommand = 0
        mStats.numI2cWrite = 0
        mStats.numI2cRead = 0
        mStats.numGpioReadWrite = 0
        mStats.numSendEZScale = 0
        mStats.numGeneralFailure = 0
        mStats.numInvalidAddress = 0
        mStats.numInvalidLength = 0
        mStats.numDriverError = 0
    End Sub

    ''' <summary>
    ''' StatsBlock is a structure, so s receives a snapshot. Counters incremented later do not show
    ''' up in it.
    ''' </summary>
    Public Sub getStatistics(ByRef s As StatsBlock)
        s = mStats
    End Sub

    Public Function writeEeprom(ByVal address As Integer, ByVal numBytes As Integer, ByVal data() As Byte) As Status
        debug("Entering writeEeprom()")

        ' Make sure the adapter has been opened
        If (mDeviceAttached = False) Then
            debug("writeEeprom: adapter not attached")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.deviceNotFound
        End If

        ' Verify the parameters
        If (address < 0) Or (address >= 8192) Then
            debug("writeEeprom: invalid address: " & address)
            mStats.numInvalidAddress = mStats.numInvalidAddress + 1
            Return Status.invalidAddress
        End If

        If (numBytes < 1) Or (numBytes > 32) Then
            debug("writeEeprom: invalid numBytes " & numBytes)
            mStats.numInvalidLength = mStats.numInvalidLength + 1
            Return Status.invalidLength
        End If

        ' This rejects blocks that would run past the last address. For example, address 8180
        ' allows at most 12 bytes, since 8192 - 8180 = 12.
        If (numBytes > (8192 - address)) Then
            debug("writeEeprom: invalid length")
            mStats.numInvalidLength = mStats.numInvalidLength + 1
            Return Status.invalidLength
        End If

        ' Wait for Hid to not be busy
        SyncLock mUsbHid
            While (mUsbHidInUse = True)
                System.Threading.Thread.Sleep(0)
            End While

            mUsbHidInUse = True
        End SyncLock

        ' Build the output packet
        Dim outBuf(64) As Byte
        outBuf(0) = UsbCommand.eepromBlockWrite
        ' The address is sent high byte first. For example, 0x1234 goes out as 0x12 in byte 1 and
        ' 0x34 in byte 2.
        outBuf(1) = CByte((address >> 8) And &HFF)
        outBuf(2) = CByte(address And &HFF)
        outBuf(3) = numBytes

        ' The payload starts at outBuf(4). With the 32-byte limit the last byte used is
        ' outBuf(35), well inside the report. data() must hold at least numBytes elements.
        For i = 0 To numBytes - 1
            outBuf(i + 4) = data(i)
        Next

        ' send to the adapter & receive a response
        If sendAndReceive(outBuf) = False Then
            mUsbHidInUse = False
            debug("writeEeprom: driver error")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        ' Check response from the adapter
        If (rxBuffer(0) <> UsbCommand.eepromBlockWriteResponse) Then
            mUsbHidInUse = False
            debug("writeEeprom: invalid opcode in response from adapter")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        ' Check for success
        If rxBuffer(1) <> 0 Then
            mUsbHidInUse = False
            debug("writeEeprom: error received from target device")
            mStats.numGeneralFailure = mStats.numGeneralFailure + 1
            Return Status.generalFailure
        End If

        mUsbHidInUse = False
        Return Status.success

    End Function

    ''' <summary>
    ''' data() must already hold at least numBytes elements, because the array is filled in place
    ''' and not resized.
    ''' </summary>
    Public Function readEeprom(ByVal address As Integer, ByVal numBytes As Integer, ByRef data() As Byte) As Status
        debug("Entering readEeprom()")

        ' Make sure the adapter has been opened
        If (mDeviceAttached = False) Then
            debug("readEeprom: adapter not attached")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.deviceNotFound
        End If

        ' Verify the parameters
        If (address < 0) Or (address >= 8192) Then
            debug("readEeprom: invalid address: " & address)
            mStats.numInvalidAddress = mStats.numInvalidAddress + 1
            Return Status.invalidAddress
        End If

        If (numBytes < 1) Or (numBytes > 32) Then
            debug("readEeprom: invalid numBytes: " & numBytes)
            mStats.numInvalidLength = mStats.numInvalidLength + 1
            Return Status.invalidLength
        End If

        If (numBytes > (8192 - address)) Then
            debug("readEeprom: invalid numBytes")
            mStats.numInvalidLength = mStats.numInvalidLength + 1
            Return Status.invalidLength
        End If

        ' Wait for Hid to not be busy
        SyncLock mUsbHid
            While (mUsbHidInUse = True)
                System.Threading.Thread.Sleep(0)
            End While

            mUsbHidInUse = True
        End SyncLock

        ' Build the output packet
        Dim outBuf(64) As Byte
        outBuf(0) = UsbCommand.eepromBlockRead
        outBuf(1) = CByte((address >> 8) And &HFF)
        outBuf(2) = CByte(address And &HFF)
        outBuf(3) = numBytes

        ' send to the adapter & receive a response
        If sendAndReceive(outBuf) = False Then
            mUsbHidInUse = False
            debug("readEeprom: driver error")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        ' Check response from the adapter
        If (rxBuffer(0) <> UsbCommand.eepromBlockReadResponse) Then
            mUsbHidInUse = False
            debug("readEeprom: invalid opcode in response from adapter")
            mStats.numDriverError = mStats.numDriverError + 1
            Return Status.driverError
        End If

        ' The bytes are copied into data() before the status byte is checked. On a generalFailure
        ' return, data() has already been overwritten with whatever the response held.
        For i = 0 To numBytes - 1
            data(i) = rxBuffer(i + 2)
        Next

        If (rxBuffer(1) <> 0) Then
            mUsbHidInUse = False
            debug("readEeprom: error received from target device")
            mStats.numGeneralFailure = mStats.numGeneralFailure + 1
            Return Status.generalFailure
        End If

        mUsbHidInUse = False
        Return Status.success

    End Function


    ''' <summary>
    ''' Sends one 64-byte report and blocks until dataRxDone becomes True. Returns False when the
    ''' exchange fails: the adapter is gone or its response doesn't come within the transport's
    ''' timeout. inBuf must hold at least 64 elements, because indexes 0 to 63 are read for the log
    ''' and 64 bytes are handed to the exchange.
    ''' </summary>
    Public Function sendAndReceive(ByVal inBuf() As Byte) As Boolean
        mReceiveWaitSpins = 0

        Dim i As Int32

        ' --- Output the sent data for debug ---
        Dim rawData As String = ""
        rawData = rawData & System.Environment.NewLine
        rawData = rawData & "inBuf[0-63]:" & System.Environment.NewLine
        Dim tempStr As String = ""

        For i = 0 To 63
            ' This pads each byte to two hex digits so the dump lines up in columns. For example,
            ' 10 becomes "0A" and 200 becomes "C8".
            If inBuf(i) <= 15 Then
                tempStr = tempStr & "0"
            End If
            tempStr = tempStr & Hex(inBuf(i))
            tempStr = tempStr & " "
        Next i
        rawData = rawData & tempStr

        rawData = rawData & System.Environment.NewLine

        ' --- End debug output ---

        ' Set up receive buffer
        For i = 0 To 63
            ' The receive buffer is zeroed first so that bytes left over from the previous
            ' response can't be read as part of this one. A short reply therefore reads back as
            ' zeros.
            rxBuffer(i) = 0
        Next i


        ' The flag is cleared before the exchange starts so the wait loop below only ends on a
        ' completion from this exchange.
        dataRxDone = False
        Try
            mUsbHid.ExchangeInputAndOutputReports(inBuf, 64, rxBuffer, 0)
        Catch ex As Exception
            Return False
        End Try

        While (dataRxDone = False)
            mReceiveWaitSpins = mReceiveWaitSpins + 1
            System.Threading.Thread.Sleep(0)
        End While
        ' The flag is cleared again so the next exchange starts from False.
        dataRxDone = False

        ' --- Output the received data for debug ---
        rawData = rawData & System.Environment.NewLine
        rawData = rawData & "rxBuffer[0-63]:" & System.Environment.NewLine
        tempStr = ""

        For i = 0 To 63
            If rxBuffer(i) <= 15 Then
                tempStr = tempStr & "0"
            End If
            tempStr = tempStr & Hex(rxBuffer(i))
            tempStr = tempStr & " "
        Next i
        rawData = rawData & tempStr

        rawData = rawData & System.Environment.NewLine

        ' The dump of both buffers is built on every exchange, but debug() writes it only while
        ' capture is enabled.
        debug(rawData)

        ' --- End debug output ---

        Return True
    End Function

    ''' <summary>
    ''' This writes only while capture is on, so calls made before debugCapture(True) are dropped,
    ''' not queued.
    ''' </summary>
    Private Sub debug(ByVal str As String)
        If (mDebugCapture = True) Then
            mDebugFile.WriteLine(str)
        End If
    End Sub
End Class
