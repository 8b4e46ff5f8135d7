''' <summary>
''' Drives a bank of relays through an FT245RL chip with the D2XX calls. ConnectDevice must succeed
''' first: it opens the first listed device, configures it, switches it into bit-bang mode and
''' leaves the handle in FT_Handle, which every later driver call on the device uses. The relay
''' methods share the one-byte OnByte image of the output pins; each sets or clears one bit and then
''' writes the whole byte, so relays not named keep their last written state. The 8Ch and 4Ch sets
''' use the same byte with different bit maps. FT_Status, FT_Handle and the FT_ strings are declared
''' outside this class and overwritten by each call.
''' </summary>
Public Class FT245RLRelayControl
    ''' <summary>
    ''' Image of the last byte sent to the pins, one bit per relay. It starts at 0 and only the
    ''' relay methods below change it.
    ''' </summary>
    Private OnByte(0) As Byte
    ''' <summary>
    ''' Receives the count reported by each single-byte write.
    ''' </summary>
    Private bytesWriten As Integer
    ''' <summary>
    ''' Returns 1 only when every step, from counting devices to entering bit-bang mode, reports
    ''' FT_OK. The first failing step returns 0 at once, and a step after the open also closes the
    ''' handle through the Finally block.
    ''' </summary>
    Public Function ConnectDevice() As Integer
        Dim deviceCount As Integer
        Dim deviceIndex As Integer
        Dim bytesRead As Integer
        Dim serialNumber As String
        Dim closeOnFailure As Boolean
        Try
            Dim RxBuffer As String
            Dim BitBangMode As Byte
            Dim BitStates As Byte
            Dim sNumString As String = Chr(0)
            'To check  the number of devices connected
            FT_Status = FT_GetNumberOfDevices(deviceCount, sNumString, &H80000000)
            ' A failed count ends the method before anything is opened, so closeOnFailure is still
            ' False and nothing is closed.
            If FT_Status <> FT_OK Then Return 0

            'Get the serial number of the first device
            serialNumber = Space(16)
            ' deviceIndex is never assigned, so it is 0. That is the index of the first device, as
            ' the comment above says.
            FT_Status = FT_GetDeviceString(deviceIndex, serialNumber, &H40000001)
            If FT_Status <> FT_OK Then Return 0

            ' The driver fills the buffer with a NUL-terminated string; InStr finds the first NUL
            ' and Left keeps what comes before it, so a NUL at position 9 keeps 8 characters. If
            ' no NUL is found, InStr gives 0, Left with -1 throws, and the Catch turns that into
            ' 0.
            FT_Serial_Number = Left(serialNumber, InStr(1, serialNumber, Chr(0), CompareMethod.Binary) - 1)
            'Get the description of the first device
            Dim Description As String
            ' The description gets a 64-character buffer and is trimmed at its first NUL in the
            ' same way as the serial number.
            Description = Space(64)
            FT_Status = FT_GetDeviceString(deviceIndex, Description, &H40000002)
            If FT_Status <> FT_OK Then Return 0
            FT_Description = Left(Description, InStr(1, Description, Chr(0), CompareMethod.Binary) - 1)

            'Open based on Description
            FT_Status = FT_OpenByDescription(FT_Description, FT_OPEN_BY_DESCRIPTION, FT_Handle)
            ' This is the only step that shows a message box; closeOnFailure is still False
            ' because no handle was obtained.
            If FT_Status <> FT_OK Then
                MsgBox("Failed to open device.")
                Return 0
            End If
            ' Set only after a successful open, so the Finally block never closes a handle this
            ' call did not open.
            closeOnFailure = True

            '*** Device is Open Now ***************************************************************
            'Reset 
            FT_Status = FT_ResetDevice(FT_Handle)
            If FT_Status <> FT_OK Then Return 0
            'Clear both Rx and Tx Buffer 
            FT_Status = FT_Purge(FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)
            If FT_Status <> FT_OK Then Return 0

            'Set BaudRate
            FT_Status = FT_SetBaudRate(FT_Handle, 115200)
            If FT_Status <> FT_OK Then Return 0
            'Set Data Characteristics
            FT_Status = FT_SetDataCharacteristics(FT_Handle, FT_DATA_BITS_8, FT_STOP_BITS_1, FT_PARITY_NONE)
            If FT_Status <> FT_OK Then Return 0
            'Set Flow Control
            FT_Status = FT_SetFlowControl(FT_Handle, &H100, 0, 0)
            If FT_Status <> FT_OK Then Return 0
            'Set RTS
            FT_Status = FT_SetRts(FT_Handle)
            If FT_Status <> FT_OK Then Return 0

            'SetDTR
            FT_Status = FT_SetDtr(FT_Handle)
            If FT_Status <> FT_OK Then Return 0

            If FT_Status <> FT_OK Then Return 0

            Sleep(100)
            'receiving data
            RxBuffer = Space(FT_RxQ_Bytes + 1)
            FT_Status = FT_Read_String(FT_Handle, RxBuffer, FT_RxQ_Bytes, bytesRead)

            If FT_Status <> FT_OK Then Return 0
            ' Mode 4 is synchronous bit-bang in D2XX. This call comes after the reset, purge and
            ' line setup.
            BitBangMode = 4
            ' A mask of 255 makes all eight data pins outputs, so each bit of OnByte drives one
            ' pin.
            BitStates = 255
            FT_Status = FT_SetBitMode(FT_Handle, BitStates, BitBangMode)
            If FT_Status <> FT_OK Then Return 0

            ' Cleared before the success return so the Finally block leaves the device open for
            ' the relay methods.
            closeOnFailure = False
            Return 1
        Catch ex As Exception
            ' An exception after the open still runs the Finally block, so the handle is closed
            ' just as for a failed status.
            Return 0
        Finally
            ' A step that fails after the open closes the device again, so a later call can open it.
            If closeOnFailure Then FT_Close(FT_Handle)
        End Try
    End Function

    ''' <summary>
    ''' Reads the serial number of device index 0 through the driver's list call without using
    ''' FT_Handle, stores it in FT_Serial_Number and returns it.
    ''' </summary>
    Public Function GetDeviceSerialNo() As String
        Dim deviceIndex As Integer
        Dim Serial As String
        Serial = Space(16)
        FT_Status = FT_GetDeviceString(deviceIndex, Serial, &H40000001)
        ' The Integer 0 is converted to the String "0", which callers receive in place of a serial
        ' number on a failed status.
        If FT_Status <> FT_OK Then Return 0
        ' There is no Try here, so a buffer with no NUL makes Left throw to the caller instead of
        ' returning a value.
        FT_Serial_Number = Left(Serial, InStr(1, Serial, Chr(0), CompareMethod.Binary) - 1)
        GetDeviceSerialNo = FT_Serial_Number
    End Function

    ''' <summary>
    ''' Returns the driver's device count, or 0 when the count call fails or throws, so a 0 cannot
    ''' be told apart from no devices attached.
    ''' </summary>
    Public Function GetNoOfDeviceConnected() As Integer
        Dim deviceCount As Integer
        Dim sNumString As String = Chr(0)
        Try
            'To check  the number of devices connected
            FT_Status = FT_GetNumberOfDevices(deviceCount, sNumString, &H80000000)
            If FT_Status <> FT_OK Then Return 0
            GetNoOfDeviceConnected = deviceCount
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Needs the handle from ConnectDevice; returns 1 when the driver accepts the rate.
    ''' </summary>
    Public Function SetBaudrate(ByVal BRate As Integer) As Integer
        Try
            ' For an Integer, Nothing is 0, so a BRate of 0 becomes 115200, the rate ConnectDevice
            ' sets; any other value goes to the driver unchanged.
            If BRate = Nothing Then BRate = 115200
            FT_Status = FT_SetBaudRate(FT_Handle, BRate)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' OnByte is not touched, so after a reset the next relay call writes the old bits again with
    ''' its one change.
    ''' </summary>
    Public Function ResetDevice() As Integer
        Try
            FT_Status = FT_ResetDevice(FT_Handle)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    '----------Transmitting data

    'Relay 1 On
    Public Function Relay1ON_8Ch() As Integer
        Try
            ' Or with 1 sets bit 0 and keeps the other seven: an OnByte of 4 (relay 3 on) becomes
            ' 5, and the whole byte 5 is written, so relay 3 stays on.
            OnByte(0) = OnByte(0) Or 1
            ' Length 1 sends exactly one byte. OnByte is updated before the write, so a failed
            ' write still leaves the new bit set in the image, and the next call sends it.
            FT_Status = FT_Write_Bytes(FT_Handle, OnByte(0), 1, bytesWriten)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'Relay 1 Off
    Public Function Relay1OFF_8Ch() As Integer
        Try
            ' 254 is 11111110 in binary, so And clears only bit 0; from 5 it gives 4.
            OnByte(0) = OnByte(0) And 254
            FT_Status = FT_Write_Bytes(FT_Handle, OnByte(0), 1, bytesWriten)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'Relay 2 On
    Public Function Relay2ON_8Ch() As Integer
        Try
            ' Relay n of the 8-channel set uses bit n-1, whose value is 2^(n-1): relay 2 is 2,
            ' relay 8 is 128.
            OnByte(0) = OnByte(0) Or 2
            FT_Status = FT_Write_Bytes(FT_Handle, OnByte(0), 1, bytesWriten)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'Relay 2 Off
    Public Function Relay2OFF_8Ch() As Integer
        Try
            ' Each Off mask is 255 minus the On value, here 255 - 2 = 253.
            OnByte(0) = OnByte(0) And 253
            FT_Status = FT_Write_Bytes(FT_Handle, OnByte(0), 1, bytesWriten)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'Relay 3 On
    Public Function Relay3ON_8Ch() As Integer
        Try
            OnByte(0) = OnByte(0) Or 4
            FT_Status = FT_Write_Bytes(FT_Handle, OnByte(0), 1, bytesWriten)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'Relay 3 Off
    Public Function Relay3OFF_8Ch() As Integer
        Try
            OnByte(0) = OnByte(0) And 251
            FT_Status = FT_Write_Bytes(FT_Handle, OnByte(0), 1, bytesWriten)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'Relay 4 On
    Public Function Relay4ON_8Ch() As Integer
        Try
            OnByte(0) = OnByte(0) Or 8
            FT_Status = FT_Write_Bytes(FT_Handle, OnByte(0), 1, bytesWriten)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'Relay 4 Off
    Public Function Relay4OFF_8Ch() As Integer
        Try
            OnByte(0) = OnByte(0) And 247
            FT_Status = FT_Write_Bytes(FT_Handle, OnByte(0), 1, bytesWriten)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'Relay 5 On
    Public Function Relay5ON_8Ch() As Integer
        Try
            ' 16 is bit 4; from 3 (relays 1 and 2 on) this gives 19.
            OnByte(0) = OnByte(0) Or 16
            FT_Status = FT_Write_Bytes(FT_Handle, OnByte(0), 1, bytesWriten)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'Relay 5 Off
    Public Function Relay5OFF_8Ch() As Integer
        Try
            ' 239 = 255 - 16, so only bit 4 is cleared; from 19 it gives 3.
            OnByte(0) = OnByte(0) And 239
            FT_Status = FT_Write_Bytes(FT_Handle, OnByte(0), 1, bytesWriten)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'Relay 6 On
    Public Function Relay6ON_8Ch() As Integer
        Try
            OnByte(0) = OnByte(0) Or 32
            FT_Status = FT_Write_Bytes(FT_Handle, OnByte(0), 1, bytesWriten)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'Relay 6 Off
    Public Function Relay6OFF_8Ch() As Integer
        Try
            OnByte(0) = OnByte(0) And 223
            FT_Status = FT_Write_Bytes(FT_Handle, OnByte(0), 1, bytesWriten)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'Relay 7 On
    Public Function Relay7ON_8Ch() As Integer
        Try
            OnByte(0) = OnByte(0) Or 64
            FT_Status = FT_Write_Bytes(FT_Handle, OnByte(0), 1, bytesWriten)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'Relay 7 Off
    Public Function Relay7OFF_8Ch() As Integer
        Try
            OnByte(0) = OnByte(0) And 191
            FT_Status = FT_Write_Bytes(FT_Handle, OnByte(0), 1, bytesWriten)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'Relay 8 On
    Public Function Relay8ON_8Ch() As Integer
        Try
            ' 128 is the top bit, so this is the largest single value any On method adds.
            OnByte(0) = OnByte(0) Or 128
            FT_Status = FT_Write_Bytes(FT_Handle, OnByte(0), 1, bytesWriten)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'Relay 8 Off
    Public Function Relay8OFF_8Ch() As Integer
        Try
            ' 127 clears bit 7 only; from 200 (bits 3, 6 and 7) it gives 72.
            OnByte(0) = OnByte(0) And 127
            FT_Status = FT_Write_Bytes(FT_Handle, OnByte(0), 1, bytesWriten)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    '----------4 Ch
    'Relay 1 On
    Public Function Relay1ON_4Ch() As Integer
        Try
            ' The 4-channel set uses odd bits: relay 1 is bit 1 (2), relay 2 bit 3 (8), relay 3
            ' bit 5 (32), relay 4 bit 7 (128). These are the bits of relays 2, 4, 6 and 8 of the
            ' 8-channel set, and both sets share OnByte, so mixing them changes the same pins.
            OnByte(0) = OnByte(0) Or 2
            FT_Status = FT_Write_Bytes(FT_Handle, OnByte(0), 1, bytesWriten)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'Relay 1 Off
    Public Function Relay1OFF_4Ch() As Integer
        Try
            ' 253 clears bit 1 only, matching the On value 2.
            OnByte(0) = OnByte(0) And 253
            FT_Status = FT_Write_Bytes(FT_Handle, OnByte(0), 1, bytesWriten)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'Relay 2 On
    Public Function Relay2ON_4Ch() As Integer
        Try
            OnByte(0) = OnByte(0) Or 8
            FT_Status = FT_Write_Bytes(FT_Handle, OnByte(0), 1, bytesWriten)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'Relay 2 Off
    Public Function Relay2OFF_4Ch() As Integer
        Try
            ' 247 = 255 - 8, clearing bit 3 set by Relay2ON_4Ch.
            OnByte(0) = OnByte(0) And 247
            FT_Status = FT_Write_Bytes(FT_Handle, OnByte(0), 1, bytesWriten)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'Relay 3 On
    Public Function Relay3ON_4Ch() As Integer
        Try
            OnByte(0) = OnByte(0) Or 32
            FT_Status = FT_Write_Bytes(FT_Handle, OnByte(0), 1, bytesWriten)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'Relay 3 Off
    Public Function Relay3OFF_4Ch() As Integer
        Try
            ' 223 = 255 - 32; from 42 (bits 1, 3 and 5) it gives 10.
            OnByte(0) = OnByte(0) And 223
            FT_Status = FT_Write_Bytes(FT_Handle, OnByte(0), 1, bytesWriten)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'Relay 4 On
    Public Function Relay4ON_4Ch() As Integer
        Try
            OnByte(0) = OnByte(0) Or 128
            FT_Status = FT_Write_Bytes(FT_Handle, OnByte(0), 1, bytesWriten)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'Relay 4 Off
    Public Function Relay4OFF_4Ch() As Integer
        Try
            ' 127 clears bit 7; the even bits, which no 4-channel method changes, are sent back as
            ' they stand in OnByte.
            OnByte(0) = OnByte(0) And 127
            FT_Status = FT_Write_Bytes(FT_Handle, OnByte(0), 1, bytesWriten)
            If FT_Status <> FT_OK Then Return 0
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function
End Class
