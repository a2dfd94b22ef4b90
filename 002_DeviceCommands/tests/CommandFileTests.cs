/*
 * xUnit tests for CommandFile that write LDS text to temporary files and load it from there.
 * Loaded puts the shared header in front of a command body and fails the test at once if the load
 * is refused, so every other check starts from a parsed file. The tests cover parsing, field
 * substitution in decoded and raw hex output, files that load must refuse, appending with the
 * second load argument, and the mapping of serial codes to System.IO.Ports values.
 */
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.IO.Ports;
using DeviceCommands;
using Xunit;

public class CommandFileTests
{
    /// <summary>
    /// Four header lines: file version, description, config version, then baud, data bits, parity
    /// and stop bits. The refusal test shows that another file version, or a serial line without
    /// stop bits, makes load fail.
    /// </summary>
    const string Header = "01.00.02\nProbe setup\n1.0\n9600 8 E 2\n";

    static string Lds(string text)
    {
        string path = Path.GetTempFileName();
        File.WriteAllText(path, text);
        return path;
    }

    static CommandFile Loaded(string body)
    {
        CommandFile file = new CommandFile();
        Assert.True(file.load(Lds(Header + body)));
        return file;
    }

    [Fact]
    public void LoadReadsHeaderCommandsAndFields()
    {
        // The blank lines, the text after the apostrophe, the lower-case "cp" and the lower-case
        // hex are all expected to be accepted. The file should end up with four commands, hex
        // stored in upper case with field names left as written, CP's single argument kept as its
        // timeout, and fields listed in the order they first appear.
        CommandFile file = Loaded("\nCS 3139323030 37 4F 31 ' line settings\n\nCR 1000 41[ADDR]0d 4f4b[ID]\ncp 250\nMB 4800\n");
        Assert.Equal(("01.00.02", "Probe setup", "1.0"), (file.fileversion, file.description, file.configversion));
        Assert.Equal(("9600", "8", "E", "2"), (file.baudrate, file.databits, file.parity, file.stopbits));
        Assert.Equal(4, file.numberofcommands);
        Assert.Equal(new[] { CommandFile.CommandTypes.CS, CommandFile.CommandTypes.CR, CommandFile.CommandTypes.CP, CommandFile.CommandTypes.MB },
            new[] { 0, 1, 2, 3 }.Select(i => file.getcommand(i).commandtype));
        Assert.Equal("41[ADDR]0D", file.getcommand(1).Command);
        Assert.Equal("250", file.getcommand(2).CommandTimeout);
        Assert.Equal(new[] { "ADDR", "ID" }, file.getfieldlist().Select(f => f.Key));
        Assert.Equal(2, file.fieldcount);
        // Tabs separate the parts as spaces do, and a load without append replaces the earlier
        // commands, so the CR becomes command 0.
        Assert.True(file.load(Lds("01.00.02\nTabs\n1.0\n9600\t8\tE\t2\nCR\t1000\t41[ADDR]0d\t4f4b\n")));
        Assert.Equal(("9600", "8", "E", "2"), (file.baudrate, file.databits, file.parity, file.stopbits));
        Assert.Equal(("41[ADDR]0D", "4F4B"), (file.getcommand(0).Command, file.getcommand(0).Response));
    }

    [Fact]
    public void DecodedElementsReplaceFieldsAndHex()
    {
        CommandFile file = Loaded("CS 3139323030 37 4F 31\nCR 1000 41[ADDR]0D 4F4B0D\n");
        file.setfieldvalue(new KeyValuePair<string, string>("ADDR", "07"));
        Assert.Equal("A07\r", file.GetDecodedCommandElement(1));
        Assert.Equal("OK\r", file.GetDecodedCommandElement(1, CommandFile.CommandResponseType.response));
        Assert.Equal("41070D", file.GetDecodedCommandElement(1, CommandFile.CommandResponseType.command, true));
        // CS holds the serial settings as hex text, and each part decodes on its own to the value
        // that these asserts list.
        Assert.Equal("19200", file.GetDecodedCommandElement(0, CommandFile.CommandResponseType.baud));
        Assert.Equal("7", file.GetDecodedCommandElement(0, CommandFile.CommandResponseType.databits));
        Assert.Equal("O", file.GetDecodedCommandElement(0, CommandFile.CommandResponseType.parity));
        Assert.Equal("1", file.GetDecodedCommandElement(0, CommandFile.CommandResponseType.stopbits));
        // An index past the last command gives the empty string rather than an exception.
        Assert.Equal("", file.GetDecodedCommandElement(5));
    }

