''' <summary>
''' Entry points of the BMP5Simple DLL, in the forms DirectLogger calls them. Each call returns the
''' DLL's code: 0 done, 1 more to come (chunked calls), anything else an error. Text comes back as
''' a pointer and a length, read with StringFromPointer.
''' </summary>
Module BMP5Simple
    Declare Ansi Function OpenPort Lib "BMP5Simple.dll" (ByVal ComPortNumber As Short, ByVal BaudRate As Int32) As Short
    Declare Ansi Function ClosePort Lib "BMP5Simple.dll" () As Short
    Declare Ansi Function GetValue Lib "BMP5Simple.dll" (ByVal PakBusAddress As Short, ByVal DeviceType As Short, ByVal Swath As Short, <MarshalAs(UnmanagedType.LPStr)> ByVal TableName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal FieldName As String, ByRef ValuePointer As Int32, ByRef ValueLength As Int16) As Short
    Declare Ansi Function SetValue Lib "BMP5Simple.dll" (ByVal PakBusAddress As Short, ByVal DeviceType As Short, <MarshalAs(UnmanagedType.LPStr)> ByVal TableName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal FieldName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal Value As String) As Short
    Declare Ansi Function GetTableNames Lib "BMP5Simple.dll" (ByVal PakBusAddress As Short, ByVal DeviceType As Short, ByRef NamesPointer As Int32, ByRef NamesLength As Int16) As Short
    Declare Ansi Function GetDataHeader Lib "BMP5Simple.dll" (ByVal PakBusAddress As Short, ByVal DeviceType As Short, ByVal TableNumber As Short, ByRef HeaderPointer As Int32, ByRef HeaderLength As Int16) As Short
    Declare Ansi Function GetCommaData Lib "BMP5Simple.dll" (ByVal PakBusAddress As Short, ByVal DeviceType As Short, ByVal TableNumber As Short, ByVal RecordOption As Short, ByRef DataPointer As Int32, ByRef DataLength As Int16) As Short
    Declare Ansi Function GetAddress Lib "BMP5Simple.dll" (ByVal DeviceType As Short, ByRef AddressPointer As Int32, ByRef AddressLength As Int16) As Short
    Declare Ansi Function File_Send Lib "BMP5Simple.dll" (ByVal PakBusAddress As Short, ByVal DeviceType As Short, <MarshalAs(UnmanagedType.LPStr)> ByVal FileName As String, ByRef ResultPointer As Int32, ByRef ResultLength As Int16) As Short
    Declare Ansi Function GetDLLVersion Lib "BMP5Simple.dll" (ByRef VersionPointer As Int32, ByRef VersionLength As Int16) As Short

    ''' <summary>
    ''' Reads Length characters of text at the address a DLL call handed back; no address gives "".
    ''' </summary>
    Public Function StringFromPointer(ByVal Pointer As Int32, ByVal Length As Int16) As String
        If Pointer = 0 Then
            Return ""
        End If
        Return Marshal.PtrToStringAnsi(New IntPtr(Pointer), Length)
    End Function
End Module
