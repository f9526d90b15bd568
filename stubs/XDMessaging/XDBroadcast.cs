// Plain stand-in for the XDMessaging library (not the library): a broadcast appends each message
// as a line to xdmessaging-<channel>.txt in the temp folder, where any process can read it.
using System;
using System.IO;

namespace TheCodeKing.Net.Messaging
{
    public static class XDBroadcast
    {
        public static void SendToChannel(string channel, string message) =>
            File.AppendAllText(Path.Combine(Path.GetTempPath(), "xdmessaging-" + channel + ".txt"), message + Environment.NewLine);
    }
}

namespace XDMessaging
{
    // The library's own namespace, which callers import; it holds nothing they use.
    internal static class Namespace { }
}
