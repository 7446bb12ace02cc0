''' <summary>
''' The unit's HID protocol: builds the commands sent to the unit and parses its answers.
''' 
''' Command (the output report after its report ID 0, at most 64 bytes):
'''   byte 0      command code (CMD_*)
'''   byte 1      number of parameter bytes that follow
'''   byte 2...   parameters:
'''     GET_FX3_REGISTER   register
'''     SET_FX3_REGISTER   register, value
'''     GET_I2C_REGISTER   I2C address, register
'''     SET_I2C_REGISTER   I2C address, register, value
'''     READ_SPI           address (4 bytes, most significant first), length (1 to 59)
'''     WRITE_SPI          address (4 bytes, most significant first), data (1 to 56 bytes)
'''     ERASE_SPI_SECTOR   sector (64 KiB sectors)
'''     READ_FPGA          control, register, count (1 to 59)
'''     WRITE_FPGA         control, register, data (1 to 60 bytes)
''' Answer (the input report after its report ID):
'''   byte 0      the command code it answers
'''   byte 1      status: an ErrorCode from HID_ACK to FPGA_NOT_READY
'''   byte 2      number of data bytes that follow (0 unless the status is HID_ACK)
'''   byte 3...   data: the register values or flash bytes asked for
''' </summary>
Public Class HIDCommand

    Public Const CMD_GET_FX3_REGISTER As Byte = &H1
    Public Const CMD_SET_FX3_REGISTER As Byte = &H2
    Public Const CMD_GET_I2C_REGISTER As Byte = &H3
    Public Const CMD_SET_I2C_REGISTER As Byte = &H4
    Public Const CMD_READ_SPI As Byte = &H5
    Public Const CMD_WRITE_SPI As Byte = &H6
    Public Const CMD_ERASE_SPI_SECTOR As Byte = &H7
    Public Const CMD_READ_FPGA As Byte = &H8
    Public Const CMD_WRITE_FPGA As Byte = &H9

    Public Const MAX_COMMAND_LENGTH As Integer = 64
    Public Const MAX_SPI_READ As Integer = 59
    Public Const MAX_SPI_WRITE As Integer = 56
    Public Const SPI_SECTOR_SIZE As Integer = 65536
    ' The video processor's location starts with a header (image length and checksum); Size
    ' counts the image that follows it.
    Public Const FPGA_HEADER_SIZE As Integer = 256

    Public Enum ErrorCode As Byte
        HID_ACK = 0
        HID_BUSY = 1
        HID_BAD_COMMAND = 2
        HID_BAD_ADDRESS = 3
        HID_BAD_PRIM_LEN = 4
        HID_TOO_BAD = 5
        REQST_BAD_DATA_LEN = 6
        SPI_COM_FAILED = 7
        TARGET_I2C_ACK = 8
        TARGET_I2C_COM_FAILED = 9
        TARGET_I2C_NOT_SUPPORTED = 10
        TARGET_REG_ACCESS_NOT_SUPPORTED = 11
        FPGA_NOT_READY = 12
        ' Host side: no answer, or one that can't be read; an exception on the PC.
        HID_NO_RESPONSE_OR_INVALID = &HFE
        HID_PC_EXCEPTION = &HFF
    End Enum

    Public Structure VideoFormat
        Public ActivesPixel As UInt16
        Public ActiveLinesF0 As UInt16
        Public TotalLine As UInt16
        Public Locked As Byte
    End Structure

    Public Enum SPILocationDesc
        EDID
        FX3
        FPGA
    End Enum

    ''' <summary>
    ''' A location in the unit's SPI flash: whole 64 KiB sectors, of which Size bytes are used.
    ''' </summary>
    Public Class SPIEPROMLocation
        Public FirstSector As Integer
        Public LastSector As Integer
        Public Size As UInt64
        Public FirstAddressActive As UInt64
        Public Dextination As SPILocationDesc

        Public Sub New(ByVal Dextination As SPILocationDesc, ByVal FirstSector As Integer, ByVal LastSector As Integer, ByVal Size As UInt64)
            Me.Dextination = Dextination
            Me.FirstSector = FirstSector
            Me.LastSector = LastSector
            Me.Size = Size
            Me.FirstAddressActive = CULng(FirstSector) * SPI_SECTOR_SIZE
        End Sub
    End Class

    Public Enum HDMIRxMap
        LUT
        HDMI
        HDMIEDID
        Repeater
        CEC
        CP
        DDCsSX
        DDCsHDP
    End Enum

    ' The command the next answer must echo.
    Private LastCommand As Byte

#Region "Flash layouts"
    ' M25P40: 4 Mbit, 8 sectors. USB controller firmware 0-2, video processor 3-6, EDID 7.
    Public ReadOnly Property FX3FirmwareInM25P40 As SPIEPROMLocation
        Get
            Return New SPIEPROMLocation(SPILocationDesc.FX3, 0, 2, 3 * SPI_SECTOR_SIZE)
        End Get
    End Property

    Public ReadOnly Property FPGABitStreamInM25P40 As SPIEPROMLocation
        Get
            Return New SPIEPROMLocation(SPILocationDesc.FPGA, 3, 6, 4 * SPI_SECTOR_SIZE - FPGA_HEADER_SIZE)
        End Get
    End Property

    Public ReadOnly Property EDIDInM25P40 As SPIEPROMLocation
        Get
            Return New SPIEPROMLocation(SPILocationDesc.EDID, 7, 7, 256)
        End Get
    End Property

    ' M25P80: 8 Mbit, 16 sectors. USB controller firmware 0-3, video processor 4-14, EDID 15.
    Public ReadOnly Property FX3FirmwareInM25P80 As SPIEPROMLocation
        Get
            Return New SPIEPROMLocation(SPILocationDesc.FX3, 0, 3, 4 * SPI_SECTOR_SIZE)
        End Get
    End Property

    Public ReadOnly Property FPGABitStreamInM25P80 As SPIEPROMLocation
        Get
            Return New SPIEPROMLocation(SPILocationDesc.FPGA, 4, 14, 11 * SPI_SECTOR_SIZE - FPGA_HEADER_SIZE)
        End Get
    End Property

    Public ReadOnly Property EDIDInM25P80 As SPIEPROMLocation
        Get
            Return New SPIEPROMLocation(SPILocationDesc.EDID, 15, 15, 256)
        End Get
    End Property
#End Region

#Region "Builders"
    Private Function Build(ByVal Code As Byte, ByVal ParamArray Parameters() As Byte) As Byte()
        Dim Command(1 + Parameters.Length) As Byte
        Command(0) = Code
        Command(1) = CByte(Parameters.Length)
        Array.Copy(Parameters, 0, Command, 2, Parameters.Length)
        LastCommand = Code
        Return Command
    End Function

    Private Shared Function AddressBytes(ByVal Address As UInt64) As Byte()
        Return New Byte() {CByte((Address >> 24) And &HFF), CByte((Address >> 16) And &HFF), CByte((Address >> 8) And &HFF), CByte(Address And &HFF)}
    End Function

    Public Function BuildGetFX3Register(ByVal Register As Byte) As Byte()
        Return Build(CMD_GET_FX3_REGISTER, Register)
    End Function

    Public Function BuildSetFX3Register(ByVal Register As Byte, ByVal Value As Byte) As Byte()
        Return Build(CMD_SET_FX3_REGISTER, Register, Value)
    End Function

    Public Function BuildGetI2CRegister(ByVal I2CAddress As Byte, ByVal Register As Byte) As Byte()
        Return Build(CMD_GET_I2C_REGISTER, I2CAddress, Register)
    End Function

    Public Function BuildSetI2CRegister(ByVal I2CAddress As Byte, ByVal Register As Byte, ByVal Value As Byte) As Byte()
        Return Build(CMD_SET_I2C_REGISTER, I2CAddress, Register, Value)
    End Function

    ''' <summary>Nothing when the length is 0 or over 59, or the address over 32 bits.</summary>
    Public Function BuildReadSPIEEPROMFX3(ByVal Address As UInt64, ByVal Length As Byte) As Byte()
        If Length = 0 OrElse Length > MAX_SPI_READ OrElse Address > UInt32.MaxValue Then Return Nothing
        Dim Parameters As New List(Of Byte)(AddressBytes(Address))
        Parameters.Add(Length)
        Return Build(CMD_READ_SPI, Parameters.ToArray())
    End Function

    ''' <summary>Nothing when there is no data, more than 56 bytes, or the address is over 32 bits.</summary>
    Public Function BuildWriteSPIEEPROMFX3(ByVal Address As UInt64, ByVal Data() As Byte) As Byte()
        If Data Is Nothing OrElse Data.Length = 0 OrElse Data.Length > MAX_SPI_WRITE OrElse Address > UInt32.MaxValue Then Return Nothing
        Dim Parameters As New List(Of Byte)(AddressBytes(Address))
        Parameters.AddRange(Data)
        Return Build(CMD_WRITE_SPI, Parameters.ToArray())
    End Function

    Public Function BuildEraseEEPROMSectorSPIFX3(ByVal Sector As Byte) As Byte()
        Return Build(CMD_ERASE_SPI_SECTOR, Sector)
    End Function

    ''' <summary>Nothing when the count is 0 or over 59.</summary>
    Public Function BuildReadFPGA(ByVal Control As Byte, ByVal Register As Byte, ByVal Count As Byte) As Byte()
        If Count = 0 OrElse Count > MAX_SPI_READ Then Return Nothing
        Return Build(CMD_READ_FPGA, Control, Register, Count)
    End Function

    ''' <summary>Nothing when there is no data or more than fits in one command.</summary>
    Public Function BuildWriteFPGA(ByVal Control As Byte, ByVal Register As Byte, ByVal Data() As Byte) As Byte()
        If Data Is Nothing OrElse Data.Length = 0 OrElse Data.Length > MAX_COMMAND_LENGTH - 4 Then Return Nothing
        Dim Parameters As New List(Of Byte) From {Control, Register}
        Parameters.AddRange(Data)
        Return Build(CMD_WRITE_FPGA, Parameters.ToArray())
    End Function
#End Region

#Region "Answers"
    Public Function ParseDeviceAnswer(ByVal Answer() As Byte) As ErrorCode
        Dim Parameters() As Byte = Nothing
        Return ParseDeviceAnswer(Answer, Parameters)
    End Function

    ''' <summary>
    ''' The unit's status, with Parameters set to the data of an acknowledged answer (empty
    ''' otherwise). An answer that is missing, short, to another command, with an unknown status
    ''' or more data than it holds gives HID_NO_RESPONSE_OR_INVALID.
    ''' </summary>
    Public Function ParseDeviceAnswer(ByVal Answer() As Byte, ByRef Parameters() As Byte) As ErrorCode
        Parameters = New Byte() {}
        If Answer Is Nothing OrElse Answer.Length < 3 Then Return ErrorCode.HID_NO_RESPONSE_OR_INVALID
        If Answer(0) = 0 OrElse Answer(0) <> LastCommand Then Return ErrorCode.HID_NO_RESPONSE_OR_INVALID
        If Answer(1) > ErrorCode.FPGA_NOT_READY Then Return ErrorCode.HID_NO_RESPONSE_OR_INVALID
        Dim Length As Integer = Answer(2)
        If 3 + Length > Answer.Length Then Return ErrorCode.HID_NO_RESPONSE_OR_INVALID
        ReDim Parameters(Length - 1)
        Array.Copy(Answer, 3, Parameters, 0, Length)
        Return CType(Answer(1), ErrorCode)
    End Function

    ''' <summary>
    ''' Frames per second from the input's line frequency (Hz) and its total lines per frame.
    ''' </summary>
    Public Shared Function GetFrameRate(ByVal Format As VideoFormat, ByVal LineFrequency As Double) As Double
        If Format.TotalLine = 0 Then Return 0
        Return LineFrequency / Format.TotalLine
    End Function
#End Region

End Class
