Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' This is a slightly simplied interface to the CANComm API.
''' Simplifications include:
''' 1. All the handle stuff is invisible to the user.
''' 2. The SDO access routines only work for reading and writing single variables (of all standard types, plus String and byte[])
''' 3. The SDO access routines hide the initialization of the SDO structure to repetitively access a specific SDO path
''' 4. SDOs have a specific return type
''' 5. Multiple error returns are simplified into one exception type
''' </summary>
Class QdCan
    ''' <summary>
    ''' Time Origin for CANnode boards.
    ''' Hardware timestamps are counted in seconds from this origin.
    ''' </summary>
    Public ReadOnly QD_TIME_ORIGIN As Date = New DateTime(599264352000000000)
#Region "Declarations"
    Dim i As Integer, bRetry As Boolean, numAttempts As Integer = 1
    Public BrdHandle As Short
    Private Const CC_SDO_Num As Byte = 1  '//SDO channel number
    Private Shared ThisInstance As QdCan
    ''' <summary>
    ''' The bounds are inclusive, so node IDs 0 to 127, all that CANopen allows, are valid.
    ''' </summary>
    Dim NodeAdded(127) As Boolean

    Delegate Sub MyDoEventsDelegate()
    Public MyDoEventsMethod As MyDoEventsDelegate = Nothing
    Private iIsSimulating As Boolean = False

    Private UTF8Enc As New System.Text.UTF8Encoding

