// HPACK (RFC 7541) for the WinHttpHandler stand-in: a full decoder (static and dynamic table,
// Huffman) for the header blocks the server sends, and an encoder that writes every request header
// as a literal without indexing and without Huffman coding, which any decoder accepts.
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace System.Net.Http
{
    internal sealed class HpackDecoder
    {
        // RFC 7541 Appendix A; index 1 is StaticTable[0].
        private static readonly KeyValuePair<string, string>[] StaticTable =
        {
            H(":authority"), H(":method", "GET"), H(":method", "POST"), H(":path", "/"),
            H(":path", "/index.html"), H(":scheme", "http"), H(":scheme", "https"), H(":status", "200"),
            H(":status", "204"), H(":status", "206"), H(":status", "304"), H(":status", "400"),
            H(":status", "404"), H(":status", "500"), H("accept-charset"), H("accept-encoding", "gzip, deflate"),
            H("accept-language"), H("accept-ranges"), H("accept"), H("access-control-allow-origin"),
            H("age"), H("allow"), H("authorization"), H("cache-control"),
            H("content-disposition"), H("content-encoding"), H("content-language"), H("content-length"),
            H("content-location"), H("content-range"), H("content-type"), H("cookie"),
            H("date"), H("etag"), H("expect"), H("expires"),
            H("from"), H("host"), H("if-match"), H("if-modified-since"),
            H("if-none-match"), H("if-range"), H("if-unmodified-since"), H("last-modified"),
            H("link"), H("location"), H("max-forwards"), H("proxy-authenticate"),
            H("proxy-authorization"), H("range"), H("referer"), H("refresh"),
            H("retry-after"), H("server"), H("set-cookie"), H("strict-transport-security"),
            H("transfer-encoding"), H("user-agent"), H("vary"), H("via"),
            H("www-authenticate"),
        };

        // Our SETTINGS_HEADER_TABLE_SIZE is the default, so the server may use at most 4096 octets.
        private const int MaxTableSize = 4096;

        private readonly List<KeyValuePair<string, string>> _table = new List<KeyValuePair<string, string>>(); // newest first
        private int _tableSize;
        private int _tableLimit = MaxTableSize;

        private static KeyValuePair<string, string> H(string name, string value = "") => new KeyValuePair<string, string>(name, value);

        public List<KeyValuePair<string, string>> Decode(byte[] data, int offset, int count)
        {
            var fields = new List<KeyValuePair<string, string>>();
            int pos = offset, end = offset + count;
            while (pos < end)
            {
                byte b = data[pos];
                if ((b & 0x80) != 0)
                {
                    fields.Add(Entry(ReadInteger(data, ref pos, end, 7)));          // indexed field
                }
                else if ((b & 0x40) != 0)
                {
                    var field = ReadLiteral(data, ref pos, end, 6);                 // literal with incremental indexing
                    fields.Add(field);
                    Insert(field);
                }
                else if ((b & 0x20) != 0)
                {
                    // A size update is accepted at any point in the block, whereas RFC 7541 allows
                    // one only at the start of a header block.
                    int limit = ReadInteger(data, ref pos, end, 5);                 // dynamic table size update
                    if (limit > MaxTableSize)
                        throw new IOException("HPACK: table size update above SETTINGS_HEADER_TABLE_SIZE.");
                    _tableLimit = limit;
                    Evict(0);
                }
                else
                {
                    fields.Add(ReadLiteral(data, ref pos, end, 4));                 // literal without indexing / never indexed
                }
            }
            return fields;
        }

        private KeyValuePair<string, string> ReadLiteral(byte[] data, ref int pos, int end, int prefixBits)
        {
            int index = ReadInteger(data, ref pos, end, prefixBits);
            string name = index == 0 ? ReadString(data, ref pos, end) : Entry(index).Key;
            return new KeyValuePair<string, string>(name, ReadString(data, ref pos, end));
        }

        private KeyValuePair<string, string> Entry(int index)
        {
            if (index >= 1 && index <= StaticTable.Length)
                return StaticTable[index - 1];
            int dynamicIndex = index - StaticTable.Length - 1;
            if (dynamicIndex >= 0 && dynamicIndex < _table.Count)
                return _table[dynamicIndex];
            throw new IOException("HPACK: invalid table index " + index + ".");
        }

        private void Insert(KeyValuePair<string, string> field)
        {
            int size = field.Key.Length + field.Value.Length + 32; // strings hold one char per octet
            Evict(size);
            if (size <= _tableLimit) // a larger entry just empties the table
            {
                _table.Insert(0, field);
                _tableSize += size;
            }
        }

        private void Evict(int room)
        {
            while (_table.Count > 0 && _tableSize + room > _tableLimit)
            {
                var last = _table[_table.Count - 1];
                _tableSize -= last.Key.Length + last.Value.Length + 32;
                _table.RemoveAt(_table.Count - 1);
            }
        }

        private static int ReadInteger(byte[] data, ref int pos, int end, int prefixBits)
        {
            int max = (1 << prefixBits) - 1;
            int value = data[pos++] & max;
            if (value < max)
                return value;
            int shift = 0;
            byte b;
            do
            {
                if (pos >= end || shift > 21)
                    throw new IOException("HPACK: bad integer.");
                b = data[pos++];
                value += (b & 0x7f) << shift;
                shift += 7;
            } while ((b & 0x80) != 0);
            return value;
        }

        private static string ReadString(byte[] data, ref int pos, int end)
        {
            if (pos >= end)
                throw new IOException("HPACK: truncated string.");
            bool huffman = (data[pos] & 0x80) != 0;
            int length = ReadInteger(data, ref pos, end, 7);
            if (length > end - pos)
                throw new IOException("HPACK: truncated string.");
            string s = huffman ? Huffman.Decode(data, pos, length) : Latin1(data, pos, length);
            pos += length;
            return s;
        }

        private static string Latin1(byte[] data, int offset, int count)
        {
            var chars = new char[count];
            for (int i = 0; i < count; i++)
                chars[i] = (char)data[offset + i];
            return new string(chars);
        }
    }

    internal static class HpackEncoder
    {
        // "Literal header field without indexing, new name" (RFC 7541 6.2.2), plain octets.
        public static void WriteLiteral(Stream block, string name, string value)
        {
            block.WriteByte(0x00);
            WriteString(block, name);
            WriteString(block, value);
        }

        private static void WriteString(Stream block, string s)
        {
            WriteInteger(block, s.Length, 7);
            foreach (char c in s)
                block.WriteByte((byte)c); // header text is ASCII (Latin-1 at most)
        }

        private static void WriteInteger(Stream block, int value, int prefixBits)
        {
            int max = (1 << prefixBits) - 1;
            if (value < max)
            {
                block.WriteByte((byte)value);
                return;
            }
            block.WriteByte((byte)max);
            value -= max;
            while (value >= 0x80)
            {
                block.WriteByte((byte)(value & 0x7f | 0x80));
                value >>= 7;
            }
            block.WriteByte((byte)value);
        }
    }

    internal static class Huffman
    {
        // RFC 7541 Appendix B: code (right-aligned) and bit length of symbols 0..255 and EOS (256).
        private static readonly uint[] Codes =
        {
            0x1ff8, 0x7fffd8, 0xfffffe2, 0xfffffe3, 0xfffffe4, 0xfffffe5, 0xfffffe6, 0xfffffe7,
            0xfffffe8, 0xffffea, 0x3ffffffc, 0xfffffe9, 0xfffffea, 0x3ffffffd, 0xfffffeb, 0xfffffec,
            0xfffffed, 0xfffffee, 0xfffffef, 0xffffff0, 0xffffff1, 0xffffff2, 0x3ffffffe, 0xffffff3,
            0xffffff4, 0xffffff5, 0xffffff6, 0xffffff7, 0xffffff8, 0xffffff9, 0xffffffa, 0xffffffb,
            0x14, 0x3f8, 0x3f9, 0xffa, 0x1ff9, 0x15, 0xf8, 0x7fa,
            0x3fa, 0x3fb, 0xf9, 0x7fb, 0xfa, 0x16, 0x17, 0x18,
            0x0, 0x1, 0x2, 0x19, 0x1a, 0x1b, 0x1c, 0x1d,
            0x1e, 0x1f, 0x5c, 0xfb, 0x7ffc, 0x20, 0xffb, 0x3fc,
            0x1ffa, 0x21, 0x5d, 0x5e, 0x5f, 0x60, 0x61, 0x62,
            0x63, 0x64, 0x65, 0x66, 0x67, 0x68, 0x69, 0x6a,
            0x6b, 0x6c, 0x6d, 0x6e, 0x6f, 0x70, 0x71, 0x72,
            0xfc, 0x73, 0xfd, 0x1ffb, 0x7fff0, 0x1ffc, 0x3ffc, 0x22,
            0x7ffd, 0x3, 0x23, 0x4, 0x24, 0x5, 0x25, 0x26,
            0x27, 0x6, 0x74, 0x75, 0x28, 0x29, 0x2a, 0x7,
            0x2b, 0x76, 0x2c, 0x8, 0x9, 0x2d, 0x77, 0x78,
            0x79, 0x7a, 0x7b, 0x7ffe, 0x7fc, 0x3ffd, 0x1ffd, 0xffffffc,
            0xfffe6, 0x3fffd2, 0xfffe7, 0xfffe8, 0x3fffd3, 0x3fffd4, 0x3fffd5, 0x7fffd9,
            0x3fffd6, 0x7fffda, 0x7fffdb, 0x7fffdc, 0x7fffdd, 0x7fffde, 0xffffeb, 0x7fffdf,
            0xffffec, 0xffffed, 0x3fffd7, 0x7fffe0, 0xffffee, 0x7fffe1, 0x7fffe2, 0x7fffe3,
            0x7fffe4, 0x1fffdc, 0x3fffd8, 0x7fffe5, 0x3fffd9, 0x7fffe6, 0x7fffe7, 0xffffef,
            0x3fffda, 0x1fffdd, 0xfffe9, 0x3fffdb, 0x3fffdc, 0x7fffe8, 0x7fffe9, 0x1fffde,
            0x7fffea, 0x3fffdd, 0x3fffde, 0xfffff0, 0x1fffdf, 0x3fffdf, 0x7fffeb, 0x7fffec,
            0x1fffe0, 0x1fffe1, 0x3fffe0, 0x1fffe2, 0x7fffed, 0x3fffe1, 0x7fffee, 0x7fffef,
            0xfffea, 0x3fffe2, 0x3fffe3, 0x3fffe4, 0x7ffff0, 0x3fffe5, 0x3fffe6, 0x7ffff1,
            0x3ffffe0, 0x3ffffe1, 0xfffeb, 0x7fff1, 0x3fffe7, 0x7ffff2, 0x3fffe8, 0x1ffffec,
            0x3ffffe2, 0x3ffffe3, 0x3ffffe4, 0x7ffffde, 0x7ffffdf, 0x3ffffe5, 0xfffff1, 0x1ffffed,
            0x7fff2, 0x1fffe3, 0x3ffffe6, 0x7ffffe0, 0x7ffffe1, 0x3ffffe7, 0x7ffffe2, 0xfffff2,
            0x1fffe4, 0x1fffe5, 0x3ffffe8, 0x3ffffe9, 0xffffffd, 0x7ffffe3, 0x7ffffe4, 0x7ffffe5,
            0xfffec, 0xfffff3, 0xfffed, 0x1fffe6, 0x3fffe9, 0x1fffe7, 0x1fffe8, 0x7ffff3,
            0x3fffea, 0x3fffeb, 0x1ffffee, 0x1ffffef, 0xfffff4, 0xfffff5, 0x3ffffea, 0x7ffff4,
            0x3ffffeb, 0x7ffffe6, 0x3ffffec, 0x3ffffed, 0x7ffffe7, 0x7ffffe8, 0x7ffffe9, 0x7ffffea,
            0x7ffffeb, 0xffffffe, 0x7ffffec, 0x7ffffed, 0x7ffffee, 0x7ffffef, 0x7fffff0, 0x3ffffee,
            0x3fffffff
        };

        private static readonly byte[] Lengths =
        {
            13, 23, 28, 28, 28, 28, 28, 28, 28, 24, 30, 28, 28, 30, 28, 28,
            28, 28, 28, 28, 28, 28, 30, 28, 28, 28, 28, 28, 28, 28, 28, 28,
            6, 10, 10, 12, 13, 6, 8, 11, 10, 10, 8, 11, 8, 6, 6, 6,
            5, 5, 5, 6, 6, 6, 6, 6, 6, 6, 7, 8, 15, 6, 12, 10,
            13, 6, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7,
            7, 7, 7, 7, 7, 7, 7, 7, 8, 7, 8, 13, 19, 13, 14, 6,
            15, 5, 6, 5, 6, 5, 6, 6, 6, 5, 7, 7, 6, 6, 6, 5,
            6, 7, 6, 5, 5, 6, 7, 7, 7, 7, 7, 15, 11, 14, 13, 28,
            20, 22, 20, 20, 22, 22, 22, 23, 22, 23, 23, 23, 23, 23, 24, 23,
            24, 24, 22, 23, 24, 23, 23, 23, 23, 21, 22, 23, 22, 23, 23, 24,
            22, 21, 20, 22, 22, 23, 23, 21, 23, 22, 22, 24, 21, 22, 23, 23,
            21, 21, 22, 21, 23, 22, 23, 23, 20, 22, 22, 22, 23, 22, 22, 23,
            26, 26, 20, 19, 22, 23, 22, 25, 26, 26, 26, 27, 27, 26, 24, 25,
            19, 21, 26, 27, 27, 26, 27, 24, 21, 21, 26, 26, 28, 27, 27, 27,
            20, 24, 20, 21, 22, 21, 21, 23, 22, 22, 25, 25, 24, 24, 26, 23,
            26, 27, 26, 26, 27, 27, 27, 27, 27, 28, 27, 27, 27, 27, 27, 26,
            30
        };

        // Binary decoding tree: node n has its children at Tree[2n] (bit 0) and Tree[2n+1] (bit 1);
        // a positive entry is a child node, a negative one is ~symbol (a leaf). Node 0 is the root.
        private static readonly int[] Tree = BuildTree();

        private static int[] BuildTree()
        {
            var tree = new List<int> { 0, 0 };
            for (int symbol = 0; symbol < Codes.Length; symbol++)
            {
                int node = 0;
                for (int bit = Lengths[symbol] - 1; bit >= 0; bit--)
                {
                    int slot = 2 * node + (int)((Codes[symbol] >> bit) & 1);
                    if (bit == 0)
                    {
                        tree[slot] = ~symbol;
                    }
                    else
                    {
                        if (tree[slot] == 0)
                        {
                            tree[slot] = tree.Count / 2;
                            tree.Add(0);
                            tree.Add(0);
                        }
                        node = tree[slot];
                    }
                }
            }
            return tree.ToArray();
        }

        public static string Decode(byte[] data, int offset, int count)
        {
            var text = new StringBuilder(count * 8 / 5);
            int node = 0, depth = 0;
            bool onlyOnes = true;
            for (int i = offset; i < offset + count; i++)
            {
                for (int shift = 7; shift >= 0; shift--)
                {
                    int bit = (data[i] >> shift) & 1;
                    int next = Tree[2 * node + bit];
                    if (next < 0)
                    {
                        if (~next == 256)
                            throw new IOException("HPACK: EOS in Huffman string.");
                        text.Append((char)~next);
                        node = depth = 0;
                        onlyOnes = true;
                    }
                    else
                    {
                        node = next;
                        depth++;
                        onlyOnes &= bit == 1;
                    }
                }
            }
            // The string may only end in fewer than 8 padding bits, all ones (a prefix of EOS).
            if (depth > 7 || !onlyOnes)
                throw new IOException("HPACK: bad Huffman padding.");
            return text.ToString();
        }
    }
}
