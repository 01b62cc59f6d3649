/*
 * Computes a 16-bit checksum by the table-driven, least-significant-bit-first method: the static
 * constructor fills a 256-entry table once, and ComputeChecksum folds each input byte through it.
 */
using System;

namespace WelsaLio._Crc
{
    public class CRC16
    {
        private static ushort[] table;
        static CRC16()
        {
            ushort polynomial = 40961;
            table = new ushort[256];
            ushort value = 0;
            for (ushort i = 0; i <= table.Length - 1; i++)
            {
                // Each entry is the index shifted right eight times, XORing in the polynomial
                // whenever the bit shifted out was 1.
                value = i;
                for (int bit = 8; bit >= 1; bit += -1)
                {
                    if ((value & 1) == 1)
                    {
                        value = Convert.ToUInt16((value >> 1) ^ polynomial);
                    }
                    else
                    {
                        value >>= 1;
                    }
                }
                table[i] = value;
            }
        }
        public static ushort ComputeChecksum(byte[] bytes)
        {
            // The checksum starts from 0 and is inverted at the end, so an empty array yields
            // 0xFFFF and a null array throws.
            ushort crc = 0;
            for (int i = 0; i <= bytes.Length - 1; i++)
            {
                var index = Convert.ToByte((crc & 0xFF) ^ bytes[i]);
                crc = Convert.ToUInt16((crc >> 8) ^ table[index]);
            }
            return (ushort)~crc;
        }
    };
}
