// Tests of the printer library over TCP against the receipt-printer stand-in (stubs/Devices, 127.0.0.1:9100),
// which keeps every frame it received in .run/devices/printer.jsonl.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Web.Script.Serialization;
using Custom.GarraTo;
using Custom.GarraTo.Enums;
using Custom.GarraTo.PrinterCodePages;
using Xunit;

public class GarraToTests
{
    /// <summary>
    /// Walks up from the test run's base directory to the first folder holding BackEnd.sln, so the
    /// tests must run inside that tree; the journal path is built under it whether or not the file
    /// exists yet.
    /// </summary>
    static string Journal()
    {
        DirectoryInfo d = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
        while (!File.Exists(Path.Combine(d.FullName, "BackEnd.sln")))
            d = d.Parent;
        return Path.Combine(d.FullName, ".run", "devices", "printer.jsonl");
    }

    /// <summary>Frames the printer received on the connection that carried the given command, in order.</summary>
    static List<Dictionary<string, object>> FramesWith(string command)
    {
        // Each journal line is one JSON object, and the tests read its "frame", "conn" and "ok"
        // keys. The last frame that contains the command is taken, so an older match from an
        // earlier run does not win. Every frame of that connection is then returned in file order,
        // the ping included.
        var all = File.ReadAllLines(Journal()).Select(l => new JavaScriptSerializer().Deserialize<Dictionary<string, object>>(l)).ToList();
        object conn = all.Last(f => ((string)f["frame"]).Contains(command))["conn"];
        return all.Where(f => f["conn"].Equals(conn)).ToList();
    }

    static string Frame(string id, string command)
    {
        // The check adds the char codes of the id, of the "0" (0x30) and of the command, mod 100.
        // For id "00" and command "AB" that is 48+48+48+65+66 = 275, so the check is "75" and the
        // frame is STX, "000AB75", ETX.
        int check = (0x30 + id[0] + id[1] + command.Sum(c => (int)c)) % 100;
        return "\u0002" + id + "0" + command + check.ToString("00") + "\u0003";
    }

    [Fact]
    public void EachLineOnItsOwnConnection_PingThenFrame_IdsRunOn()
    {
        // The low digits of the tick count make this run's lines distinct in a journal that
        // earlier runs also filled.
        string tag = DateTime.Now.Ticks.ToString().Substring(10);
        // CharACK 'A' is the character the reply assertion below checks for.
        var printer = new GarraTo { CurrentProtocol = ProtocolTypeEnum.Tcp_Ip, CharACK = 'A' };
        for (int i = 0; i < 2; i++)
        {
            string line = "PRN" + i + tag;
            Assert.Equal(0, printer.CEFOpenEth("127.0.0.1", 9100));
            Assert.Equal(0, printer.CEFWrite(line));
            // Only the first four characters, such as "PRN0", are passed as the read's command.
            Assert.Equal(0, printer.CEFRead(line.Substring(0, 4), out string reply, 5000));
            Assert.Equal("A", reply);
            Assert.Equal(0, printer.CEFClose());
            Assert.False(printer.EthernetPortIsOpened);

            var frames = FramesWith(line);
            Assert.Equal(new[] { Frame((2 * i).ToString("00"), CEFCommand.Ping.Id.ToString()), Frame((2 * i + 1).ToString("00"), line) },
                         frames.Select(f => (string)f["frame"]).ToArray());
            Assert.All(frames, f => Assert.True((bool)f["ok"]));
        }
    }

    [Fact]
    public void Latin5Page_EncodesTheLineAndItsCheck()
    {
        string line = "ENC" + DateTime.Now.Ticks.ToString().Substring(10) + "\u011f";   // ğ is 0xF0 in Latin 5
        var printer = new GarraTo { CurrentProtocol = ProtocolTypeEnum.Tcp_Ip, EncodingType = EncodingTypeEnum.InterPoint_82_TCPIP__LATIN_5_Multilingual };
        Assert.Equal(0, printer.CEFOpenEth("127.0.0.1", 9100));
        Assert.Equal(0, printer.CEFWrite(line));
        Assert.Equal(0, printer.CEFRead(line.Substring(0, 4), out string reply, 5000));
        Assert.Equal("", reply);                       // ACK dropped by default
        printer.CEFClose();

        var sent = FramesWith(line.Substring(0, line.Length - 1)).Last();
        // On a fresh instance the open's ping takes id 00, as in the first test, so the line gets
        // 01.
        Assert.Equal(Frame("01", line.Substring(0, line.Length - 1) + "\u00f0"), (string)sent["frame"]);
        Assert.True((bool)sent["ok"]);
    }

    [Fact]
    public void ErrorCodes_NothingOpen_Refused_Silent()
    {
        var printer = new GarraTo { CurrentProtocol = ProtocolTypeEnum.Tcp_Ip };
        // With no port open, write and read give 106 and close gives 201.
        Assert.Equal(106, printer.CEFWrite("ABCD"));
        Assert.Equal(106, printer.CEFRead("ABCD", out string reply));
        Assert.Equal(201, printer.CEFClose());

        // Binding port 0 lets the OS pick a free port. Stopping the listener at once leaves
        // nothing there, so the connect is refused.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        int port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        Assert.Equal(201, printer.CEFOpenEth("127.0.0.1", port));
        Assert.False(printer.EthernetPortIsOpened);

        listener = new TcpListener(IPAddress.Loopback, 0);    // accepts, never answers
        listener.Start();
        port = ((IPEndPoint)listener.LocalEndpoint).Port;
        // A started TcpListener completes the TCP handshake from its backlog without Accept, so
        // the connect succeeds. The unsafe open returns 0 although nothing ever replies.
        Assert.Equal(0, printer.CEFOpenEthUnSafe("127.0.0.1", port));
        // A USB open on "none" gives 102, and the write that follows still expects the Ethernet
        // connection to be usable.
        Assert.Equal(102, printer.CEFOpenUSBUnSafe("none"));
        Assert.Equal(0, printer.CEFWrite("ABCD"));
        // Nothing answers, so the read with a 300 timeout ends in 203.
        Assert.Equal(203, printer.CEFRead("ABCD", out reply, 300));
        Assert.Equal(0, printer.CEFClose());
        listener.Stop();
    }
}
