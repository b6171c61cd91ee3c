// Stand-in for the "murmurhash" package (namespace Murmur), not served here: MurmurHash.Create128 as 007 Functions
// calls it. Computes MurmurHash3 x64 128-bit for real (h1 then h2, little-endian bytes), the variant the package
// picks on a 64-bit process; this stand-in uses it for every preference.
using System.Security.Cryptography;

namespace Murmur
{
    public enum AlgorithmPreference { Auto, X64, X86 }

    public abstract class Murmur128 : HashAlgorithm
    {
        protected Murmur128(uint seed) { Seed = seed; HashSizeValue = 128; }
        public uint Seed { get; }
    }

    public static class MurmurHash
    {
        /// <summary>
        /// The managed argument is ignored. In the package it only chooses between managed and
        /// unmanaged code that compute the same hash.
        /// </summary>
        public static Murmur128 Create128(uint seed = 0, bool managed = true, AlgorithmPreference preference = AlgorithmPreference.Auto)
            => new Murmur3x64(seed);
    }

    sealed class Murmur3x64 : Murmur128
    {
        const ulong C1 = 0x87c37b91114253d5UL, C2 = 0x4cf5ad432745937fUL;
        ulong _h1, _h2; long _length; readonly byte[] _tail = new byte[16]; int _tailLen;

        public Murmur3x64(uint seed) : base(seed) { Initialize(); }

        public override void Initialize() { _h1 = _h2 = Seed; _length = 0; _tailLen = 0; }

        static ulong Rotl(ulong x, int r) => (x << r) | (x >> (64 - r));
        static ulong Fmix(ulong k) { k ^= k >> 33; k *= 0xff51afd7ed558ccdUL; k ^= k >> 33; k *= 0xc4ceb9fe1a85ec53UL; k ^= k >> 33; return k; }

        void Body(byte[] b, int o)
        {
            ulong k1 = BitConverter.ToUInt64(b, o), k2 = BitConverter.ToUInt64(b, o + 8);
            k1 *= C1; k1 = Rotl(k1, 31); k1 *= C2; _h1 ^= k1;
            _h1 = Rotl(_h1, 27); _h1 += _h2; _h1 = _h1 * 5 + 0x52dce729;
            k2 *= C2; k2 = Rotl(k2, 33); k2 *= C1; _h2 ^= k2;
            _h2 = Rotl(_h2, 31); _h2 += _h1; _h2 = _h2 * 5 + 0x38495ab5;
        }

        protected override void HashCore(byte[] array, int ibStart, int cbSize)
        {
            _length += cbSize;
            int i = ibStart, end = ibStart + cbSize;
            if (_tailLen > 0)
            {
                while (_tailLen < 16 && i < end) _tail[_tailLen++] = array[i++];
                if (_tailLen < 16) return;
                Body(_tail, 0); _tailLen = 0;
            }
            for (; i + 16 <= end; i += 16) Body(array, i);
            while (i < end) _tail[_tailLen++] = array[i++];
        }

        protected override byte[] HashFinal()
        {
            ulong k1 = 0, k2 = 0;
            for (int j = _tailLen - 1; j >= 8; j--) k2 = (k2 << 8) | _tail[j];
            for (int j = Math.Min(_tailLen, 8) - 1; j >= 0; j--) k1 = (k1 << 8) | _tail[j];
            if (_tailLen > 8) { k2 *= C2; k2 = Rotl(k2, 33); k2 *= C1; _h2 ^= k2; }
            if (_tailLen > 0) { k1 *= C1; k1 = Rotl(k1, 31); k1 *= C2; _h1 ^= k1; }
            _h1 ^= (ulong)_length; _h2 ^= (ulong)_length;
            _h1 += _h2; _h2 += _h1;
            _h1 = Fmix(_h1); _h2 = Fmix(_h2);
            _h1 += _h2; _h2 += _h1;
            var result = new byte[16];
            Array.Copy(BitConverter.GetBytes(_h1), 0, result, 0, 8);
            Array.Copy(BitConverter.GetBytes(_h2), 0, result, 8, 8);
            return result;
        }
    }
}
