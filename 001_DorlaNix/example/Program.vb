' Opens the logger that BMP5_LOGGER_FILE names, lists its tables with their fields and newest
' record, sets one Public value, sends the program file named on the command line and prints
' the address and DLL version.
Module Program
    ''' <summary>
    ''' Passing True makes GetNumberOfTables load the table list from the logger. The tests show
    ''' GetTableNumber, used further down, gives -1 until that load has happened.
    ''' </summary>
    Function Main(args As String()) As Integer
        Dim Logger As New DirectLogger()
        If Not Logger.OpenPort() Then
            Console.WriteLine("Could not open the logger; set BMP5_LOGGER_FILE to a logger file.")
            Return 1
        End If

        For TableNumber As Short = 1 To Logger.GetNumberOfTables(True)
            Dim Details As DirectLogger.DefinedTableRecord = Logger.GetTableDetails(TableNumber)
            ' NumberOfRecords is read again through GetTableDetails after this download, not taken
            ' from Details, which was fetched before it.
            Logger.GetAllDataForTable(TableNumber)
            Console.WriteLine("Table " & TableNumber & " " & Details.TableName & ": " & Logger.GetTableDetails(TableNumber).NumberOfRecords & " records")
            For FieldNumber As Integer = 1 To Details.NumberOfFields
                ' Records count from 1, so the record count is the newest record. In the tests,
                ' asking for record 21 of 20 gives "".
                Dim Newest As Integer = Logger.GetTableDetails(TableNumber).NumberOfRecords
                Console.WriteLine("  " & Logger.GetFieldName(TableNumber, FieldNumber) & " = " & Logger.GetFieldValueForTable(TableNumber, FieldNumber, Newest))
            Next
        Next

        Dim Value As String = ""
        Dim Field As String = Logger.GetFieldName(Logger.GetTableNumber("Public"), 1)
        ' GetPublicValue fills Value by reference. It is read before and after the set, so the
        ' change shows.
        Logger.GetPublicValue(Field, Value)
        Console.WriteLine("Public " & Field & " was " & Value & "; set to 42: " & Logger.SetPublicValue(Field, "42"))
        Logger.GetPublicValue(Field, Value)
        Console.WriteLine("Public " & Field & " is now " & Value)

        Dim Results As String = ""
        Dim ProgramFile As String = If(args.Length > 0, args(0), "sample.CR1")
        Console.WriteLine("Send program: " & Logger.SendProgram(ProgramFile, Results) & " " & Results)
        Console.WriteLine("PakBus address: " & Logger.GetPakBusAddress())
        Console.WriteLine("DLL version: " & Logger.BMP5DLLVersion())
        Logger.ClosePort()
        Return 0
    End Function
End Module
