/*
 * Computes a 32-bit checksum in the same table-driven, least-significant-bit-first way, with the
 * 256-entry table built once in the static constructor and ComputeChecksum folding each byte
 * through it.
 */
using System;

namespace WelsaLio._Crc
{
    public static class Crc32
    {
        private static uint[] table;
        static Crc32()
        {
            uint polynomial = 0xedb88320;
            table = new uint[256];
            uint value = 0;

            for (uint i = 0; i <= table.Length - 1; i++)
            {
                value = i;
                for (int bit = 8; bit >= 1; bit += -1)
                {
                    if ((value & 1) == 1)
                    {
                        value = Convert.ToUInt32((value >> 1) ^ polynomial);
                    }
                    else
                    {
                        value >>= 1;
                    }
                }

                table[i] = value;
            }
        }

        public static uint ComputeChecksum(byte[] bytes)
        {
            // Starting at all ones and inverting the result makes an empty array return 0. Each
            // step indexes the table by the low byte of the running value XOR the next input byte.
            uint crc = 0xffffffff;
            for (int i = 0; i <= bytes.Length - 1; i++)
            {
                var index = Convert.ToByte(((uint)(crc & 0xFF)) ^ bytes[i]);
                crc = Convert.ToUInt32((crc >> 8) ^ table[index]);
            }

            return ~crc;
        }
    }
}
