Public Class DirectLogger
    ''' <summary>
    ''' These values are passed directly to every BMP5Simple call as the logger type, so changing
    ''' one changes what the DLL receives.
    ''' </summary>
    Public Enum DeviceTypes As Short
        CR200 = 1
        CR800Series = 5
        CR1000 = 3
        CR3000 = 4
    End Enum

    Public Structure DefinedTableRecord
        Dim TableNumber As Short
        Dim TableName As String
        Dim DataHeader As String
        Dim NumberOfFields As Int32
        Dim NumberOfRecords As Int32
        ''' <summary>
        ''' Filled by GetTables from the second line of the table's data header.
        ''' </summary>
        Dim FieldNames() As String      'An array containing the names of the variables in each field of the data table
        ''' <summary>
        ''' Zero-based, with rows as records and columns as fields. Sized by GetAllDataForTable.
        ''' </summary>
        Dim FieldData(,) As String          'The data for each record in the table.  Field numbers are columns, record #s are rows
    End Structure

    Private PortIsOpen As Boolean = False
    Private ComPortNumber As Short = 6
    Private ComPortBaudRate As Int32 = 115200
    Private PakBusAddr As Short = 1
    Private TargetLoggerType As DeviceTypes = DeviceTypes.CR1000
    ''' <summary>
    ''' The position of each entry is assumed to be its table number minus one.
    ''' </summary>
    Private DefinedTables() As DefinedTableRecord

    Public Property ComPort() As Short
        Get
            Return ComPortNumber
        End Get
        Set(ByVal value As Short)
            ComPortNumber = value
            ' Closing forces the next OpenPort to use the new port number. The port is not
            ' reopened here.
            If PortIsOpen Then
                ClosePort()
            End If
        End Set
    End Property

    Public Property BaudRate() As Int32
        Get
            Return ComPortBaudRate
        End Get
        Set(ByVal value As Int32)
            ComPortBaudRate = value
            ' Closing forces the next OpenPort to use the new rate. The port is not reopened here.
            If PortIsOpen Then
                ClosePort()
            End If
        End Set
    End Property

    Public Property PakBusAddress() As Short
        Get
            Return PakBusAddr
        End Get
        Set(ByVal value As Short)
            PakBusAddr = value
        End Set
    End Property

    Public Property DeviceType() As DeviceTypes
        Get
            Return TargetLoggerType
        End Get
        Set(ByVal value As DeviceTypes)
            TargetLoggerType = value
        End Set
    End Property

    'Breaks the string up into parts based on specified character delimeter
    'and string qualifer. If qualifier is empty string it is ignored
    Public Function SplitDelimited(ByVal strSource As String, ByVal strDelimiter As Char, ByVal strQualifier As Char) As String()
        'First, parse the string, then break it into substrings
        Dim strReturn() As String = Nothing

        ' Qualifier characters are never copied into the output, and delimiters inside a
        ' qualified section stay part of the field.
        Dim blnOutsideQualifier As Boolean = True
        Dim strTemp As String = ""

        For Each chrCurrentChar As Char In strSource
            Select Case chrCurrentChar
                Case strQualifier
                    blnOutsideQualifier = Not blnOutsideQualifier
                Case strDelimiter
                    If blnOutsideQualifier Then
                        'If we're not between quotes, this delimeter starts a new field
                        If strReturn Is Nothing Then
                            ReDim strReturn(0)
                        Else
                            ReDim Preserve strReturn(strReturn.GetUpperBound(0) + 1)
                        End If
                        strReturn(strReturn.GetUpperBound(0)) = strTemp
                        strTemp = ""
                    Else 'If we hit a comma between quotes, that's part of the data
                        strTemp &= chrCurrentChar
                    End If
                Case Else
                    strTemp &= chrCurrentChar
            End Select
        Next

        ' A trailing empty field is only kept if a delimiter ended it. For example, "a,b," gives
        ' two elements and "a,,b" gives three. An empty source returns Nothing, not an empty
        ' array.
        If strTemp <> "" Then
            If strReturn Is Nothing Then
                ReDim strReturn(0)
            Else
                ReDim Preserve strReturn(strReturn.GetUpperBound(0) + 1)
            End If
            strReturn(strReturn.GetUpperBound(0)) = strTemp
        End If

        Return strReturn
    End Function

    Public Function OpenPort() As Boolean
        If PortIsOpen = False Then
            ' The DLL is only called when the port is not already marked open, so repeated calls
            ' do not reopen it.
            PortIsOpen = (BMP5Simple.OpenPort(ComPortNumber, ComPortBaudRate) = 0) '0 on success
        End If

        Return PortIsOpen
    End Function

    Public Function ClosePort() As Boolean
        If PortIsOpen Then
            ' If the DLL close fails, the port stays marked open, and False is returned.
            PortIsOpen = (BMP5Simple.ClosePort() <> 0) '0 on success
        End If

        Return Not PortIsOpen
    End Function

    'Returns the current value of the named variable from the Public table of the logger
    Public Function GetPublicValue(ByVal VariableName As String, ByRef VariableValue As String) As Boolean
        Dim ReturnValue As Boolean
        Dim TempPointer As Int32
        Dim TempLength As Short

        If BMP5Simple.GetValue(PakBusAddr, TargetLoggerType, 1, "Public", VariableName, TempPointer, TempLength) = 0 Then
            VariableValue = BMP5Simple.StringFromPointer(TempPointer, TempLength)
            ReturnValue = True
        ElseIf BMP5Simple.GetValue(PakBusAddr, TargetLoggerType, 1, "Public", VariableName & "(1)", TempPointer, TempLength) = 0 Then
            VariableValue = BMP5Simple.StringFromPointer(TempPointer, TempLength)
            ReturnValue = True
        Else
            'The public table value wasn't available either way, so set the return string to blank
            VariableValue = ""
            ReturnValue = False
        End If

        Return ReturnValue

    End Function

    'Returns the current string value of the named flag from the Status table in the logger
    Public Function GetStatusValue(ByVal VariableName As String) As String
        Dim ReturnStr As String
        Dim TempPointer As Int32
        Dim TempLength As Int16

        ' A failed read and a value that really is empty both return "".
        If BMP5Simple.GetValue(PakBusAddr, TargetLoggerType, 1, "Status", VariableName, TempPointer, TempLength) = 0 Then
            ReturnStr = BMP5Simple.StringFromPointer(TempPointer, TempLength)
        Else
            ReturnStr = ""
        End If

        Return ReturnStr

    End Function

    ''' <summary>
    ''' Sets the provided flag in the Status table to the given value.  Intended for use with flags defined as USERFLAG in the datalogger
    ''' program.  After setting the value, GetValue is called for the same flag and compared to the VariableValue provided in the
    ''' function call
    ''' </summary>
    ''' <param name="VariableName">Name of the status flag to set</param>
    ''' <param name="VariableValue">New string value for the flag</param>
    ''' <returns>True if the flag was successfully set, false if not</returns>
    Public Function SetStatusValue(ByVal VariableName As String, ByVal VariableValue As String) As Boolean
        Dim ReturnVal As String = ""

        If BMP5Simple.SetValue(PakBusAddr, TargetLoggerType, "Status", VariableName, VariableValue) = 0 Then
            If Me.GetValue(VariableName, "Status", ReturnVal) Then
                ' The read-back is compared as exact strings, so any formatting difference in the
                ' logger's reply counts as failure.
                SetStatusValue = (ReturnVal = VariableValue)
            Else
                SetStatusValue = False
            End If
        Else
            SetStatusValue = False
        End If

    End Function

    Public Function GetValue(ByVal VariableName As String, ByVal TableName As String, ByRef VariableValue As String) As Boolean
        Dim ReturnValue As Boolean
        Dim TempPointer As Int32
        Dim TempLength As Int16

        If BMP5Simple.GetValue(PakBusAddr, TargetLoggerType, 1, TableName, VariableName, TempPointer, TempLength) = 0 Then
            VariableValue = BMP5Simple.StringFromPointer(TempPointer, TempLength)
            ReturnValue = True
        Else
            ' An empty VariableValue is only meaningful when the return value is True.
            VariableValue = ""
            ReturnValue = False 'This will happen if the specified variable doesn't exist, or the table name is wrong
        End If

        Return ReturnValue

    End Function

    Private Function GetDataHeader(ByVal TableNumber As Short) As String
        Dim shoReturnValue As Int16
        Dim TempPtr As Int32
        Dim TempLen As Int16
        Dim ReturnString As String

        shoReturnValue = 1 '1 means there's more data to read
        ReturnString = ""

        ' A result of 1 means more header text follows, and each chunk is appended. Any final
        ' result other than 0 discards everything read so far.
        Do While shoReturnValue = 1
            shoReturnValue = BMP5Simple.GetDataHeader(PakBusAddr, TargetLoggerType, TableNumber, TempPtr, TempLen)
            ReturnString &= BMP5Simple.StringFromPointer(TempPtr, TempLen)
        Loop

        If shoReturnValue = 0 Then
            GetDataHeader = ReturnString
        Else
            GetDataHeader = "" 'Unable to retrieve header
        End If

    End Function

    '05/03/12 - READ ONLY CHANGE
    Public Function GetAllDataForTable(ByVal TableNumber As Short) As Boolean
        'This function is intended to extract and store the following data so it can be accessed later via the other functions
        'using either the field number or the field name
        '   Table Name
        '   Field Names
        '   The most recent data for each field
        Dim ReturnValue As Short
        Dim TempPointer As Int32, TempLength As Int16
        Dim ReturnString As String
        Dim ReturnStrings() As String
        Dim NewRec As Boolean = False
        Dim FldCnt As Int32 = 0
        Dim RecCnt As Int32 = 0

        '**
        '    Part 1: Read in the most recent data from the specified table into the local array(s)
        '**
        ReturnValue = 1
        ReturnString = ""

        ' A result of 1 means more data follows, so chunks are appended until another result
        ' arrives.
        Do While ReturnValue = 1
            ReturnValue = BMP5Simple.GetCommaData(PakBusAddr, TargetLoggerType, TableNumber, 0, TempPointer, TempLength)
            ReturnString &= BMP5Simple.StringFromPointer(TempPointer, TempLength)
        Loop

        If ReturnValue = 0 Then
            'Put the data in the local arrays
            'The output string is returned with each record terminated by a carriage
            'return & line feed.  Within each record, fields are seperated by comma.  Strings may or may NOT be
            'enclosed in quotes
            'Eliminate the line feed characters
            ReturnString = Replace(ReturnString, vbLf, "")
            'Split the result at the carriage return.  The resulting array will have one blank element at the end
            'Other than that each element contains one record from the source file
            ReturnStrings = Split(ReturnString, vbCr)
            ReturnString = ""

            'Combine the records into a single comma delimited string
            For X = 0 To ReturnStrings.Length - 2
                ReturnString &= ReturnStrings(X)
                ' The comma also goes after the last record, so an empty final field is still
                ' emitted by SplitDelimited instead of being dropped.
                If X < ReturnStrings.Length - 1 Then
                    ReturnString &= ","
                End If
            Next

            'Then split the combined string at the comma, handling any quoted fields with embedded commas
            'correctly
            ReturnStrings = SplitDelimited(ReturnString, ",", """")

            If Not ReturnStrings Is Nothing Then
                ' The flattened count must be an exact multiple of the field count from GetTables,
                ' so GetTables must have run and parsed this table's header first. For example, 2
                ' records of 4 fields give 8 strings, NumberOfRecords = 2 and FieldData(1, 3).
                If ReturnStrings.Length Mod DefinedTables(TableNumber - 1).NumberOfFields = 0 Then
                    'The string was successfully divided into an integer number of records

                    'Set the current number of records for this table
                    DefinedTables(TableNumber - 1).NumberOfRecords = ReturnStrings.Length / DefinedTables(TableNumber - 1).NumberOfFields

                    'Redimension the array of the stored records to hold all of the returned records
                    ReDim DefinedTables(TableNumber - 1).FieldData((ReturnStrings.Length / DefinedTables(TableNumber - 1).NumberOfFields) - 1, DefinedTables(TableNumber - 1).NumberOfFields - 1)

                    'Now assign the data from the returned array into the two dimensional local array
                    For Each strFieldData As String In ReturnStrings
                        ' The row advances only when the next field arrives, so the index never
                        ' steps past the last row after the final field is stored.
                        If (NewRec) Then
                            RecCnt += 1
                            FldCnt = 0
                            NewRec = False
                        End If

                        DefinedTables(TableNumber - 1).FieldData(RecCnt, FldCnt) = strFieldData
                        FldCnt += 1
                        If FldCnt > DefinedTables(TableNumber - 1).NumberOfFields - 1 Then
                            NewRec = True
                        End If
                    Next
                    Return True
                Else
                    Return False  'A non-integer number of records returned means an error from the above
                End If
            Else
                Return False 'An error in splitting the returned string
            End If
        Else
            Return False 'An error was returned trying to read data from the table
        End If

    End Function

    '05/03/12 - READ ONLY CHANGE
    Public Function GetFieldNumber(ByVal shoTableNumber As Short, ByVal strFieldName As String) As Integer
        If Not DefinedTables Is Nothing AndAlso DefinedTables.GetUpperBound(0) >= shoTableNumber - 1 AndAlso DefinedTables(shoTableNumber - 1).FieldNames IsNot Nothing Then
            'Search the fields that are already defined/read in for a match
            For X As Integer = DefinedTables(shoTableNumber - 1).FieldNames.GetLowerBound(0) To DefinedTables(shoTableNumber - 1).FieldNames.GetUpperBound(0)
                ' The comparison ignores case and surrounding spaces, and the first match wins.
                ' The result is one-based, and -1 means no match.
                If Trim(UCase(DefinedTables(shoTableNumber - 1).FieldNames(X))) = Trim(UCase(strFieldName)) Then
                    Return (X + 1)
                End If
            Next
        End If

        Return -1
    End Function

    '05/03/12 - READ ONLY CHANGE
    Public Function GetFieldName(ByVal shoTableNumber As Short, ByVal intFieldNum As Integer) As String
        'Return the field name of the indicated field for the specified table number.  If the name isn't 
        'known, an empty string is returned
        If Not DefinedTables Is Nothing AndAlso DefinedTables.GetUpperBound(0) >= shoTableNumber - 1 AndAlso DefinedTables(shoTableNumber - 1).FieldNames IsNot Nothing AndAlso DefinedTables(shoTableNumber - 1).NumberOfFields >= intFieldNum Then
            Return (DefinedTables(shoTableNumber - 1).FieldNames(intFieldNum - 1))
        Else
            Return ""
        End If

    End Function

    '05/03/12 - READ ONLY CHANGE
    Public Function GetFieldValueForTable(ByVal shoTableNum As Short, ByVal intFieldNum As Integer, ByVal intRecordNum As Integer) As String
        'Get the value of the indicated field in the requested record.  If the table and/or record number are out of 
        'range an empty string will be returned

        If Not DefinedTables Is Nothing AndAlso DefinedTables.GetUpperBound(0) >= shoTableNum - 1 AndAlso (DefinedTables(shoTableNum - 1).NumberOfFields >= intFieldNum And DefinedTables(shoTableNum - 1).NumberOfRecords >= intRecordNum) AndAlso DefinedTables(shoTableNum - 1).FieldData IsNot Nothing Then
            Return (DefinedTables(shoTableNum - 1).FieldData(intRecordNum - 1, intFieldNum - 1))
        Else
            Return ""
        End If

    End Function

    Public Function GetTables() As Boolean
        Dim TempPointer As Int32, TempLength As Int16
        Dim aryTables() As String
        Dim aryRecords() As String
        Dim shoCount As Int16 = 0

        'GetTables retrieves the names and data formats of all of the tables that currently exist in the data logger's working
        'program.  It has two purposes - to provide other functions in this class with the table names and numbers for them to use,
        'and providing the caller with the names of all existing tables in case they want to read the data out of them
        DefinedTables = Nothing

        'This call returns all of the table names separated by carriage return/line feed pairs
        If BMP5Simple.GetTableNames(PakBusAddr, TargetLoggerType, TempPointer, TempLength) = 0 Then
            'Parse the returned Table Names into an array of table names
            aryTables = Split(BMP5Simple.StringFromPointer(TempPointer, TempLength), vbCrLf)

            'Build an array of all of the table names found
            For Each tbl As String In aryTables
                'Table number is returned first, then the table name seperated by a single space
                'The first part will be the tablenumber.  We only need to concern ourselves with this if the second
                'part exists.
                aryRecords = Split(tbl, " ", 2)

                ' Lines without a space, such as the empty piece after the final CrLf, are
                ' skipped.
                If aryRecords.Length = 2 Then
                    'ReDim or initialize the array of tables
                    If DefinedTables Is Nothing Then
                        ReDim DefinedTables(0)
                    Else
                        ReDim Preserve DefinedTables(DefinedTables.GetUpperBound(0) + 1)
                    End If

                    'Save the table number and name in that table's location in the DefinedTables array
                    DefinedTables(DefinedTables.GetUpperBound(0)).TableNumber = aryRecords(0)
                    DefinedTables(DefinedTables.GetUpperBound(0)).TableName = aryRecords(1)
                    DefinedTables(DefinedTables.GetUpperBound(0)).DataHeader = Me.GetDataHeader(DefinedTables(DefinedTables.GetUpperBound(0)).TableNumber)

                    'Parse the table Data Header into Field Names
                    Dim fields() = Split(DefinedTables(DefinedTables.GetUpperBound(0)).DataHeader, vbCrLf)   'Split the header on crlf
                    ' The header must split into exactly five lines. Otherwise FieldNames stays
                    ' Nothing and NumberOfFields stays 0, and GetAllDataForTable cannot use this
                    ' table.
                    If fields.Length = 5 Then
                        'The second line of the header is the field names
                        DefinedTables(DefinedTables.GetUpperBound(0)).FieldNames = SplitDelimited(fields(1), ",", """")
                        If DefinedTables(DefinedTables.GetUpperBound(0)).FieldNames IsNot Nothing Then
                            'Ensure names don't have double quotes from being returned in string format
                            For shoCount = DefinedTables(DefinedTables.GetUpperBound(0)).FieldNames.GetLowerBound(0) To DefinedTables(DefinedTables.GetUpperBound(0)).FieldNames.GetUpperBound(0)
                                If Left(DefinedTables(DefinedTables.GetUpperBound(0)).FieldNames(shoCount), 1) = """" Then
                                    DefinedTables(DefinedTables.GetUpperBound(0)).FieldNames(shoCount) = Right(DefinedTables(DefinedTables.GetUpperBound(0)).FieldNames(shoCount), DefinedTables(DefinedTables.GetUpperBound(0)).FieldNames(shoCount).Length - 1)
                                End If

                                If Right(DefinedTables(DefinedTables.GetUpperBound(0)).FieldNames(shoCount), 1) = """" Then
                                    DefinedTables(DefinedTables.GetUpperBound(0)).FieldNames(shoCount) = Left(DefinedTables(DefinedTables.GetUpperBound(0)).FieldNames(shoCount), DefinedTables(DefinedTables.GetUpperBound(0)).FieldNames(shoCount).Length - 1)
                                End If
                            Next
                        End If

                        'Count the total number of fields from the definition
                        DefinedTables(DefinedTables.GetUpperBound(0)).NumberOfFields = DefinedTables(DefinedTables.GetUpperBound(0)).FieldNames.GetUpperBound(0) + 1
                    Else
                        'The dataheader string was not formatted as expected, we have no field name information
                        Debug.Print("Invalid data header string, table name " & DefinedTables(DefinedTables.GetUpperBound(0)).TableName & ", number " & DefinedTables(DefinedTables.GetUpperBound(0)).TableNumber)
                    End If
                End If
            Next
            ' True is returned even when some tables had headers that could not be parsed.
            Return True
        End If

        Return False

    End Function

    Public Function GetNumberOfTables(ByVal UpdateTables As Boolean) As Short
        'If UpdateTables is true, this function will call GetTables to make sure the list of tables is current
        'before returning the count

        'Assume if the array doesn't exist that no tables are defined in the logger


        If UpdateTables Then
            If Not GetTables() Then
                'Unable to get the current list of tables
                Return 0
            End If
        End If

        Return If(DefinedTables Is Nothing, 0, DefinedTables.GetUpperBound(0) + 1)

    End Function

    Public Function GetTableDetails(ByVal TableNumber As Short) As DefinedTableRecord
        'Returns a DefinedTableRecord that includes the name, number, data header data, array of field names
        'and an array of data field data for the indicated table number.  If either the table number itself
        'or that table's field data hasn't been extracted from the logger program it will be EMPTY for the
        'requested table!

        If Not DefinedTables Is Nothing Then
            If TableNumber - 1 <= DefinedTables.GetUpperBound(0) Then
                ' The structure is copied, but its arrays are references, so changes to FieldNames
                ' or FieldData also show in the stored table.
                GetTableDetails = DefinedTables(TableNumber - 1)
            Else
                ' For a Structure, Nothing gives a record with every member at its default value.
                GetTableDetails = Nothing
            End If
        Else
            'The local array of tables doesn't exist at all!
            GetTableDetails = Nothing
        End If

    End Function

    '05/03/12 - READ ONLY CHANGE
    Public Function GetTableNumber(ByVal strTableName As String) As Short
        'Return the table number associated with the requested table, without changing any settings and without
        'fetching any data
        If Not DefinedTables Is Nothing Then
            For Each rcdDefinedTable In DefinedTables
                ' The comparison ignores case and surrounding spaces. -1 means not found or no
                ' tables loaded.
                If Trim(UCase(rcdDefinedTable.TableName)) = Trim(UCase(strTableName)) Then
                    Return (rcdDefinedTable.TableNumber)
                End If
            Next
            'If we reach this point the table was not found!
            Return (-1)
        Else
            'There were no existing tables stored!
            Return (-1)
        End If

    End Function

    '05/03/12 - READ ONLY CHANGE
    Public Function SetPublicValue(ByVal VariableName As String, ByVal VariableValue As String) As Boolean
        'Function to set the provided variable in the public table to the indicated value.
        'Returns true if the variable was successfully set, false if either the call failed
        'or if, after the call, reading back the variable value in the datalogger does not equal the
        'value you tried to set.  For instance, your program may define a variable MySetting
        'as Public MySetting(15).  In the datalogger only "MySetting(1), MySetting(2), etc. 
        'would be visible, and you could read those named variables.  This function assumes 
        'the user wants to set MySetting(1).
        Dim ReturnVal As String = ""

        If BMP5Simple.SetValue(PakBusAddr, TargetLoggerType, "Public", VariableName, VariableValue) = 0 Then
            'Read back the set value to determine success
            If GetPublicValue(VariableName, ReturnVal) Then
                SetPublicValue = (ReturnVal = VariableValue)
            Else
                SetPublicValue = False
            End If
        Else
            SetPublicValue = False
        End If

    End Function

    ''' <summary>
    ''' Sets the provided variable in the public table to the indicated value. Use where value stored in the public table is a Double.
    ''' </summary>
    ''' <param name="VariableName">The specific Public table variable to set</param>
    ''' <param name="VariableValue">The value to set</param>
    ''' <returns>Returns true if the variable was successfully set, false if either the call failed
    ''' or if, after the call, reading back the variable value in the datalogger does not equal the
    ''' value you tried to set.</returns>
    ''' <remarks>The value read back is compared to the value set as a Double rather than as a string.</remarks>
    Public Function SetDBLPublicValue(ByVal VariableName As String, ByVal VariableValue As String) As Boolean
        'Function to set the provided variable in the public table to the indicated value.
        'Returns true if the variable was successfully set, false if either the call failed
        'or if, after the call, reading back the variable value in the datalogger does not equal the
        'value you tried to set.  For instance, your program may define a variable MySetting
        'as Public MySetting(15).  In the datalogger only "MySetting(1), MySetting(2), etc. 
        'would be visible, and you could read those named variables.  This function assumes 
        'the user wants to set MySetting(1).
        Dim ReturnVal As String = ""

        If BMP5Simple.SetValue(PakBusAddr, TargetLoggerType, "Public", VariableName, VariableValue) = 0 Then
            'Read back the set value to determine success
            If GetPublicValue(VariableName, ReturnVal) Then
                ' Both strings must convert with CDbl under the current culture, or an exception
                ' is raised. Comparing as numbers lets "2.50" match "2.5".
                SetDBLPublicValue = (CDbl(ReturnVal) = CDbl(VariableValue))
            Else
                SetDBLPublicValue = False
            End If
        Else
            SetDBLPublicValue = False
        End If

    End Function

    '05/03/12 - READ ONLY CHANGE
    Public Function SetValue(ByVal VariableName As String, ByVal TableName As String, ByVal VariableValue As String) As Boolean
        'Function to set the provided variable to the indicated value.
        'Returns true if the variable was successfully set, false if either the call failed
        'or if, after the call, reading back the variable value in the datalogger does not equal the
        'value you tried to set.  For instance, your program may define a variable MySetting
        'as Public MySetting(15).  In the datalogger only "MySetting(1), MySetting(2), etc. 
        'would be visible, and you could read those named variables.  This function assumes 
        'the user wants to set MySetting(1).
        Dim ReturnVal As String = ""

        If BMP5Simple.SetValue(PakBusAddr, TargetLoggerType, TableName, VariableName, VariableValue) = 0 Then
            'Read back the set value to determine success
            If GetValue(VariableName, TableName, ReturnVal) Then
                SetValue = (ReturnVal = VariableValue)
            Else
                SetValue = False
            End If
        Else
            SetValue = False
        End If

    End Function

    '05/03/12 - READ ONLY CHANGE
    Public Function GetPakBusAddress() As Short
        'Get the logger's PakBus Address from its internal settings
        Dim TempPtr As Int32
        Dim TempLen As Int16
        Dim tmpstr As String

        ' The address read here is not stored in PakBusAddr.
        If BMP5Simple.GetAddress(TargetLoggerType, TempPtr, TempLen) = 0 Then 'FYI since we don't have an existing connection to the logger we don't need a PakBus # for this function
            'Will return something like "Pakbusaddress=01" for a CR1000 with default address
            tmpstr = BMP5Simple.StringFromPointer(TempPtr, TempLen)
            ' Drops the first 14 characters, the length of "Pakbusaddress=", and then the last
            ' character. The remainder must parse as a Short. A reply shorter than 15 characters
            ' or with non-numeric text raises an exception.
            tmpstr = tmpstr.Remove(0, 14)
            Return CType(tmpstr.Remove(tmpstr.Length - 1, 1), Short)
        Else
            'For some reason the get PakBus address call failed
            Return -1
        End If

    End Function

    Public Function SendProgram(ByVal SourceFilename As String, ByRef SendResults As String) As Boolean
        Dim ReturnValue As Short
        Dim TempPtr As Int32
        Dim TempLen As Int16

        ReturnValue = 1 'Assume the operation isn't complete yet

        'This call may return "1" multiple times before finally returning 0 when the program has been successfully
        'sent and compiled.
        Do While ReturnValue = 1
            ReturnValue = BMP5Simple.File_Send(PakBusAddr, TargetLoggerType, SourceFilename, TempPtr, TempLen)
        Loop

        'Return the final error or status message from the datalogger
        If ReturnValue = 0 Then
            ' SendResults is filled only on success and is blank otherwise.
            SendResults = BMP5Simple.StringFromPointer(TempPtr, TempLen)
            Return True
        Else
            SendResults = ""
            Return False
        End If

    End Function

    Public Function BMP5DLLVersion() As String
        'Return the version number of the BMP5Simple DLL with which this class asssembly was built
        Dim TempPtr As Int32
        Dim TempLen As Short

        If BMP5Simple.GetDLLVersion(TempPtr, TempLen) = 0 Then
            'Since PB_GetString uses the address pointer returned by this call to put the one and only response for the
            'version request, thus we know that the string pointed to by TempPtr WILL be the version number
            Return (BMP5Simple.StringFromPointer(TempPtr, TempLen))
        Else
            ' "Unknown" is returned in place of a version whenever the DLL call fails.
            Return ("Unknown")
        End If

    End Function

End Class