    [Fact]
    public void DecodingWithoutFieldsConvertsWholeText()
    {
        CommandFile file = Loaded("CO 500 5A0D\n");
        Assert.Equal("Z\r", file.GetDecodedCommandElement(0));
        Assert.Equal("5A0D", file.GetDecodedCommandElement(0, CommandFile.CommandResponseType.command, true));
    }

    [Fact]
    public void FieldValuesAreSetOnlyForKnownFields()
    {
        CommandFile file = Loaded("CR 1000 41[ADDR]0D [ID]\n");
        Assert.False(file.allfieldshavevalues());
        file.setfieldvalue(new KeyValuePair<string, string>("ADDR", "3"));
        file.setfieldvalue(new KeyValuePair<string, string>("OTHER", "9"));
        Assert.Equal("3", file.getfieldvalue("ADDR"));
        Assert.Equal("", file.getfieldvalue("OTHER"));
        Assert.False(file.allfieldshavevalues());
        file.setfieldvalue(new KeyValuePair<string, string>("ID", "X"));
        Assert.True(file.allfieldshavevalues());
        // The keys are sorted so that the check does not depend on the order in which getfieldlist
        // returns them.
        Assert.Equal(new[] { "ADDR", "ID" }, file.getfieldlist().Select(f => f.Key).Order());
        // [ADD] is a prefix of [ADDR]. Setting both checks that substitution matches whole
        // bracketed names, so ADD's value does not leak into the command.
        file = Loaded("CR 1000 41[ADDR]0D [ADD]\n");
        file.setfieldvalue(new KeyValuePair<string, string>("ADD", "5"));
        file.setfieldvalue(new KeyValuePair<string, string>("ADDR", "07"));
        Assert.Equal(("A07\r", "5"), (file.GetDecodedCommandElement(0), file.GetDecodedCommandElement(0, CommandFile.CommandResponseType.response)));
    }

    [Fact]
    public void LoadRefusesBadFiles()
    {
        CommandFile file = new CommandFile();
        Assert.False(file.load(Path.Combine(Path.GetTempPath(), "no-such.lds")));
        // Each file must be refused: no commands, a CR without its response, an unclosed bracket,
        // an empty field name, an unknown file version, and a serial line that is one value short.
        Assert.False(file.load(Lds(Header)));
        Assert.False(file.load(Lds(Header + "CR 1000 41\n")));
        Assert.False(file.load(Lds(Header + "CO 1000 41[ADDR0D\n")));
        Assert.False(file.load(Lds(Header + "CO 1000 41[]0D\n")));
        Assert.False(file.load(Lds(Header.Replace("01.00.02", "09.09.09") + "CO 1000 41\n")));
        Assert.False(file.load(Lds(Header.Replace(" 2\n", "\n") + "CO 1000 41\n")));
    }

    [Fact]
    public void AppendAddsCommandsAndFieldsAndKeepsSettings()
    {
        CommandFile file = Loaded("CO 500 41[ADDR]\n");
        // The second argument appends. The commands and fields of both files add up, while the
        // first file's serial settings stay (baud still 9600).
        Assert.True(file.load(Lds("02.00.00\nMore\n2.0\n1200 7 O 1\nCR 100 42[ID] 4F\n"), true));
        Assert.Equal(2, file.numberofcommands);
        Assert.Equal("9600", file.baudrate);
        Assert.Equal(2, file.fieldcount);
        Assert.Equal(CommandFile.CommandTypes.CR, file.getcommand(1).commandtype);
        // A plain load after an append starts over, and "SR 10" with no bracketed names leaves the
        // field list empty.
        Assert.True(file.load(Lds(Header + "SR 10\n")));
        Assert.Equal(1, file.numberofcommands);
        Assert.Empty(file.getfieldlist());
    }

    [Fact]
    public void SerialCodesMapToPortValues()
    {
        CommandFile file = new CommandFile();
        Assert.Equal(new[] { Parity.Odd, Parity.Even, Parity.Mark, Parity.Space, Parity.None },
            new[] { "O", "E", "M", "S", "N" }.Select(file.GetParity));
        // "0" maps to StopBits.None and "1.5" maps to OnePointFive.
        Assert.Equal(new[] { StopBits.None, StopBits.OnePointFive, StopBits.Two, StopBits.One },
            new[] { "0", "1.5", "2", "1" }.Select(file.GetStopBits));
    }
}
