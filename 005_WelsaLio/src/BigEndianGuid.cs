/*
 * Holds a 16-byte UUID whose first three components are stored as big-endian bytes, with implicit
 * conversions to and from System.Guid, which keeps them in native order. Converting a Guid in and
 * back out yields the same Guid. Equality and hashing decode the big-endian fields to integers and
 * combine them with the eight trailing bytes, so equal UUIDs compare and hash alike.
 */
using System;
using System.Buffers.Binary;
using System.Diagnostics.CodeAnalysis;
using WelsaLio.Extensions;

namespace WelsaLio
{
    /// <summary>
    /// whenever data or structure treats an UUID as a sequence of bytes, it has to be serialized in big endian order rather than on little endian
    /// </summary>
    [Serializable]
    public unsafe struct BigEndianGuid: IEquatable<BigEndianGuid>
    {
        /// <summary>
        /// _a, _b and _c hold the 4-, 2- and 2-byte components most significant byte first; with
        /// the eight single bytes, the layout fills 16 bytes in UUID text order.
        /// </summary>
        private fixed byte _a[4];
        private fixed byte _b[2];
        private fixed byte _c[2];
        private readonly byte _d, _e, _f, _g, _h, _i, _j, _k;
            
        public static implicit operator Guid(BigEndianGuid s)
        {
            unsafe
            {
                // Reads the big-endian components back into the integers Guid's constructor
                // expects, making this the inverse of the conversion below.
                int a = BinaryPrimitives.ReadInt32BigEndian(SpanExtensions.CreateSpan(ref s._a[0], 4));
                short b = BinaryPrimitives.ReadInt16BigEndian(SpanExtensions.CreateSpan(ref s._b[0], 2));
                short c = BinaryPrimitives.ReadInt16BigEndian(SpanExtensions.CreateSpan(ref s._c[0], 2));
                return new Guid(a, b, c, s._d, s._e, s._f, s._g, s._h, s._i, s._j, s._k);
            }
        }

        public static implicit operator BigEndianGuid(Guid s)
        {
            BigEndianGuid result;
            unsafe
            {
                result = default;
                // Offsets 0, 4, 6 and 8 assume both views expose 16 bytes in field order. Example:
                // for 00112233-4455-6677-8899-aabbccddeeff on a little-endian machine, the Guid's
                // bytes begin 33 22 11 00 55 44 77 66, while the result holds 00 11 22 33 44 55 66
                // 77 88 99 aa bb cc dd ee ff.
                var nativeView = SpanExtensions.ToNativeView(ref s);
                var resultSpan = SpanExtensions.ToNativeView(ref result);
                // Bytes 8 to 15 are single bytes with no byte order, so they are copied unchanged.
                nativeView.Slice(8).CopyTo(resultSpan.Slice(8));
                // BitConverter reads in the machine's native order, matching how Guid keeps its
                // int and two shorts in memory.
                BinaryPrimitives.WriteInt32BigEndian(resultSpan.Slice(0, 4), BitConverter.ToInt32(nativeView.Slice(0, 4)));
                BinaryPrimitives.WriteInt16BigEndian(resultSpan.Slice(4, 2), BitConverter.ToInt16(nativeView.Slice(4, 2)));
                BinaryPrimitives.WriteInt16BigEndian(resultSpan.Slice(6, 2), BitConverter.ToInt16(nativeView.Slice(6, 2)));
            }

            return result;
        }
            
        /// <summary>
        /// Decoding both sides to integers gives the same result as comparing the stored bytes
        /// field by field.
        /// </summary>
        public bool Equals([AllowNull] BigEndianGuid other)
        {
            unsafe
            {
                var thisA = BinaryPrimitives.ReadInt32BigEndian(SpanExtensions.CreateReadOnlySpan(ref _a[0], 4));
                var thisB = BinaryPrimitives.ReadInt16BigEndian(SpanExtensions.CreateReadOnlySpan(ref _b[0], 2));
                var thisC = BinaryPrimitives.ReadInt16BigEndian(SpanExtensions.CreateReadOnlySpan(ref _c[0], 2));
                var otherA = BinaryPrimitives.ReadInt32BigEndian(SpanExtensions.CreateSpan(ref other._a[0], 4)); 
                var otherB = BinaryPrimitives.ReadInt16BigEndian(SpanExtensions.CreateSpan(ref other._b[0], 2));
                var otherC = BinaryPrimitives.ReadInt16BigEndian(SpanExtensions.CreateSpan(ref other._c[0], 2));
                return thisA == otherA && thisB == otherB && thisC == otherC 
                                       && _d == other._d
                                       && _e == other._e
                                       && _f == other._f
                                       && _g == other._g
                                       && _h == other._h
                                       && _i == other._i
                                       && _j == other._j
                                       && _k == other._k;
            }
        }

        public override bool Equals(object? obj)
        {
            return obj is BigEndianGuid guid && Equals(guid);
        }

        public static bool operator ==(in BigEndianGuid left, in BigEndianGuid right)
        {
            return left.Equals(right);
        }

        public static bool operator !=(in BigEndianGuid left, in BigEndianGuid right)
        {
            return !left.Equals(right);
        }

        public override int GetHashCode()
        {
            // Hashes the same decoded values Equals compares, so equal values produce equal hash
            // codes.
            var thisA = BinaryPrimitives.ReadInt32BigEndian(SpanExtensions.CreateReadOnlySpan(ref _a[0], 4));
            var thisB = BinaryPrimitives.ReadInt16BigEndian(SpanExtensions.CreateReadOnlySpan(ref _b[0], 2));
            var thisC = BinaryPrimitives.ReadInt16BigEndian(SpanExtensions.CreateReadOnlySpan(ref _c[0], 2));
            HashCode hashCode = default;
            hashCode.Add(thisA);
            hashCode.Add(thisB);
            hashCode.Add(thisC);
            hashCode.Add(_d);
            hashCode.Add(_e);
            hashCode.Add(_f);
            hashCode.Add(_g);
            hashCode.Add(_h);
            hashCode.Add(_i);
            hashCode.Add(_j);
            hashCode.Add(_k);
            return hashCode.ToHashCode();
        }
    }
}
