''' <summary>
''' The calls into FTDI's D2XX driver that FT245RLRelayControl makes, with the status and option
''' values it passes and the state its methods share. "ftd2xx" loads ftd2xx.dll on Windows and
''' libftd2xx.so under Mono on Linux.
''' </summary>
Module FTD2XX
    Public Const FT_OK As Integer = 0
    Public Const FT_OPEN_BY_DESCRIPTION As Integer = 2
    Public Const FT_PURGE_RX As Integer = 1
    Public Const FT_PURGE_TX As Integer = 2
    Public Const FT_DATA_BITS_8 As Byte = 8
    Public Const FT_STOP_BITS_1 As Byte = 0
    Public Const FT_PARITY_NONE As Byte = 0

    ''' <summary>The status of the last driver call.</summary>
    Public FT_Status As Integer
    ''' <summary>The driver's handle of the open board.</summary>
    Public FT_Handle As IntPtr
    Public FT_Serial_Number As String
    Public FT_Description As String
    Public FT_RxQ_Bytes As Integer

    ' FT_ListDevices with FT_LIST_NUMBER_ONLY: the count comes back in Count.
    Public Declare Function FT_GetNumberOfDevices Lib "ftd2xx" Alias "FT_ListDevices" (ByRef Count As Integer, ByVal Buffer As String, ByVal Flags As Integer) As Integer
    ' FT_ListDevices with FT_LIST_BY_INDEX: the text comes back in Buffer, ended with Chr(0).
    Public Declare Function FT_GetDeviceString Lib "ftd2xx" Alias "FT_ListDevices" (ByVal Index As Integer, ByVal Buffer As String, ByVal Flags As Integer) As Integer
    Public Declare Function FT_OpenByDescription Lib "ftd2xx" Alias "FT_OpenEx" (ByVal Description As String, ByVal Flags As Integer, ByRef Handle As IntPtr) As Integer
    Public Declare Function FT_Close Lib "ftd2xx" (ByVal Handle As IntPtr) As Integer
    Public Declare Function FT_ResetDevice Lib "ftd2xx" (ByVal Handle As IntPtr) As Integer
    Public Declare Function FT_Purge Lib "ftd2xx" (ByVal Handle As IntPtr, ByVal Mask As Integer) As Integer
    Public Declare Function FT_SetBaudRate Lib "ftd2xx" (ByVal Handle As IntPtr, ByVal BaudRate As Integer) As Integer
    Public Declare Function FT_SetDataCharacteristics Lib "ftd2xx" (ByVal Handle As IntPtr, ByVal WordLength As Byte, ByVal StopBits As Byte, ByVal Parity As Byte) As Integer
    Public Declare Function FT_SetFlowControl Lib "ftd2xx" (ByVal Handle As IntPtr, ByVal FlowControl As Short, ByVal XonChar As Byte, ByVal XoffChar As Byte) As Integer
    Public Declare Function FT_SetRts Lib "ftd2xx" (ByVal Handle As IntPtr) As Integer
    Public Declare Function FT_SetDtr Lib "ftd2xx" (ByVal Handle As IntPtr) As Integer
    Public Declare Function FT_Read_String Lib "ftd2xx" Alias "FT_Read" (ByVal Handle As IntPtr, ByVal Buffer As String, ByVal BytesToRead As Integer, ByRef BytesReturned As Integer) As Integer
    Public Declare Function FT_Write_Bytes Lib "ftd2xx" Alias "FT_Write" (ByVal Handle As IntPtr, ByRef Buffer As Byte, ByVal BytesToWrite As Integer, ByRef BytesWritten As Integer) As Integer
    Public Declare Function FT_SetBitMode Lib "ftd2xx" (ByVal Handle As IntPtr, ByVal Mask As Byte, ByVal Mode As Byte) As Integer

    ''' <summary>Waits the given milliseconds.</summary>
    Public Sub Sleep(ByVal Milliseconds As Integer)
        Threading.Thread.Sleep(Milliseconds)
    End Sub
End Module
