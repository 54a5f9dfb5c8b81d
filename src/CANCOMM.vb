Imports System.Runtime.InteropServices

''' <summary>
''' Declarations of the CANComm driver library, in the forms QdCan calls them, and the types
''' that go with them.
''' </summary>
Module CANCOMM
    ''' <summary>
    ''' Every DllImport below binds to this one library name, which the loader resolves when a
    ''' function is first called.
    ''' </summary>
    Private Const DRIVER As String = "CANComm"

    ''' <summary>
    ''' index is passed by reference, so the driver can write back into the caller's variable.
    ''' </summary>
    <DllImport(DRIVER)>
    Function QD_InitBoard(ByRef index As UInt16, ByVal boardType As UInt16, ByVal channel As UInt16, ByVal baudRate As UInt16, ByVal flags As UInt16) As Short
    End Function

    <DllImport(DRIVER)>
    Function QD_InitInterface(ByVal boardHandle As UInt16, ByVal interfaceType As UInt16, ByVal flags As UInt16) As Short
    End Function

    <DllImport(DRIVER)>
    Function QD_AddNode(ByVal boardHandle As UInt16, ByVal nodeID As Byte, ByVal deviceProfile As UInt16, ByVal deviceType As UInt16, ByVal guardTime As UInt16, ByVal lifeTimeFactor As UInt16) As Short
    End Function

    <DllImport(DRIVER)>
    Function QD_SearchNode(ByVal boardHandle As UInt16, ByVal nodeID As Byte) As Short
    End Function

    ''' <summary>
    ''' data is marshaled in only, while abortCode is copied back after the call, so the caller must
    ''' allocate it at a size the driver can fill.
    ''' </summary>
    <DllImport(DRIVER)>
    Function QD_WriteSDO(ByVal boardHandle As UInt16, ByVal nodeID As Byte, ByVal sdoNum As Byte, ByVal sdIndex As UInt16, ByVal sdSubIndex As Byte,
                         ByVal numberOfBytes As Integer, <[In]> ByVal data() As Byte, <[In], Out> ByVal abortCode() As Byte) As Short
    End Function

    ''' <summary>
    ''' numberOfBytes goes by reference so a count can come back; data and abortCode are copied
    ''' back, so both must be allocated before the call.
    ''' </summary>
    <DllImport(DRIVER)>
    Function QD_ReadSDO(ByVal boardHandle As UInt16, ByVal nodeID As Byte, ByVal sdoNum As Byte, ByVal sdIndex As UInt16, ByVal sdSubIndex As Byte,
                        ByRef numberOfBytes As Integer, <[In], Out> ByVal data() As Byte, <[In], Out> ByVal abortCode() As Byte) As Short
    End Function

    <DllImport(DRIVER)>
    Function QD_SetPreOperational(ByVal boardHandle As UInt16, ByVal nodeID As Byte) As Short
    End Function

    <DllImport(DRIVER)>
    Function QD_SetOperational(ByVal boardHandle As UInt16, ByVal nodeID As Byte) As Short
    End Function

    ''' <summary>
    ''' The delegates are marshaled as function pointers; if native code keeps them, the caller must
    ''' hold references so the garbage collector does not reclaim them.
    ''' </summary>
    <DllImport(DRIVER)>
    Function QD_DefineCallbacks(ByVal boardHandle As UInt16, ByVal rxPDOCallback As COP_t_EventCallback, ByVal emergencyCallback As COP_t_EventCallback,
                                ByVal netEventCallback As COP_t_EventCallback, ByVal synchCallback As COP_t_EventCallback) As Short
    End Function

    <DllImport(DRIVER)>
    Function QD_CreatePDO(ByVal boardHandle As UInt16, ByVal nodeID As Byte, ByVal pdoNumber As Byte, ByVal pdoType As CANCOMMPDOType, ByVal mode As CANCOMMPDOSyncType,
                          ByVal length As UInt16, ByVal prio As UInt16, ByVal COP_ID As UInt16, ByVal inhibitTime As UInt16) As Short
    End Function

    ''' <summary>
    ''' Only boardHandle is an input here; the node, PDO number, length and time stamp come back by
    ''' reference, and byteData must be allocated beforehand.
    ''' </summary>
    <DllImport(DRIVER)>
    Function QD_ReadPDOEx(ByVal boardHandle As UInt16, ByRef nodeID As Byte, ByRef pdoNum As Byte, ByRef length As UInt16,
                          <[In], Out> ByVal byteData() As Byte, ByRef timeStamp As Double) As Short
    End Function

    <DllImport(DRIVER)>
    Function QD_GetEmergencyObj(ByVal boardHandle As UInt16, ByRef nodeID As Byte, ByRef dlc As UInt16, ByRef errorRegister As Byte,
                                <[In], Out> ByVal data() As Byte) As Short
    End Function

    ''' <summary>Seconds since QdCan.QD_TIME_ORIGIN.</summary>
    <DllImport(DRIVER)>
    Function QD_TimeStamp() As Double
    End Function
