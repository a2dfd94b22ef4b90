using System;
using System.IO.Ports;
using System.Threading;

// Opens the port named on the command line, writes a line and prints what comes back within a
// second.
if (args.Length == 0) {
    Console.WriteLine("Name a serial port.");
    return 1;
}
BrimeRex.BrimeRex port = new BrimeRex.BrimeRex();
if (!port.Open(args[0], 9600, 8, Parity.None, StopBits.One)) {
    Console.WriteLine("Could not open " + args[0]);
    return 1;
}
string line = args.Length > 1 ? args[1] : "Hello from BrimeRex";
Console.WriteLine($"Sent at {port.CurrentBaud()} baud: {line}");
port.Write(line + "\n");
Thread.Sleep(1000);
Console.WriteLine("Received: " + port.Read().TrimEnd());
port.Close();
return 0;