#End Region  'Declarations

    Public Property printErrors As Boolean = True


    Public ReadOnly Property IsSimulating As Boolean
        Get
            Return iIsSimulating
        End Get
    End Property

    Public Property numberOfAttempts As Integer
        Get
            Return numAttempts
        End Get
        Set(value As Integer)
            numAttempts = value
            If numAttempts < 1 Then numAttempts = 1
        End Set
    End Property


    ''' <summary>
    ''' General purpose routine to access the CAN driver
    ''' </summary>
    ''' <returns>QdCan object for direct CAN bus communication</returns>
    Public Shared Function Instance(Optional forceSimulationMode As Boolean = False) As QdCan
        If ThisInstance Is Nothing Then
            ' forceSimulationMode only matters on the first call; later calls return the
            ' existing instance whatever they pass. SimulatingQDCan does not override
            ' InitializeCan, so a forced simulator still calls the driver here. If that fails,
            ' it is replaced by a fresh simulator that is never initialized.
            ThisInstance = If(forceSimulationMode, New SimulatingQDCan, New QdCan)
            If Not ThisInstance.InitializeCan Then ThisInstance = New SimulatingQDCan()
        End If
        Return ThisInstance
    End Function

    ''' <summary>
    ''' Initialize the CAN Object
    ''' </summary>
    ''' <returns>True if successful, False if unsucessful</returns>
    ''' <remarks></remarks>
    Protected Function InitializeCan() As Boolean         ' Initialize the can card
        Try
            Dim ret As Short
            Dim index As UInt16
            index = BrdHandle
            ret = CANCOMM.QD_InitBoard(index, 0, 0, 0, 0)
            ' The value left in index after the call becomes the handle that every later
            ' driver call uses.
            BrdHandle = index
            If (ret <> 0) Then
                Return False
            End If
            CANCOMM.QD_InitInterface(BrdHandle, 0, 0)
            Return True
        Catch ex As DllNotFoundException
            Return False
        End Try
    End Function

    Public Sub AddNode(ByVal NodeID As Integer)
        ' A node is marked only after TestNode succeeds. Because TestNode throws on failure,
        ' an unreachable node is tried again on every SDO access.
        If Not NodeAdded(NodeID) Then
            If TestNode(NodeID) Then
                NodeAdded(NodeID) = True
            End If
        End If
    End Sub

    Public Overridable Function TestNode(ByVal NodeID As Integer) As Boolean
        Dim err As Long
        err = CANCOMM.QD_AddNode(BrdHandle, NodeID, 401, 0, 500, 3)
        If err = 0 Then
            err = CANCOMM.QD_SearchNode(BrdHandle, NodeID)
            If err = 0 Then
                Return True
            Else
                Dim errException =
                    New CANException(String.Format("Failed to locate node {0}", NodeID))
                errException.Data.Add("CANError", err)
                Throw errException
            End If
        Else
            Dim errException =
                New CANException(String.Format("Failed to add node {0}", NodeID))
            errException.Data.Add("CANError", err)
            Throw errException
        End If
    End Function

    Public ReadOnly Property Version As Long
        Get
            ' Version tag automatically updated by Subversion
            Return CLng(Split("$Rev: 34075 $", ": ")(1))
        End Get
    End Property

    Public Property attempts() As Integer
        ''' <summary>
        ''' Pass through property of the number of attempts made accessing SDO objects.
        ''' 
        ''' A low attempts count (1) requires the caller to manually handle the requirement
        ''' to wait (ie, 20 ms for NMT and SDO type data)
        ''' </summary>
        Get
            Return numAttempts
        End Get
        Set(ByVal Value As Integer)
            numAttempts = Value
            If numAttempts < 1 Then numAttempts = 1
        End Set
    End Property

    Friend Function ErrorString(ByVal errNum As Long, Optional bRead As Boolean = False) As String
        ' bRetry is an instance field that this function sets as a side effect. Callers must
        ' test it before any later ErrorString call, because each call overwrites it. Codes
        ' not listed fall into Case Else and are marked retryable.
        bRetry = False
#Region "ErrNumTranslate"
        Select Case errNum
            Case &H5030000
                ErrorString = "Toggle bit not attenuated"
                bRetry = True
            Case &H8000000 : ErrorString = "CAN Open internal error"
            Case &H6090011 : ErrorString = "subindex does not exist"
            Case &H6010000 : ErrorString = "unsupported access to an object"
            Case &H6010001 : ErrorString = "attempt to read a write only object"
            Case &H6010002 : ErrorString = "attempt to write a read only object"
            Case &H6090031 : ErrorString = "value of parameter too high"
            Case &H6090032 : ErrorString = "value of parameter too low"
            Case &H6070010 : ErrorString = "datatype does not match, length of service parameter does not match"
            Case &H6070012 : ErrorString = "datatype does not match, length of service parameter too high"
            Case &H6070013 : ErrorString = "datatype does not match, length of service parameter too low"
            Case &H6040041 : ErrorString = "object cannot be mapped to the appeal"
            Case &H6040042 : ErrorString = "the number and length of the ojects to be mapped would exceed PDO length"
            Case &H6040043 : ErrorString = "general parameter incompatibility error"
            Case &H6020000 : ErrorString = "object does not exist in object directory" : bRetry = True
            Case &H8000021 : ErrorString = "data cannot be transferred of stored to the application because of local control" : bRetry = True
            Case &H8000022 : ErrorString = "data cannot be transferred or stored to the application because of the present device state" : bRetry = True
            Case &H6060000
                'read error 
                If bRead Then
                    ErrorString = "load failed due to hardware error"
                Else
                    'write error
                    ErrorString = "save failed due to hardware error"
                End If
                bRetry = True
            Case &H6040047 : ErrorString = "general interrupt error" : bRetry = True
            Case &H60A0023 : ErrorString = "resource not available" : bRetry = True
            Case &H8000020 : ErrorString = "data cannot be transferred or stored to the application" : bRetry = True
            Case &H6090030 : ErrorString = "value range of parameter exceeded" : bRetry = True
            Case &H5040003 : ErrorString = "invalid sequence number" : bRetry = True
            Case &H5040002 : ErrorString = "invalid block size" : bRetry = True
            Case &H5040004 : ErrorString = "CRC checksum error" : bRetry = True
            Case &H5040001 : ErrorString = "client/server command specifier not valid or unknown" : bRetry = True
            Case &H5040005 : ErrorString = "out of memory" : bRetry = True
            Case Else : ErrorString = String.Format("error 0x{0}", Hex(errNum)) : bRetry = True
        End Select
#End Region ' "ErrNumTranslate"
    End Function

    Friend Function CANCommErrorString(errNum As CANCOMMReturnCode) As String
        Select Case errNum
            Case CANCOMMReturnCode.R_SDO_TIMEOUT : Return "SDO timeout"
            Case CANCOMMReturnCode.R_EMPTY : Return "The queue is empty"
            Case CANCOMMReturnCode.R_NOT_READY : Return "The USB device is busy"
            Case CANCOMMReturnCode.R_INIT : Return "The USB device is initialized"
            Case CANCOMMReturnCode.R_NOT_INIT : Return "The USB device was not initialized"
            Case CANCOMMReturnCode.R_NO_NODE : Return "Node was not found"
            Case CANCOMMReturnCode.R_ABORT : Return "Command was aborted by module"
            Case CANCOMMReturnCode.R_IV : Return "Invalid parameter"
            Case CANCOMMReturnCode.R_CAL : Return "Cal error"
            Case CANCOMMReturnCode.R_NO : Return "Unspecified error in call"
            Case CANCOMMReturnCode.R_OK : Return "Call was successful"
            Case CANCOMMReturnCode.R_ERR : Return "Unspecified error in call"
            Case CANCOMMReturnCode.R_IFERROR : Return "Interface error"
            Case CANCOMMReturnCode.R_INVALID : Return "Invalid Selection or length"
            Case CANCOMMReturnCode.R_BUSY : Return "Another thread is using this routine"
            Case CANCOMMReturnCode.R_INVHNDL : Return "Invalid handle passed"
            Case CANCOMMReturnCode.R_DISABLED : Return "Device is disabled"
            Case CANCOMMReturnCode.R_NORESP : Return "Device is not responding"
            Case CANCOMMReturnCode.R_INVPARAM : Return "Invalid parameter value or null pointer"
            Case CANCOMMReturnCode.R_COMMERR : Return "Communication error"
            Case CANCOMMReturnCode.R_VERERR : Return "Unsuitable version of firmware"
            Case CANCOMMReturnCode.R_NOTFOUND : Return "Node or device not found"
            Case CANCOMMReturnCode.R_INPROCESS : Return "Previous resqust still processing"
            Case CANCOMMReturnCode.R_NOREQUEST : Return "Data has not been requested"
            Case CANCOMMReturnCode.R_INUSE : Return "Device already in use"
            Case CANCOMMReturnCode.R_TIMEOUT : Return "Request has timed out"
            Case CANCOMMReturnCode.R_NONEWDATA : Return "No new message"
            Case CANCOMMReturnCode.R_NOTSENT : Return "Data or request was not sent"
            Case CANCOMMReturnCode.R_WRONGDIR : Return "Indication has wrong transfer direction"
            Case Else : Return "Unknown CANComm error"
        End Select
    End Function

    Private Sub Wait(ByVal TimeSec As Double)
        Threading.Thread.Sleep(CInt(TimeSec * 1000))
    End Sub

    Private Function LengthOfCANType(ByVal type As TCanType) As Integer
        Select Case type
            Case TCanType.S32, TCanType.U32, TCanType.F32
                Return 4
            Case TCanType.S64, TCanType.U64, TCanType.F64
                Return 8
            Case TCanType.S16, TCanType.U16
                Return 2
            Case TCanType.S8, TCanType.U8
                Return 1
            Case Else
                ' A length of 0 marks STR, Bin and unknown as variable length. The callers use
                ' it to skip trimming and length checks.
                Return 0    ' Length data can't be determined as an SDO return
        End Select
    End Function

    Private Function ByteArrayToData(ByVal sdoData() As Byte, ByVal dataType As TCanType, _
                                     Optional ByVal startOffset As Integer = 0, _
                                     Optional ByVal swapByteOrder As Boolean = False) As Object
        'Deletes all bytes up to the startOffset, allowing this to be used to process just the leftover bytes.
        Dim typeLength As Integer = LengthOfCANType(dataType)
        Dim strData As String
        ' The offset is applied before the length check below. For example, a 4-byte buffer
        ' read as U32 at offset 2 leaves 2 bytes and throws.
        If startOffset > 0 Then sdoData = sdoData.Skip(startOffset).ToArray
        If swapByteOrder Then
            If typeLength > 0 And sdoData.Length > typeLength Then
                'Delete excess trailing bytes for fixed-byte-length non-string data
                sdoData = sdoData.Take(typeLength).ToArray
            End If
            ' For variable-length types the whole remaining array is reversed, because
            ' typeLength is 0 and no trimming happens.
            Array.Reverse(sdoData)
        End If
        ' This exception is thrown outside the Try, so it keeps its Data entries. Exceptions
        ' wrapped at the Catch below carry only the message.
        If sdoData.Length < typeLength Then 'It's OK to send too many bytes to this function - no error checking takes place over the resulting length
            Dim CANOpenException As CANException
            CANOpenException =
                    New CANException(String.Format("ByteArrayToData returned error: passed an insufficient number of bytes ({0}) for specified type ({1}, {2} bytes)", sdoData.Length, dataType.ToString, typeLength))
            CANOpenException.Data.Add("CANError", CANCOMMReturnCode.R_OK)
            CANOpenException.Data.Add("SDOError", CANOpenError.COP_k_DATATYPE_LENGTH_TO_LOW)
            Throw CANOpenException
        End If
        Try
            'First is the fixed size (of defined data type) path
            'The only unknown return shape here occurs for Bin types in sdoData.  Everything else is treated as a scalar. 
            Select Case dataType
                'There does not appear to be a clean way to directly swap between Int8 and uInt8 types in .NET
                'uInt16 and Int16 just take 2 bytes - BitConverter only offers Int16 directly, so
                'others are constructed from that.
                Case TCanType.S8 : Return BitConverter.ToInt16(BitConverter.GetBytes(CInt(sdoData(0)) << 8), 0) >> 8
                Case TCanType.U8 : Return sdoData(0)
                Case TCanType.S16 : Return BitConverter.ToInt16(sdoData, 0)
                ' The hex round trip reinterprets the signed bits as unsigned. Bytes FF FF
                ' read as Int16 -1 give "FFFF", which becomes 65535. U32 and U64 below work
                ' the same way over 8 and 16 hex digits.
                Case TCanType.U16 : Return Convert.ToUInt16(BitConverter.ToInt16(sdoData, 0).ToString("X"), 16)
                Case TCanType.S32 : Return BitConverter.ToInt32(sdoData, 0)
                Case TCanType.U32 : Return Convert.ToUInt32(BitConverter.ToInt32(sdoData, 0).ToString("X"), 16)
                Case TCanType.S64 : Return BitConverter.ToInt64(sdoData, 0)
                Case TCanType.U64 : Return Convert.ToUInt64(BitConverter.ToInt64(sdoData, 0).ToString("X"), 16)

                Case TCanType.F32 : Return BitConverter.ToSingle(sdoData, 0)
                Case TCanType.F64 : Return BitConverter.ToDouble(sdoData, 0)

                Case TCanType.STR
                    strData = UTF8Enc.GetString(sdoData)
                    'strData should be null-terminated, so truncate the bytes 0f strData at the 1st null
                    If strData.Contains(ControlChars.NullChar) Then
                        ' Without a NUL the whole buffer becomes the string, including any
                        ' unused trailing bytes.
                        strData = strData.Substring(0, strData.IndexOf(ControlChars.NullChar))
                    End If
                    Return strData
                Case TCanType.unknown, TCanType.Bin
                    ' The returned array already has the offset, trimming and reversal
                    ' applied.
                    Return sdoData
                Case Else
                    Return Nothing
            End Select

        Catch ex As Exception
            Throw New CANException(String.Format("ByteArrayToData returned error: {0}", ex.Message))
        End Try
    End Function

    Private Function DataToByteArray(ByVal data As Object, ByVal dataType As TCanType) As Byte()
        Select Case dataType
            Case TCanType.U8
                ' GetBytes on the Short is little-endian on Windows, so element 0 is the low
                ' byte. Values outside 0 to 255 throw OverflowException in CByte.
                Return New Byte() {BitConverter.GetBytes(CShort(CByte(data)))(0)}
            Case TCanType.S8
                ' For example, -1 becomes Short -1, whose bytes are FF FF, giving the single
                ' byte 0xFF.
                Return New Byte() {BitConverter.GetBytes(CShort(CSByte(data)))(0)}
            Case TCanType.U16
                Return BitConverter.GetBytes(CUShort(data))
            Case TCanType.S16
                Return BitConverter.GetBytes(CShort(data))
            Case TCanType.U32
                Return BitConverter.GetBytes(CUInt(data))
            Case TCanType.S32
                Return BitConverter.GetBytes(CInt(data))
            Case TCanType.U64
                Return BitConverter.GetBytes(CULng(data))
            Case TCanType.S64
                Return BitConverter.GetBytes(CLng(data))
            Case TCanType.F32
                Return BitConverter.GetBytes(CSng(data))
            Case TCanType.F64
                Return BitConverter.GetBytes(CDbl(data))
            Case TCanType.STR
                ' No terminating NUL is appended.
                Return UTF8Enc.GetBytes(CStr(data))
            Case Else
                ' Bin and unknown values must already be Byte(); any other type fails the
                ' cast.
                Return CType(data, Byte())
        End Select
    End Function

    Public Function BuildSDO(ByVal nodeID As Long, ByVal sdIndex As Long, ByVal sdSubIndex As Long, ByVal valType As TCanType) As SDO_Object
        ' SDO_Object is filled field by field without New, so it is a structure and is
        ' returned by value.
        Dim sdoObj As SDO_Object
        sdoObj.nodeID = nodeID
        sdoObj.sdIndex = sdIndex
        sdoObj.sdSubIndex = sdSubIndex
        sdoObj.valType = valType
        Return sdoObj
    End Function

    '############ Write SDO ############
    Public Overridable Sub WriteSDO(ByVal nodeID As Integer,
                                     ByVal sdIndex As Integer, ByVal sdSubIndex As Integer,
                                     ByVal value As Object, ByVal valType As TCanType)
        Dim numberOfBytes As Integer
        Dim writeSuccess As Integer, i As Integer
        Dim sdoCANOpenData() As Byte
        Dim caOpenErr As UInt32 = 0
        Dim strErrMsg As String
        Dim CANOpenException As CANException


        sdoCANOpenData = DataToByteArray(value, valType)
        numberOfBytes = sdoCANOpenData.Length
        ' Longer data is cut silently. ReDim Preserve with an upper bound of 239 keeps exactly
        ' 240 bytes.
        If numberOfBytes > 240 Then
            ReDim Preserve sdoCANOpenData(239)
            numberOfBytes = 240
        End If

        ' An empty string or empty array gives 0 bytes, so nothing is sent and no error is
        ' raised.
        If numberOfBytes > 0 Then
            ' Receives the 4-byte abort code, which is decoded as U32 on every attempt.
            Dim CANOpenErr() As Byte = New Byte() {0, 0, 0, 0}
            'Same for everything
            AddNode(nodeID)                                 'Make sure that node is added prior to SDO Access
            Dim varWrapper As Object = New VariantWrapper(sdoCANOpenData)

            'Success of writeSuccess tested in error print loop
            For i = 1 To numAttempts
                ' This hook runs before and after each blocking driver call, so the caller can
                ' process its own events during retries.
                If MyDoEventsMethod IsNot Nothing Then MyDoEventsMethod()
                writeSuccess = CANCOMM.QD_WriteSDO(BrdHandle, nodeID, CC_SDO_Num, sdIndex, sdSubIndex,
                                                   numberOfBytes, sdoCANOpenData, CANOpenErr)
                caOpenErr = ByteArrayToData(CANOpenErr, TCanType.U32)
                If MyDoEventsMethod IsNot Nothing Then MyDoEventsMethod()
                If writeSuccess = 0 Then Exit For
                'Error and not retry case
                strErrMsg = ErrorString(writeSuccess)
                If bRetry Then
                    If i < numAttempts Then
                        ' Retryable failures pause one second before the next attempt.
                        strErrMsg = " - retrying..." : Wait(1)
                    ElseIf numAttempts > 1 Then
                        strErrMsg = " - giving up!"
                    Else
                        strErrMsg = ""
                    End If
                Else                                            'We got an error, but it should not be repeated
                    strErrMsg = ""
                    ' Setting the For variable ends the loop after this pass and makes the i =
                    ' numAttempts test below throw immediately.
                    i = numAttempts 'Force a timeout / give up case out; there is no retry 
                End If

                Dim formattedStr As String

                ' Binary values are left out of the message because formatting an array prints
                ' only its type name.
                If valType = TCanType.Bin Then
                    formattedStr =
                        String.Format(
                            "WriteSDO returned error ""{0}"" while writing binary data as {1} to {2}: 0x{3}, 0x{4}{5}",
                            ErrorString(caOpenErr), valType.ToString, nodeID, Hex(sdIndex), Hex(sdSubIndex),
                            strErrMsg)
                Else
                    formattedStr =
                        String.Format(
                            "WriteSDO returned error ""{0}"" while writing ""{1}"" as {2} to {3}: 0x{4}, 0x{5}{6}",
                            ErrorString(caOpenErr), value, valType.ToString, nodeID, Hex(sdIndex),
                            Hex(sdSubIndex), strErrMsg)
                End If

                If i = numAttempts Then
                    CANOpenException = New CANException(formattedStr)
                    ' CANError holds the driver return code and SDOError holds the abort code.
                    CANOpenException.Data.Add("CANError", writeSuccess)
                    CANOpenException.Data.Add("SDOError", caOpenErr)
                    Throw CANOpenException
                End If
            Next i
        End If
    End Sub

    ' Assumes numAttempts has been set appropriately
    Public Sub WriteSDO_Obj(ByVal sdoObj As SDO_Object,
                                     ByVal value As Object)
        WriteSDO(CInt(sdoObj.nodeID), CInt(sdoObj.sdIndex), CInt(sdoObj.sdSubIndex), value, sdoObj.valType)
    End Sub

    '############ Read SDO ############
    Public Overridable Function ReadSDO(ByVal nodeID As Long,
                             ByVal sdIndex As Long, ByVal sdSubIndex As Long,
                             ByVal valType As TCanType, Optional ByVal offset As Byte = 0) As Object
        Dim numberOfBytes As Integer
        Dim readSuccess As Integer
        ' 256 bytes is the most the driver can return; the Resize below trims the array to the
        ' count it reports once a read succeeds.
        Dim sdoData() As Byte = New Byte(255) {}
        Dim sdoCANOpenData() As Byte
        Dim caOpenErr As Integer = 0
        Dim i As Integer
        Dim strErrMsg As String
        Dim CANOpenException As CANException
        sdoCANOpenData = New Byte() {0, 0, 0, 0}


        AddNode(CInt(nodeID))                                 'Make sure that node is added prior to SDO Access
        For i = 1 To numAttempts
            If MyDoEventsMethod IsNot Nothing Then MyDoEventsMethod()
            readSuccess = CANCOMM.QD_ReadSDO(
                BrdHandle,
                CByte(nodeID),
                CC_SDO_Num,
                sdIndex,
                sdSubIndex,
                numberOfBytes,
                sdoData,
                sdoCANOpenData
                )              'No attempt is made to clean up numberOfBytes by doing bit shift
            caOpenErr = ByteArrayToData(sdoCANOpenData, TCanType.U32)
            If readSuccess = 0 Then Array.Resize(sdoData, numberOfBytes)

            If MyDoEventsMethod IsNot Nothing Then MyDoEventsMethod()
            If readSuccess = 0 Then Exit For                    'No error; bail out of fixed N retry loop
            'Got an error.  If it should be repeated and you have more attempts, do so here
            strErrMsg = ErrorString(readSuccess)
            If bRetry Then
                If i < numAttempts Then
                    strErrMsg = " - retrying..." : Wait(1)
                ElseIf numAttempts > 1 Then
                    strErrMsg = " - giving up!"
                Else
                    strErrMsg = ""
                End If
            Else                                            'We got an error, but it should not be repeated
                strErrMsg = ""
                ' Setting the For variable ends the loop after this pass and makes the test
                ' below throw immediately.
                i = numAttempts 'Force a timeout / give up case out; there is no retry 
            End If
            'Error message formatting
            Dim formattedStr As String = String.Format("ReadSDO returned error ""{0}"" while reading {1}: 0x{2}, 0x{3}{4}", ErrorString(caOpenErr, True), nodeID, Hex(sdIndex), Hex(sdSubIndex), strErrMsg)
            If i = numAttempts Then
                CANOpenException = New CANException(formattedStr)
                CANOpenException.Data.Add("CANError", readSuccess)
                CANOpenException.Data.Add("SDOError", caOpenErr)
                Throw CANOpenException
            End If
        Next i

        ' Convert data to proper type

        ReadSDO = ByteArrayToData(sdoData, valType, offset)

    End Function

    Public Function ReadSDO_Obj(ByVal sdoObj As SDO_Object) As Object
        ' The offset is not passed, so conversion always starts at byte 0.
        Return ReadSDO(sdoObj.nodeID, sdoObj.sdIndex, sdoObj.sdSubIndex, sdoObj.valType)
    End Function

    Public Overridable Sub SetPreOperational(ByVal nodeID As Long)
        Dim err As Integer
        err = CANCOMM.QD_SetPreOperational(CUShort(BrdHandle), CByte(nodeID))
        If err <> 0 Then
            Dim errException As CANException
            errException =
                New CANException(String.Format("Error in SetPreOperational({0})", nodeID))
            errException.Data.Add("CANError", err)
            Throw errException
        End If
    End Sub

    Public Overridable Sub SetOperational(ByVal nodeID As Long)
        Dim err As Integer
        err = CANCOMM.QD_SetOperational(CUShort(BrdHandle), CByte(nodeID))
        If err <> 0 Then
            Dim errException As CANException
            errException = New CANException(String.Format("Error in SetOperational({0})", nodeID))
            errException.Data.Add("CANError", err)
            Throw errException
        End If
    End Sub

    'Callback references must be maintained by the caller - they aren't retained here.
    'A simple way is to promote the scope of the callback definitions to be the same or larger than this instance.
    ' A cleaner way is to maintain a reference to the callback function on the caller, along with this instance.
    Private iRxPDOCallback, iEmergencyCallback, iNetEventCallback, iSynchCallback As COP_t_EventCallback
    Public Overridable Sub DefineCallbacks(ByRef RxPDOCallback As COP_t_EventCallback,
                    ByRef EmergencyCallback As COP_t_EventCallback, ByRef NetEventCallback As COP_t_EventCallback,
                    ByRef SynchCallback As COP_t_EventCallback)

        Dim err As Integer
        iRxPDOCallback = RxPDOCallback
        iEmergencyCallback = EmergencyCallback
        iNetEventCallback = NetEventCallback
        iSynchCallback = SynchCallback

        err = CANCOMM.QD_DefineCallbacks(BrdHandle, RxPDOCallback, EmergencyCallback, NetEventCallback, SynchCallback)
        If err <> 0 Then
            Dim errException As CANException
            ' Return codes outside CANCOMMReturnCode map to "Unknown CANComm error".
            errException = New CANException("Error defining callbacks: " & CANCommErrorString(CShort(err)))
            errException.Data.Add("CANError", err)
            Throw errException
        End If

    End Sub

    Public Overridable Sub CreatePDO(ByVal nodeID As Byte, ByVal pdoNumber As Byte, ByVal pdoType As CANCOMMPDOType,
                                     ByVal mode As CANCOMMPDOSyncType, ByVal length As UInt16,
                                     ByVal prio As UInt16, ByVal COP_ID As UInt16, ByVal inhibitTime As UInt16)
        Dim err As Integer
        err = CANCOMM.QD_CreatePDO(BrdHandle, nodeID, pdoNumber, pdoType, mode, length, prio, COP_ID, inhibitTime)
        If err <> 0 Then
            Dim errException As CANException
            errException = New CANException("Error creating PDO: " & CANCommErrorString(CShort(err)))
            errException.Data.Add("CANError", err)
            Throw errException
        End If
    End Sub

    'Reads the next item in the queue - doesn't use an interrupt ...
    'If you start using Interrupt callbacks (defined above), this kind of purpose is no longer required.
    Public Overridable Function ReadPDOEx(ByRef data As PDOData) As Short

        ReadPDOEx = CANCOMM.QD_ReadPDOEx(BrdHandle, data.nodeID, data.pdoNum, data.length, data.byteData, data.TimeStamp)
        If ReadPDOEx = 0 Then
            ' fresh is only ever set here, never cleared, so the caller must reset it before
            ' polling again.
            data.fresh = True
        End If
    End Function

    Public Overridable Function GetEmergencyObj(ByRef emcy As EmergencyReader.Emergency) As Short
        Dim err As Short
        Dim emcyData(255) As Byte
        Dim dlc As UInt16
        Dim errorRegister As Byte

        err = CANCOMM.QD_GetEmergencyObj(BrdHandle, emcy.NodeID, dlc, errorRegister, emcyData)
        ' The timestamp is read from the driver after the call, even when err is nonzero.
        emcy.TimeStamp = CANCOMM.QD_TimeStamp()
        If err = 0 Then
            ' A zero value means an add-node event rather than an emergency. Resetting emcy
            ' discards the node ID and timestamp set above.
            If errorRegister = 0 Then
                'This is an add node event, implies the node is active
                emcy = Nothing
            Else
                EmergencyReader.ParseEmergency(emcy.NodeID, errorRegister, emcyData, False, emcy)
                emcy.Source = "E"
            End If
        End If

        Return err

    End Function

    Public Function GetValueFromDomain(ByVal sdoData() As Byte,
                                       ByVal startOffset As Integer,
                                       ByVal valType As TCanType,
                                       Optional ByVal length As Integer = 0,
                                       Optional ByVal swapBytes As Boolean = False) As Object
        'Length may be required if size is unknown, like for TCanType.STR or TCanType.Bin

        Dim typeLengthOffset As Integer  'Length of datatype in sdoData[]
        typeLengthOffset = LengthOfCANType(valType)
        ' length is used only for variable-length types; fixed types always use their own
        ' size.
        If typeLengthOffset = 0 And length > 0 Then typeLengthOffset = length
        If startOffset + typeLengthOffset > sdoData.Length Then
            Throw New CANException(String.Format("GetValueFromDomain returned error: reading past end of data (offset: {0}, length: {1}, source data length: {2})", startOffset, typeLengthOffset, sdoData.Length))
        End If
        If LengthOfCANType(valType) = 0 And length > 0 Then
            'Pare down the source data length to (probably) get the right type conversion if you are assuming a length
            ReDim Preserve sdoData(startOffset + typeLengthOffset - 1)
        End If
        Return ByteArrayToData(sdoData, valType, startOffset, swapBytes)
    End Function

    Public Function ConvertDomainToStructure(ByVal sdoData() As Byte, ByVal structType As Type) As Object
        'Use this function to construct settings structures from the hardware's data domains.
        'structType is the name of the structure to overlay on sdoData
        'You must include the content in the StructLayout attribute line - "<StructLayout(LayoutKind.Sequential)>", _
        'OR "<StructLayout(LayoutKind.Explicit)>, _
        'when defining the structure to get the proper layout size from the call to Marshal.SizeOf() below.
        'Multi-byte order should be swapped if needed before this is called
        Dim structPtr As IntPtr

        If structType.StructLayoutAttribute.Value = LayoutKind.Auto Then
            Throw New CANException(String.Format("ConvertDomainToStructure returned error: structure declaration for {0} is using <StructLayout(LayoutKind.Auto)> rather than <StructLayout(LayoutKind.Sequential)> or <StructLayout(LayoutKind.Explicit)>", structType.Name))
        End If
        ' Bytes beyond the structure size are copied but ignored. Activator.CreateInstance
        ' needs a parameterless constructor for structType.
        If sdoData.Length < Marshal.SizeOf(Activator.CreateInstance(structType)) Then
            Throw New CANException(String.Format("ConvertDomainToStructure returned error: domain too short ({0} bytes) for selected structure ({1}, {2} bytes)", sdoData.Length, structType.Name, Marshal.SizeOf(Activator.CreateInstance(structType))))
        End If

        ConvertDomainToStructure = Nothing
        Try
            structPtr = Marshal.AllocHGlobal(sdoData.Length)
            Marshal.Copy(sdoData, 0, structPtr, sdoData.Length)
            ' No byte swapping happens here, so multi-byte fields are read in machine order.
            ConvertDomainToStructure = Marshal.PtrToStructure(structPtr, structType)
        Catch ex As Exception
            Throw New CANException(String.Format("ConvertDomainToStructure returned error: {0}", ex.Message))
        Finally
            ' If AllocHGlobal failed, structPtr is still IntPtr.Zero, and freeing it does
            ' nothing.
            Marshal.FreeHGlobal(structPtr)
        End Try
    End Function

    Public Function ConvertDomainToArray(ByVal sdoData() As Byte, ByVal elementType As Type) As Object
        'Use this function to construct settings arrays from the hardware's data domains.
        'elementType is the type of the array elements; its size is taken from Marshal.SizeOf
        'Will throw a CANException 
        Dim tempArray As System.Array

        ' Example: 12 bytes of Int32 give 3 elements, while 10 bytes throw. An empty domain
        ' gives a zero-length array.
        If sdoData.Length Mod Marshal.SizeOf(Activator.CreateInstance(elementType)) > 0 Then
            Throw New CANException(String.Format("ConvertDomainToArray returned error: domain size ({0} bytes) not an integer multiple of the specified element size ({1}, {2} bytes)", sdoData.Length, elementType.Name, Marshal.SizeOf(Activator.CreateInstance(elementType))))
        End If
        tempArray = Array.CreateInstance(elementType, CInt(sdoData.Length / Marshal.SizeOf(Activator.CreateInstance(elementType))))
        Try
            ' BlockCopy accepts only arrays of primitive types; other element types throw and
            ' are wrapped below.
            System.Buffer.BlockCopy(sdoData, 0, tempArray, 0, sdoData.Length)
        Catch ex As Exception
            Throw New CANException(String.Format("ConvertDomainToArray returned error: {0}", ex.Message))
        End Try

        Return tempArray

    End Function

    Public Function DateTimeFromQDTimeStamp(ByVal TimeStamp As Double) As Date
        ' Returns the DateTime of the provided Quick Connect hardware timestamp value
        Return QD_TIME_ORIGIN.AddSeconds(TimeStamp)
    End Function

    Private Class SimulatingQDCan
        Inherits QdCan
        Public Sub New()
            MyBase.New()
            ' Nested classes can set the outer class's private field, so IsSimulating reports
            ' True only for this type.
            iIsSimulating = True
        End Sub

        Public Overrides Function TestNode(NodeID As Integer) As Boolean
            Return True
        End Function

        Public Overrides Function ReadSDO(nodeID As Long, sdIndex As Long, sdSubIndex As Long, valType As TCanType, Optional offset As Byte = 0) As Object
            Dim rv As Object

            Select Case valType
                Case TCanType.S8, TCanType.S16, TCanType.S32, TCanType.S64,
                     TCanType.U8, TCanType.U16, TCanType.U32, TCanType.U64,
                     TCanType.F32, TCanType.F64
                    ' Every numeric type returns a boxed Integer 0, not the type the real
                    ' ReadSDO returns for that type. offset is ignored.
                    rv = 0
                Case TCanType.unknown, TCanType.Bin
                    rv = New Byte() {0}
                Case TCanType.STR
                    rv = ""
                Case Else
                    rv = "Unexpected data type for SDORead"

            End Select
            ReadSDO = rv
        End Function

        Public Overrides Sub WriteSDO(nodeID As Integer, sdIndex As Integer, sdSubIndex As Integer, value As Object, valType As TCanType)
            ' Do nothing
        End Sub

        Public Overrides Sub SetPreOperational(nodeID As Long)

        End Sub

        Public Overrides Sub SetOperational(nodeID As Long)
            ' Do nothing
        End Sub

        Public Overrides Sub DefineCallbacks(ByRef RxPDOCallback As COP_t_EventCallback, ByRef EmergencyCallback As COP_t_EventCallback, ByRef NetEventCallback As COP_t_EventCallback, ByRef SynchCallback As COP_t_EventCallback)
            ' Do nothing
        End Sub

        Public Overrides Sub CreatePDO(nodeID As Byte, pdoNumber As Byte, pdoType As CANCOMMPDOType, mode As CANCOMMPDOSyncType, length As UShort, prio As UShort, COP_ID As UShort, inhibitTime As UShort)
            ' Do nothing
        End Sub

        Public Overrides Function ReadPDOEx(ByRef data As PDOData) As Short
            ' Do nothing, return success
            Return 0
        End Function
    End Class
End Class

''' <summary>
''' Data may hold "CANError", the driver return code, and "SDOError", the abort code. Node and
''' mode errors set only CANError, and wrapped conversion errors set neither.
''' </summary>
Public Class CANException
    Inherits ApplicationException
    Public Sub New(ByVal messageValue As String)
        MyBase.New(messageValue)
    End Sub

End Class
