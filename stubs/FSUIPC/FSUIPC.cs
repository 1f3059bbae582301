// Stand-in for the FSUIPC client library, with FS9 behind it. The simulator is any TCP listener
// at the setting FS9_SIM (host:port, default 127.0.0.1:5009). Each Process sends it one line with
// every declared offset's current value in declaration order, like "0x3110=66616 0x3114=0".
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.Text;

namespace FSUIPC
{
    public enum FSUIPCError
    {
        FSUIPC_ERR_OPEN,
        FSUIPC_ERR_SENDMSG
    }

    public class FSUIPCException : Exception
    {
        public FSUIPCException(FSUIPCError code, string message, Exception inner) : base(message, inner)
        {
            FSUIPCErrorCode = code;
        }

        public FSUIPCError FSUIPCErrorCode { get; private set; }
    }

    public class Offset<T>
    {
        readonly int address;

        public Offset(int address)
        {
            this.address = address;
            FSUIPCConnection.Declare(this);
        }

        public T Value { get; set; }

        public override string ToString()
        {
            return string.Format("0x{0:X4}={1}", address, Value);
        }
    }

    public static class FSUIPCConnection
    {
        static readonly List<object> offsets = new List<object>();
        static TcpClient simulator;

        internal static void Declare(object offset)
        {
            lock (offsets) offsets.Add(offset);
        }

        public static void Open()
        {
            string[] sim = (Environment.GetEnvironmentVariable("FS9_SIM") ?? "127.0.0.1:5009").Split(':');
            try
            {
                simulator = new TcpClient(sim[0], int.Parse(sim[1]));
            }
            catch (SocketException ex)
            {
                throw new FSUIPCException(FSUIPCError.FSUIPC_ERR_OPEN, "Flight Simulator is not running", ex);
            }
        }

        public static void Process()
        {
            string line;
            lock (offsets) line = string.Join(" ", offsets) + "\n";
            try
            {
                // A listener that has gone reads as readable with nothing to read.
                if (simulator == null || simulator.Client.Poll(0, SelectMode.SelectRead) && simulator.Client.Available == 0)
                    throw new IOException("no connection with the simulator");
                byte[] data = Encoding.ASCII.GetBytes(line);
                simulator.GetStream().Write(data, 0, data.Length);
            }
            catch (Exception ex) when (ex is IOException || ex is SocketException)
            {
                throw new FSUIPCException(FSUIPCError.FSUIPC_ERR_SENDMSG, "Cannot send to Flight Simulator", ex);
            }
        }
    }
}
