''' <summary>
''' These tests run DirectLogger against a logger described in a text file, whose path is passed
''' through BMP5_LOGGER_FILE. OpenLogger writes three tables (Status, Public and an Hourly table
''' with generated records) to a temporary file, points the variable at it and reopens the port, so
''' each test starts from that file. The tests cover what port changes and ClosePort do to reads,
''' getting and setting values with read-back, finding tables and fields, downloading a whole table,
''' the address, sending a program and the version, and splitting delimited text.
''' </summary>
Public Class DirectLoggerTests
    ' The stand-in reads BMP5_LOGGER_FILE from the native environment, which
    ' Environment.SetEnvironmentVariable does not change on Linux.
    <DllImport("libc")>
    Private Shared Function setenv(name As String, value As String, overwrite As Integer) As Integer
    End Function

    Private Const Logger As String = "address 7" & vbLf & "device 3" & vbLf &
        "table Status" & vbLf & "fields OSVersion,UserFlag" & vbLf & "record CR1000.Std.32,0" & vbLf &
        "table Public" & vbLf & "fields Setpoint,Mode,Level(1)" & vbLf & "record 2.5,auto,4" & vbLf &
        "table Hourly" & vbLf & "fields TIMESTAMP,RECORD,AirTemp" & vbLf

    Private Function OpenLogger(Optional Records As Integer = 3) As DirectLogger
        Dim Path As String = IO.Path.GetTempFileName()
        Dim Text As String = Logger
        For R As Integer = 1 To Records
            Text &= "record 2026-12-14 " & (R Mod 24) & ":00:00," & R & "," & (R / 2) & vbLf
        Next
        IO.File.WriteAllText(Path, Text)
        setenv("BMP5_LOGGER_FILE", Path, 1)
        Dim Result As New DirectLogger With {.PakBusAddress = 7, .DeviceType = DirectLogger.DeviceTypes.CR1000}
        Result.ClosePort()
        Assert.True(Result.OpenPort())
        Return Result
    End Function

    <Fact>
    Public Sub OpenPortAndPortChangesClose()
        Dim Dl As DirectLogger = OpenLogger()
        Assert.Equal("0", Dl.GetStatusValue("UserFlag"))
        ' Changing ComPort or BaudRate, like ClosePort, leaves reads empty until OpenPort is
        ' called again.
        Dl.ComPort = 3
        Assert.Equal("", Dl.GetStatusValue("UserFlag"))
        Assert.True(Dl.OpenPort())
        Dl.BaudRate = 9600
        Assert.Equal("", Dl.GetStatusValue("UserFlag"))
        Assert.True(Dl.OpenPort())
        Assert.True(Dl.ClosePort())
        Assert.Equal("", Dl.GetStatusValue("UserFlag"))
        setenv("BMP5_LOGGER_FILE", "/nonexistent/logger", 1)
        Assert.False(Dl.OpenPort())
    End Sub

    <Fact>
    Public Sub GetsValuesFromAnyTable()
        Dim Dl As DirectLogger = OpenLogger()
        Dim Value As String = "x"
        Assert.True(Dl.GetPublicValue("Mode", Value))
        Assert.Equal("auto", Value)
        Assert.Equal("CR1000.Std.32", Dl.GetStatusValue("OSVersion"))
        Assert.True(Dl.GetValue("AirTemp", "Hourly", Value))
        Assert.Equal("1.5", Value)
        ' A failed read returns False and also clears Value to "".
        Assert.False(Dl.GetValue("Nothing", "Hourly", Value))
        Assert.Equal("", Value)
        Assert.False(Dl.GetPublicValue("Nothing", Value))
        ' The field is declared as Level(1) but answers to the name Level.
        Assert.True(Dl.GetPublicValue("Level", Value))
        Assert.Equal("4", Value)
        Dl.PakBusAddress = 8
        Assert.False(Dl.GetValue("Mode", "Public", Value))
    End Sub

    <Fact>
    Public Sub SetsValuesWithReadBack()
        Dim Dl As DirectLogger = OpenLogger()
        Dim Value As String = ""
        Assert.True(Dl.SetPublicValue("Mode", "manual"))
        Assert.True(Dl.GetPublicValue("Mode", Value))
        Assert.Equal("manual", Value)
        Assert.True(Dl.SetDBLPublicValue("Setpoint", "3.75"))
        Assert.True(Dl.SetStatusValue("UserFlag", "1"))
        Assert.Equal("1", Dl.GetStatusValue("UserFlag"))
        Assert.True(Dl.SetValue("AirTemp", "Hourly", "9.9"))
        Assert.False(Dl.SetValue("Nothing", "Hourly", "1"))
        Assert.False(Dl.SetStatusValue("Nothing", "1"))
        Assert.False(Dl.SetDBLPublicValue("Nothing", "1"))
        ' The stand-in keeps 63 characters, so a longer value reads back different.
        Assert.False(Dl.SetPublicValue("Mode", New String("m"c, 70)))
    End Sub

    <Fact>
    Public Sub DiscoversTablesAndFields()
        Dim Dl As DirectLogger = OpenLogger()
        Assert.Equal(-1, Dl.GetTableNumber("Hourly"))
        Assert.Equal(3, Dl.GetNumberOfTables(True))
        Assert.Equal(3, Dl.GetTableNumber(" hourly "))
        Assert.Equal(-1, Dl.GetTableNumber("Daily"))
        Dim Details As DirectLogger.DefinedTableRecord = Dl.GetTableDetails(3)
        Assert.Equal("Hourly", Details.TableName)
        Assert.Equal({"TIMESTAMP", "RECORD", "AirTemp"}, Details.FieldNames)
        Assert.Equal(3, Dl.GetFieldNumber(3, "airtemp"))
        Assert.Equal(-1, Dl.GetFieldNumber(3, "RH"))
        Assert.Equal("Mode", Dl.GetFieldName(2, 2))
        Assert.Equal("", Dl.GetFieldName(2, 4))
        ' A table number past the three tables gives details with no name rather than failing.
        Assert.Null(Dl.GetTableDetails(4).TableName)
        Dl.ClosePort()
        ' After the close, the count is 0 whether or not a reload is asked for.
        Assert.Equal(0, Dl.GetNumberOfTables(True))
        Assert.Equal(0, Dl.GetNumberOfTables(False))
    End Sub

    <Fact>
    Public Sub ReadsAllDataOfTableInPieces()
        Dim Dl As DirectLogger = OpenLogger(20)
        Dl.GetTables()
        Assert.True(Dl.GetAllDataForTable(3))
        Assert.Equal(20, Dl.GetTableDetails(3).NumberOfRecords)
        Assert.Equal("2026-12-14 1:00:00", Dl.GetFieldValueForTable(3, 1, 1))
        Assert.Equal("10", Dl.GetFieldValueForTable(3, 3, 20))
        Assert.Equal("", Dl.GetFieldValueForTable(3, 3, 21))
        Assert.True(Dl.GetAllDataForTable(2))
        Assert.Equal("auto", Dl.GetFieldValueForTable(2, 2, 1))
    End Sub

    <Fact>
    Public Sub AddressProgramAndVersion()
        Dim Dl As DirectLogger = OpenLogger()
        Assert.Equal(7S, Dl.GetPakBusAddress())
        Dim Program As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(Program, "BeginProg" & vbLf & "EndProg" & vbLf)
        Dim Results As String = "x"
        Assert.True(Dl.SendProgram(Program, Results))
        ' BeginProg, a line feed, EndProg and a line feed make 9+1+7+1 = 18 bytes.
        Assert.Contains("18 bytes", Results)
        Assert.False(Dl.SendProgram(Program & ".missing", Results))
        ' A failed send clears Results.
        Assert.Equal("", Results)
        Assert.Contains("stand-in", Dl.BMP5DLLVersion())
        Dl.ClosePort()
        ' Once the port is closed, the address reads as -1.
        Assert.Equal(-1S, Dl.GetPakBusAddress())
    End Sub

    <Fact>
    Public Sub SplitDelimitedHonoursQualifiers()
        Dim Dl As New DirectLogger()
        ' A quoted field keeps its comma, and an empty field between two commas is kept.
        Assert.Equal({"a", "b,c", "", "d"}, Dl.SplitDelimited("a,""b,c"",,d", ","c, """"c))
        ' A trailing delimiter adds no empty last item, and an empty input gives Nothing.
        Assert.Equal({"a", "b"}, Dl.SplitDelimited("a,b,", ","c, """"c))
        Assert.Null(Dl.SplitDelimited("", ","c, """"c))
    End Sub
End Class
