// Opens the receipt printer over TCP, sends one line and prints the reply.
// Usage: Example.exe [address] [port] [line]   (defaults: 127.0.0.1 9100 "1234ABC")
using System;
using Custom.GarraTo;
using Custom.GarraTo.Enums;

class Program
{
    static int Main(string[] args)
    {
        string address = args.Length > 0 ? args[0] : "127.0.0.1";
        int port = args.Length > 1 ? int.Parse(args[1]) : 9100;
        string line = args.Length > 2 ? args[2] : "1234ABC";

        GarraTo printer = new GarraTo();
        printer.CurrentProtocol = ProtocolTypeEnum.Tcp_Ip;
        printer.CharACK = 'A';
        printer.CharNACK = 'N';

        int result = printer.CEFOpenEth(address, port);
        Console.WriteLine("open: " + result);
        if (result != 0)
            return result;

        Console.WriteLine("write: " + printer.CEFWrite(line));
        string reply;
        Console.WriteLine("read: " + printer.CEFRead(line.Substring(0, 4), out reply) + " reply: " + reply);
        Console.WriteLine("close: " + printer.CEFClose());
        return 0;
    }
}
