using System;
using devconfiglibClr;

// Lists the ports, opens the one named first on the command line, prints its XML summary, then
// sets the setting given as ID=VALUE and commits it.
Console.WriteLine("Ports:\n" + devconfig.listandgetserialports());
if (args.Length == 0) {
    Console.WriteLine("Name a port, and optionally ID=VALUE.");
    return 1;
}
int opened = devconfig.open(args[0], 115200);
if (opened != (int)devconfig.returntype.success) {
    Console.WriteLine($"Open {args[0]} failed: {(devconfig.returntype)opened}");
    return 1;
}
Console.WriteLine(devconfig.makeandgetXMLsummary());
if (args.Length > 1) {
    string[] pair = args[1].Split('=', 2);
    int id = int.Parse(pair[0]);
    Console.WriteLine($"Setting {id} was \"{devconfig.getsetting(id).value}\"");
    Console.WriteLine($"Set {id} to \"{pair[1]}\": {(devconfig.returntype)devconfig.setsetting(id, pair[1])}");
    Console.WriteLine($"Commit: {(devconfig.returntype)devconfig.commit()}");
} else {
    devconfig.cancel();
}
return 0;