End Module

''' <summary>
''' Value types for SDO reads, taken little-endian. For example, bytes FE FF FF FF give -2 as S32
''' and 4294967294 as U32 in CanTests.
''' </summary>
Public Enum TCanType
    unknown
    S8
    U8
    S16
    U16
    S32
    U32
    S64
    U64
    F32
    F64
    STR
    Bin
End Enum

Public Structure SDO_Object
    Dim nodeID, sdIndex, sdSubIndex As Long
    Dim valType As TCanType
End Structure

''' <summary>
''' Members count up from R_OK = 0, so R_ERR is 1 and R_ABORT is 10, the number CanTests expects in
''' a CANException's "CANError" entry.
''' </summary>
Public Enum CANCOMMReturnCode As Short
    R_OK = 0
    R_ERR
    R_NO
    R_IV
    R_CAL
    R_INIT
    R_NOT_INIT
    R_NOT_READY
    R_EMPTY
    R_NO_NODE
    R_ABORT
    R_SDO_TIMEOUT
    R_IFERROR
    R_INVALID
    R_BUSY
    R_INVHNDL
    R_DISABLED
    R_NORESP
    R_INVPARAM
    R_COMMERR
    R_VERERR
    R_NOTFOUND
    R_INPROCESS
    R_NOREQUEST
    R_INUSE
    R_TIMEOUT
    R_NONEWDATA
    R_NOTSENT
    R_WRONGDIR
End Enum

''' <summary>CANopen SDO abort codes.</summary>
Public Enum CANOpenError As UInteger
    ''' <summary>
    ''' CanTests expects this code when a two-byte object is read as U32.
    ''' </summary>
    COP_k_DATATYPE_LENGTH_TO_LOW = &H6070013
End Enum

''' <summary>
''' The callback's convention must match the driver's; a mismatch would leave the stack unbalanced
''' after each call.
''' </summary>
<UnmanagedFunctionPointer(CallingConvention.Cdecl)>
Public Delegate Sub COP_t_EventCallback(ByVal boardHandle As UInt16)

Public Enum CANCOMMPDOType
    Receive
    Transmit
End Enum

Public Enum CANCOMMPDOSyncType
    Synchronous
    Asynchronous
End Enum

''' <summary>
''' The fields match the outputs of QD_ReadPDOEx.
''' </summary>
Public Structure PDOData
    Dim nodeID, pdoNum As Byte
    Dim length As UInt16
    Dim byteData() As Byte
    Dim TimeStamp As Double
    Dim fresh As Boolean
End Structure

Public Class EmergencyReader
    Public Structure Emergency
        Dim NodeID As Byte
        Dim TimeStamp As Double
        Dim Source As String
        Dim ErrorRegister As Byte
        Dim ErrorCode As UInt16
        Dim ManufacturerData() As Byte
    End Structure

    ''' <summary>
    ''' Fills emcy from an emergency message: the error code is in the first two data bytes, the
    ''' manufacturer's bytes follow it.
    ''' </summary>
    Public Shared Sub ParseEmergency(ByVal nodeID As Byte, ByVal errorRegister As Byte, ByVal data() As Byte, ByVal swapBytes As Boolean, ByRef emcy As Emergency)
        ' data must hold at least two bytes; otherwise code is too short and BitConverter.ToUInt16
        ' throws.
        Dim code() As Byte = data.Take(2).ToArray
        ' BitConverter uses the machine's byte order. On a little-endian machine, bytes 10 23 give
        ' 0x2310 unswapped and 0x1023 swapped.
        If swapBytes Then Array.Reverse(code)
        emcy.NodeID = nodeID
        emcy.ErrorRegister = errorRegister
        emcy.ErrorCode = BitConverter.ToUInt16(code, 0)
        ' Takes at most five bytes after the code and gives an empty array when data has two bytes
        ' or fewer. Source and TimeStamp are left as they were.
        emcy.ManufacturerData = data.Skip(2).Take(5).ToArray
    End Sub
End Class
