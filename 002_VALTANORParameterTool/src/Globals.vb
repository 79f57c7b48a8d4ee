' Reads and writes named configuration parameters of four subsystem client DLLs (SEM, AFM, Chamber
' and EDX) through P/Invoke. A NamedParameter keeps the component, the key and the upper-cased
' type code (BOL, FLT, INT, U32 or STR) given at construction, plus a default converted from text
' to that type. SetValue packs the value into bytes with a numeric type code and hands them to the
' component's SetConfigParameter export. GetValue sizes a buffer (asking the DLL first for
' strings), calls GetConfigParameter, checks the type the DLL reports against the requested one
' and unpacks the bytes, falling back to the default or "---" on failure. Both return the DLL
' status, or a local SMStatusCodes value for empty or unknown type codes and a missing DLL.
Imports System.Runtime.InteropServices

Friend Class NamedParameter
    ''' <summary>
    ''' One encoder serves both directions: SetNamedItem encodes strings with it and GetNamedItem
    ''' decodes them.
    ''' </summary>
    Private UTF8Enc As New System.Text.UTF8Encoding
    ''' <summary>
    ''' These four values are set only in the constructor; _dataType is stored upper-cased and
    ''' _defaultValue already converted to that type.
    ''' </summary>
    ReadOnly Property _component As String
    ReadOnly Property _key As String
    ReadOnly Property _dataType As String
    ReadOnly Property _defaultValue As Object
    ''' <summary>
    ''' These integers are the status codes that the client DLLs return, so reordering members
    ''' changes how their results are read.
    ''' </summary>
    Public Enum SMStatusCodes As Integer
        VI_SUCCESS = 0
        VI_FAIL
        VI_INVALID_PARAMETER
        VI_STATE_ENGINE_NOT_RUNNING
        VI_UNABLE_TO_START
        VI_UNHANDLED_EXCEPTION
        VI_NOT_READY
        VI_INPUT_PAR_OUT_OF_RANGE
        VI_COMM_LAYER_ERROR
        VI_PARTIAL_FRAME
        VI_ACCESS_DENIED
        VI_NUM_ERRORS
    End Enum

    ''' <summary>
    ''' Numeric type codes passed as par_type. GetNamedItem compares the code the DLL writes back
    ''' against these, so they must match the DLL's numbering.
    ''' </summary>
    Private Enum SMDataTypes As Integer
        var_bool_type = 0
        var_dbl_type
        var_lng_type
        var_str_type
    End Enum

    ''' <summary>
    ''' Each client DLL exports the same three calls, with a name prefix for its subsystem. Under
    ''' DllImport's default ANSI marshaling the name goes out as a narrow C string, and the In/Out
    ''' byte array is copied to native code and back.
    ''' </summary>
    <DllImport("SEMClient.dll", EntryPoint:="fnSEMCtrl_GetConfigParameter", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function fnSEMCtrl_GetConfigParameter(ByVal name As String, ByRef par_type As Integer, <[In], Out> ByVal buffer() As Byte, ByVal buffer_length As Integer) As Integer
    End Function

    <DllImport("SEMClient.dll", EntryPoint:="fnSEMCtrl_GetConfigParameterSize", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function fnSEMCtrl_GetConfigParameterSize(ByVal name As String, ByRef par_type As Integer, ByRef size As Integer) As Integer
    End Function

    <DllImport("SEMClient.dll", EntryPoint:="fnSEMCtrl_SetConfigParameter", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function fnSEMCtrl_SetConfigParameter(ByVal name As String, ByVal par_type As Integer, <[In], Out> ByVal buffer() As Byte, ByVal buffer_length As Integer) As Integer
    End Function

    <DllImport("AFMClient.dll", EntryPoint:="fnAFMCtrl_GetConfigParameter", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function fnAFMCtrl_GetConfigParameter(ByVal name As String, ByRef par_type As Integer, <[In], Out> ByVal buffer() As Byte, ByVal buffer_length As Integer) As Integer
    End Function

    <DllImport("AFMClient.dll", EntryPoint:="fnAFMCtrl_GetConfigParameterSize", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function fnAFMCtrl_GetConfigParameterSize(ByVal name As String, ByRef par_type As Integer, ByRef size As Integer) As Integer
    End Function

    <DllImport("AFMClient.dll", EntryPoint:="fnAFMCtrl_SetConfigParameter", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function fnAFMCtrl_SetConfigParameter(ByVal name As String, ByVal par_type As Integer, <[In], Out> ByVal buffer() As Byte, ByVal buffer_length As Integer) As Integer
    End Function

    <DllImport("ChamberClient.dll", EntryPoint:="fnChamberCtrl_GetConfigParameter", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function fnChamberCtrl_GetConfigParameter(ByVal name As String, ByRef par_type As Integer, <[In], Out> ByVal buffer() As Byte, ByVal buffer_length As Integer) As Integer
    End Function

    <DllImport("ChamberClient.dll", EntryPoint:="fnChamberCtrl_GetConfigParameterSize", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function fnChamberCtrl_GetConfigParameterSize(ByVal name As String, ByRef par_type As Integer, ByRef size As Integer) As Integer
    End Function

    <DllImport("ChamberClient.dll", EntryPoint:="fnChamberCtrl_SetConfigParameter", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function fnChamberCtrl_SetConfigParameter(ByVal name As String, ByVal par_type As Integer, <[In], Out> ByVal buffer() As Byte, ByVal buffer_length As Integer) As Integer
    End Function

    <DllImport("EDXClient.dll", EntryPoint:="fnEDXCtrl_GetConfigParameter", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function fnEDXCtrl_GetConfigParameter(ByVal name As String, ByRef par_type As Integer, <[In], Out> ByVal buffer() As Byte, ByVal buffer_length As Integer) As Integer
    End Function

    <DllImport("EDXClient.dll", EntryPoint:="fnEDXCtrl_GetConfigParameterSize", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function fnEDXCtrl_GetConfigParameterSize(ByVal name As String, ByRef par_type As Integer, ByRef size As Integer) As Integer
    End Function

    <DllImport("EDXClient.dll", EntryPoint:="fnEDXCtrl_SetConfigParameter", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function fnEDXCtrl_SetConfigParameter(ByVal name As String, ByVal par_type As Integer, <[In], Out> ByVal buffer() As Byte, ByVal buffer_length As Integer) As Integer
    End Function

    Private Function SetNamedItem(ByVal subSystem As String, ByVal itemName As String, ByVal parTypeString As String, ByVal value As Object) As Integer
        ' Starts as a 1024-byte buffer, but the FLT, INT, U32 and STR cases replace it with an
        ' array of exactly the packed size.
        Dim par_value_data(1023) As Byte
        Dim status As Integer
        Dim data_type As Integer
        Dim data_length As Integer

        ' An empty type code skips the DLL entirely and still reports success.
        If parTypeString.Equals("") Then
            Return SMStatusCodes.VI_SUCCESS
        Else
            Select Case parTypeString.ToUpper
                Case "BOL"
                    data_type = SMDataTypes.var_bool_type
                    ' CBool maps any nonzero number to True, and True is sent as the single byte
                    ' 1.
                    par_value_data(0) = If(CBool(value), 1, 0)
                    data_length = 1
                Case "FLT"
                    data_type = SMDataTypes.var_dbl_type
                    ' BitConverter uses the machine's byte order, so the DLL receives the double
                    ' in native layout.
                    par_value_data = BitConverter.GetBytes(CDbl(value))
                    data_length = 8
                Case "INT", "U32"
                    data_type = SMDataTypes.var_lng_type
                    ' CInt and CUInt round half to even (2.5 becomes 2) and throw
                    ' OverflowException outside the Int32 or UInt32 range. Both give 4 bytes.
                    par_value_data = If(parTypeString.ToUpper.Equals("U32"), BitConverter.GetBytes(CUInt(value)), BitConverter.GetBytes(CInt(value)))
                    data_length = 4
                Case "STR"
                    data_type = SMDataTypes.var_str_type
                    ' For STR the UTF-8 bytes get one extra trailing zero so the DLL sees a C
                    ' string. For example, "abc" gives 3 bytes, ReDim Preserve to upper bound 3
                    ' makes 4, and the last becomes 0, so data_length is 4.
                    par_value_data = UTF8Enc.GetBytes(value)
                    ReDim Preserve par_value_data(par_value_data.Length)
                    par_value_data(par_value_data.Length - 1) = 0
                    data_length = par_value_data.Length
                ' Conversions above run outside the Try, so a value that CBool, CDbl, CInt or
                ' CUInt cannot convert throws to the caller rather than returning a status.
                Case Else
                    Return SMStatusCodes.VI_INPUT_PAR_OUT_OF_RANGE
            End Select
        End If

        'Call the sub-system function for the specified component
        Try
            ' subSystem is matched as given and is not upper-cased like the type code. For a name
            ' matching none of the cases no DLL is called and status keeps its initial 0, which is
            ' VI_SUCCESS.
            Select Case subSystem
                Case "SEM"
                    status = fnSEMCtrl_SetConfigParameter(itemName, data_type, par_value_data, data_length)
                Case "AFM"
                    status = fnAFMCtrl_SetConfigParameter(itemName, data_type, par_value_data, data_length)
                Case "Chamber"
                    status = fnChamberCtrl_SetConfigParameter(itemName, data_type, par_value_data, data_length)
                Case "EDX"
                    status = fnEDXCtrl_SetConfigParameter(itemName, data_type, par_value_data, data_length)
                Case Else
                    'Don't do anything
            End Select
        Catch ex As DllNotFoundException
            ' The file name in the message is built from subSystem, matching the DllImport names
            ' for the four known subsystems.
            MsgBox(String.Format("{0}Client.dll not found - please make sure that it is in the same directory as the application.", subSystem), MsgBoxStyle.Critical, "Client DLL Not Found")
            status = SMStatusCodes.VI_UNHANDLED_EXCEPTION
            Return status
        End Try
        Return status
    End Function

    Private Function GetNamedItem(ByVal subSystem As String, ByVal itemName As String, ByVal parTypeString As String, ByRef value As Object, Optional ByVal defaultValue As Object = Nothing) As Integer
        Dim par_value_data() As Byte
        Dim status As Integer
        Dim data_length As Integer
        Dim data_type As Integer

        If parTypeString.Equals("") Then
            Return SMStatusCodes.VI_SUCCESS
        Else
            Select Case parTypeString.ToUpper
                Case "BOL"
                    ' ReDim takes an upper bound, so (0) gives one byte and (7) gives the eight
                    ' bytes a double needs.
                    ReDim par_value_data(0)
                Case "INT", "U32"
                    ReDim par_value_data(4)
                Case "FLT"
                    ReDim par_value_data(7)
                Case "STR"
                    ' For strings the DLL reports the needed byte count through data_length and
                    ' the stored type through data_type before any data is read.
                    data_length = 0
                    'First Get the buffer size
                    Try
                        Select Case subSystem
                            Case "SEM"
                                status = fnSEMCtrl_GetConfigParameterSize(itemName, data_type, data_length)
                            Case "AFM"
                                status = fnAFMCtrl_GetConfigParameterSize(itemName, data_type, data_length)
                            Case "Chamber"
                                status = fnChamberCtrl_GetConfigParameterSize(itemName, data_type, data_length)
                            Case "EDX"
                                status = fnEDXCtrl_GetConfigParameterSize(itemName, data_type, data_length)
                        End Select
                    Catch ex As DllNotFoundException
                        MsgBox(String.Format("{0}Client.dll not found - please make sure that it is in the same directory as the application.", subSystem), MsgBoxStyle.Critical, "Client DLL Not Found")
                        status = SMStatusCodes.VI_UNHANDLED_EXCEPTION
                        Return status
                    End Try
                    ' VI_FAIL from the size query puts the default, or "---", into value before
                    ' returning.
                    If status = SMStatusCodes.VI_FAIL Then
                        value = If(IsNothing(defaultValue), "---", defaultValue)
                    End If
                    If status <> SMStatusCodes.VI_SUCCESS Then
                        Return status
                    Else
                        ' The buffer gets exactly the reported size. For example, a size of 6
                        ' gives indices 0 to 5.
                        ReDim par_value_data(0 To data_length - 1)
                    End If
                Case Else
                    Return SMStatusCodes.VI_INPUT_PAR_OUT_OF_RANGE
            End Select
        End If

        'Call the sub-system function for the specified component
        Try
            Select Case subSystem
                Case "SEM"
                    ' data_type goes by reference. For non-string types it starts at 0, and the
                    ' DLL overwrites it with the type of the stored parameter, which the checks
                    ' below rely on.
                    status = fnSEMCtrl_GetConfigParameter(itemName, data_type, par_value_data, par_value_data.Length)
                Case "AFM"
                    status = fnAFMCtrl_GetConfigParameter(itemName, data_type, par_value_data, par_value_data.Length)
                Case "Chamber"
                    status = fnChamberCtrl_GetConfigParameter(itemName, data_type, par_value_data, par_value_data.Length)
                Case "EDX"
                    status = fnEDXCtrl_GetConfigParameter(itemName, data_type, par_value_data, par_value_data.Length)
            End Select
        Catch ex As DllNotFoundException
            MsgBox(String.Format("{0}Client.dll not found - please make sure that it is in the same directory as the application.", subSystem), MsgBoxStyle.Critical, "Client DLL Not Found")
            status = SMStatusCodes.VI_UNHANDLED_EXCEPTION
            Return status
        End Try

        ' Each branch first checks that the DLL's type code agrees with the requested type code.
        ' On a mismatch it returns VI_FAIL and leaves value as the caller passed it.
        If status = SMStatusCodes.VI_SUCCESS Then
            Select Case data_type
                Case SMDataTypes.var_bool_type
                    If Not parTypeString.ToUpper.Equals("BOL") Then Return SMStatusCodes.VI_FAIL
                    ' Only a byte equal to 1 reads as True; any other value reads as False.
                    value = (par_value_data(0) = 1)
                Case SMDataTypes.var_dbl_type
                    If Not parTypeString.ToUpper.Equals("FLT") Then Return SMStatusCodes.VI_FAIL
                    value = BitConverter.ToDouble(par_value_data, 0)
                Case SMDataTypes.var_lng_type
                    If Not (parTypeString.ToUpper.Equals("INT") OrElse parTypeString.ToUpper.Equals("U32")) Then Return SMStatusCodes.VI_FAIL
                    ' CObj keeps the two If branches from being widened to a common type (Long),
                    ' so value holds a boxed UInt32 for U32 and an Int32 for INT.
                    value = If(parTypeString.ToUpper.Equals("U32"), CObj(BitConverter.ToUInt32(par_value_data, 0)), BitConverter.ToInt32(par_value_data, 0))
                Case SMDataTypes.var_str_type
                    Dim val As String
                    If Not parTypeString.ToUpper.Equals("STR") Then Return SMStatusCodes.VI_FAIL
                    ' The buffer may hold padding after the string, so the text is cut at the
                    ' first NUL. For example, bytes for "ab", 0, 0 give "ab".
                    val = UTF8Enc.GetString(par_value_data)
                    If val.Contains(Chr(0)) Then
                        val = val.Substring(0, val.IndexOf(Chr(0)))
                    End If
                    value = val
                ' For an unrecognised type code from the DLL, value is left unchanged and the
                ' success status is still returned.
                Case Else
                    'Don't know what to do here.
            End Select
        Else
            'Use the defaultValue if provided for VI_INVALID_PARAMETER, otherwise show "---"
            If status = SMStatusCodes.VI_INVALID_PARAMETER AndAlso Not IsNothing(defaultValue) Then
                value = defaultValue
            Else
                ' Outside the string size query, VI_FAIL also lands here and shows "---" even
                ' when a default exists.
                value = "---"
            End If
        End If
        Return status
    End Function


    ''' <summary>
    ''' _dataType must be assigned before StringValueToObject runs, because that conversion chooses
    ''' its target type from it. For example, New("SEM", key, "flt", "2.5") stores "FLT" and a
    ''' Double default of 2.5.
    ''' </summary>
    Sub New(ByVal component As String, ByVal keyName As String, ByVal dataType As String, Optional ByVal defaultValue As Object = Nothing)
        _component = component
        _key = keyName
        _dataType = dataType.ToUpper
        ' A null or empty default stays as it is. An empty string is not Nothing, so GetNamedItem
        ' treats it as a real default instead of falling back to "---".
        _defaultValue = StringValueToObject(defaultValue)
        read_only = False       'this is a kind of "undefined", i.e. both possible at the same time
    End Sub

    Public Property read_only As Boolean

    ''' <summary>
    ''' Returns the DLL status or a local SMStatusCodes value; conversion errors in SetNamedItem
    ''' surface as exceptions.
    ''' </summary>
    Public Function SetValue(ByVal val As Object) As Integer
        Return SetNamedItem(_component, _key, _dataType, val)
    End Function


    ''' <summary>
    ''' Passes the stored default so that failed reads can fill val from it.
    ''' </summary>
    Public Function GetValue(ByRef val As Object) As Integer
        Return GetNamedItem(_component, _key, _dataType, val, _defaultValue)
    End Function
    ''' <summary>
    ''' The VB conversion functions parse with the current culture, and text they cannot convert
    ''' throws InvalidCastException from the constructor.
    ''' </summary>
    Private Function StringValueToObject(ByRef value As String) As Object
        If String.IsNullOrEmpty(value) Then
            Return value
        End If
        Select Case _dataType.ToUpper
            Case "BOL"
                Return CBool(value)
            Case "FLT"
                Return CDbl(value)
            Case "INT"
                Return CInt(value)
            Case "U32"
                Return CUInt(value)
            Case "STR"
                Return value
            Case Else
                ' For an unknown type code the default becomes an empty string, which GetNamedItem
                ' will hand out, although reads with that code return VI_INPUT_PAR_OUT_OF_RANGE
                ' before reaching the fallback.
                Return ""
        End Select
    End Function
End Class

''' <summary>
''' Matches a native stdcall callback that receives a 64-bit timestamp, an integer error code and an
''' ANSI C string, which is marshaled into a .NET String.
''' </summary>
<System.Runtime.InteropServices.UnmanagedFunctionPointer(Runtime.InteropServices.CallingConvention.StdCall)>
Friend Delegate Sub ErrorCallback(ByVal time_stamp As Int64, ByVal error_code As Integer,
                                  <MarshalAs(UnmanagedType.LPStr)> ByVal error_string As String)
