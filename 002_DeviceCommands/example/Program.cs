/*
 * Loading must succeed before anything else runs, and the field values are applied before any
 * printing, so decoded commands already carry them. GetParity and GetStopBits turn the header's
 * serial codes into System.IO.Ports enum names, and each command lists only the
 * CommandResponseType parts that do not decode to empty text.
 */
using System;
using System.Collections.Generic;
using DeviceCommands;

// Loads the LDS file named first on the command line, sets the NAME=VALUE fields that follow,
// and prints each command's type and decoded parts.
CommandFile file = new CommandFile();
if (args.Length == 0 || !file.load(args[0])) {
    Console.WriteLine("Load failed: " + (args.Length == 0 ? "no file given" : args[0]));
    return 1;
}
for (int i = 1; i < args.Length; i++) {
    // The limit of 2 keeps any further '=' inside the value, and an argument without '=' sets that
    // name to the empty string; the tests expect names that the file does not declare to be
    // ignored.
    string[] pair = args[i].Split('=', 2);
    file.setfieldvalue(new KeyValuePair<string, string>(pair[0], pair.Length > 1 ? pair[1] : ""));
}
Console.WriteLine($"{file.description} (version {file.fileversion}), serial {file.baudrate} {file.databits} {file.GetParity(file.parity)} {file.GetStopBits(file.stopbits)}");
foreach (KeyValuePair<string, string> field in file.getfieldlist()) {
    Console.WriteLine($"field {field.Key} = \"{field.Value}\"");
}
for (int i = 0; i < file.numberofcommands; i++) {
    Console.Write(file.getcommand(i).commandtype.ToString());
    foreach (CommandFile.CommandResponseType part in Enum.GetValues<CommandFile.CommandResponseType>()) {
        string text = file.GetDecodedCommandElement(i, part);
        if (text != string.Empty) {
            // CR and LF are shown as \r and \n so that decoded control characters keep each
            // command on one output line.
            Console.Write($" {part}=\"{text.Replace("\r", "\\r").Replace("\n", "\\n")}\"");
        }
    }
    Console.WriteLine();
}
return 0;
