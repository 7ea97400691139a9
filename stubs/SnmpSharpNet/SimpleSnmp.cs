// Stand-in for the SnmpSharpNet library: a small SNMPv1 client (GetRequest/GetResponse, BER
// encoded, over UDP port 161) with only the members that 002_Devicetester calls.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace SnmpSharpNet
{
    /// <summary>
    /// Only SNMPv1 exists in this stub; SnmpSharpNet's SnmpVersion also has Ver2 and Ver3.
    /// </summary>
    public enum SnmpVersion { Ver1 = 0 }

    /// <summary>A value of a variable binding.</summary>
    public class AsnType
    {
        internal byte Tag;
        internal byte[] Data = new byte[0];

        public override string ToString()
        {
            switch (Tag)
            {
                case 0x02: case 0x41: case 0x42: case 0x43: case 0x46: // INTEGER, Counter, Gauge, TimeTicks, Counter64
                    return SimpleSnmp.ToInt(Data).ToString();
                case 0x40: return Data.Length == 4 ? new IPAddress(Data).ToString() : "";
                case 0x05: return "Null";
                default: return BitConverter.ToString(Data);
            }
        }
    }

    public class OctetString : AsnType
    {
        public int Length { get { return Data.Length; } }
        public byte this[int index] { get { return Data[index]; } }
        public override string ToString() { return Encoding.UTF8.GetString(Data); }
    }

    public class Oid : AsnType
    {
        internal uint[] Arcs;

        /// <summary>
        /// This constructor is internal here, so callers can't build an Oid from a string, while
        /// SnmpSharpNet's Oid has a public string constructor.
        /// </summary>
        internal Oid(string dotted)
        {
            Arcs = dotted.Trim('.').Split('.').Select(uint.Parse).ToArray();
            if (Arcs.Length < 2) throw new ArgumentException("OID needs two arcs at least: " + dotted);
            var b = new List<byte> { (byte)(Arcs[0] * 40 + Arcs[1]) };
            for (int i = 2; i < Arcs.Length; i++)
            {
                var chunk = new Stack<byte>();
                uint a = Arcs[i];
                chunk.Push((byte)(a & 0x7f));
                while ((a >>= 7) != 0) chunk.Push((byte)(0x80 | (a & 0x7f)));
                b.AddRange(chunk);
            }
            Tag = 0x06;
            Data = b.ToArray();
        }

        internal Oid(byte[] data)
        {
            var arcs = new List<uint>();
            uint a = 0;
            for (int i = 0; i < data.Length; i++)
            {
                a = (a << 7) | (uint)(data[i] & 0x7f);
                if ((data[i] & 0x80) != 0) continue;
                if (arcs.Count == 0) { arcs.Add(Math.Min(a / 40, 2)); arcs.Add(a - arcs[0] * 40); }
                else arcs.Add(a);
                a = 0;
            }
            Tag = 0x06;
            Data = data;
            Arcs = arcs.ToArray();
        }

        public override string ToString() { return string.Join(".", Arcs); }
        public override bool Equals(object obj) { return obj is Oid && ToString() == obj.ToString(); }
        public override int GetHashCode() { return ToString().GetHashCode(); }
    }

    /// <summary>SNMP GetRequest to one agent with one community.</summary>
    public class SimpleSnmp
    {
        /// <summary>
        /// The timeout in milliseconds and the retry count are fixed in this stub; SnmpSharpNet's
        /// SimpleSnmp exposes both as settable properties.
        /// </summary>
        const int Timeout = 2000, Retry = 1;
        readonly IPAddress _peer;
        readonly string _community;
        static int _requestId = new Random().Next(1, 0x7fffffff);

        public SimpleSnmp(string peerName, string community)
        {
            _community = community;
            try { _peer = Dns.GetHostAddresses(peerName).FirstOrDefault(a => a.AddressFamily == AddressFamily.InterNetwork); }
            catch (Exception) { _peer = null; }
        }

        /// <summary>True when the agent's name resolved to an IPv4 address and a community is set.</summary>
        public bool Valid { get { return _peer != null && !string.IsNullOrEmpty(_community); } }

        /// <summary>Values of the OIDs in the order asked, or null on a timeout, a bad answer or an error status.</summary>
        public Dictionary<Oid, AsnType> Get(SnmpVersion version, string[] oidList)
        {
            if (!Valid) return null;
            int id = System.Threading.Interlocked.Increment(ref _requestId) & 0x7fffffff;
            var bindings = new MemoryStream();
            foreach (string s in oidList)
                Tlv(bindings, 0x30, Concat(Tlv(0x06, new Oid(s).Data), Tlv(0x05, new byte[0])));
            byte[] pdu = Tlv(0xA0, Concat(Int(id), Int(0), Int(0), Tlv(0x30, bindings.ToArray())));
            byte[] request = Tlv(0x30, Concat(Int((int)version), Tlv(0x04, Encoding.ASCII.GetBytes(_community)), pdu));

            using (var udp = new UdpClient(AddressFamily.InterNetwork))
            {
                udp.Client.ReceiveTimeout = Timeout;
                udp.Connect(_peer, 161);
                for (int attempt = 0; attempt <= Retry; attempt++)
                {
                    udp.Send(request, request.Length);
                    var deadline = DateTime.UtcNow.AddMilliseconds(Timeout);
                    while (DateTime.UtcNow < deadline)
                    {
                        byte[] answer;
                        IPEndPoint from = null;
                        try { answer = udp.Receive(ref from); }
                        catch (SocketException) { break; }
                        var result = Parse(answer, id);
                        if (result != null) return result.Item1 ? result.Item2 : null;
                    }
                }
            }
            return null;
        }

        // Returns null when the datagram is not the answer to this request, else (ok, values).
        static Tuple<bool, Dictionary<Oid, AsnType>> Parse(byte[] msg, int id)
        {
            try
            {
                int pos = 0;
                var message = new Reader(Read(msg, ref pos, 0x30));
                message.Next(0x02); // version
                message.Next(0x04); // community
                var pdu = new Reader(message.Next(0xA2));
                if (ToInt(pdu.Next(0x02)) != id) return null;
                long status = ToInt(pdu.Next(0x02));
                pdu.Next(0x02); // error index
                if (status != 0) return Tuple.Create(false, (Dictionary<Oid, AsnType>)null);
                var list = new Reader(pdu.Next(0x30));
                var values = new Dictionary<Oid, AsnType>();
                while (!list.End)
                {
                    var vb = new Reader(list.Next(0x30));
                    var oid = new Oid(vb.Next(0x06));
                    byte tag;
                    byte[] data = vb.Next(out tag);
                    // Only OctetString and Oid get their own classes here; other values stay plain
                    // AsnType, where SnmpSharpNet returns typed classes such as Integer32 or
                    // TimeTicks.
                    AsnType value = tag == 0x04 ? new OctetString() : tag == 0x06 ? new Oid(data) : new AsnType();
                    value.Tag = tag;
                    value.Data = data;
                    values[oid] = value;
                }
                return Tuple.Create(true, values);
            }
            catch (InvalidDataException) { return null; }
        }

        class Reader
        {
            readonly byte[] _buf;
            int _pos;
            public Reader(byte[] buf) { _buf = buf; }
            public bool End { get { return _pos >= _buf.Length; } }
            public byte[] Next(byte tag) { return Read(_buf, ref _pos, tag); }
            public byte[] Next(out byte tag)
            {
                if (End) throw new InvalidDataException();
                tag = _buf[_pos];
                return Read(_buf, ref _pos, tag);
            }
        }

        static byte[] Read(byte[] buf, ref int pos, byte tag)
        {
            if (pos + 2 > buf.Length || buf[pos] != tag) throw new InvalidDataException();
            int len = buf[pos + 1];
            pos += 2;
            if (len >= 0x80)
            {
                int n = len & 0x7f;
                if (n == 0 || n > 3 || pos + n > buf.Length) throw new InvalidDataException();
                len = 0;
                for (int i = 0; i < n; i++) len = (len << 8) | buf[pos++];
            }
            if (pos + len > buf.Length) throw new InvalidDataException();
            var value = new byte[len];
            Array.Copy(buf, pos, value, 0, len);
            pos += len;
            return value;
        }

        internal static long ToInt(byte[] data)
        {
            long v = data.Length > 0 && data[0] >= 0x80 ? -1 : 0;
            foreach (byte b in data) v = (v << 8) | b;
            return v;
        }

        static byte[] Int(int value)
        {
            var b = new List<byte>(BitConverter.GetBytes(value).Reverse());
            while (b.Count > 1 && ((b[0] == 0 && b[1] < 0x80) || (b[0] == 0xff && b[1] >= 0x80))) b.RemoveAt(0);
            return Tlv(0x02, b.ToArray());
        }

        static byte[] Tlv(byte tag, byte[] value)
        {
            var s = new MemoryStream();
            Tlv(s, tag, value);
            return s.ToArray();
        }

        static void Tlv(Stream s, byte tag, byte[] value)
        {
            s.WriteByte(tag);
            int len = value.Length;
            if (len < 0x80) s.WriteByte((byte)len);
            else if (len < 0x100) { s.WriteByte(0x81); s.WriteByte((byte)len); }
            else { s.WriteByte(0x82); s.WriteByte((byte)(len >> 8)); s.WriteByte((byte)len); }
            s.Write(value, 0, len);
        }

        static byte[] Concat(params byte[][] parts) { return parts.SelectMany(p => p).ToArray(); }
    }
}
