/*
 * Hands out pooled byte arrays for the tunnel loops: one pool for TCP operations and the shared
 * pool for the rest. A rented array may be longer than asked for.
 */
using System.Buffers;

namespace MELDAREL.velneVia.L4ToGrpc.Classes
{
    public static class TransparentBufferManager
    {
        private static readonly ArrayPool<byte> _tcpPool = ArrayPool<byte>.Create();

        private static ArrayPool<byte> Pool(bool isTcpOperation) => isTcpOperation ? _tcpPool : ArrayPool<byte>.Shared;

        public static byte[] RentOptimal(int size, bool isTcpOperation) => Pool(isTcpOperation).Rent(size);

        public static void Return(byte[] buffer, bool isTcpOperation) => Pool(isTcpOperation).Return(buffer);
    }
}
