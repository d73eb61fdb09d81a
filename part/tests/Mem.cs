/*
 * Converts between managed strings and the terminated byte strings Module1 uses, and builds the
 * zeroed records the tests hand to Module1. Every helper allocates through A, so each text or
 * record address fits the int-sized fields that Put and Results write.
 */
using System;
using System.Text;

// Records and texts whose addresses get stored in 32-bit fields come from Module1's low-memory allocator.
internal static unsafe class Mem {
    internal static byte* A(int size) {
        byte* p = (byte*)Module1.malloc((uint)size);
        // Clearing is needed because malloc reuses freed blocks without wiping them, and the tests
        // rely on all-zero records.
        new Span<byte>(p, size).Clear();
        return p;
    }

    internal static sbyte* S(string s) {
        // The appended "\0" becomes the terminator that Module1's string functions stop at.
        byte[] bytes = Encoding.UTF8.GetBytes(s + "\0");
        byte* p = A(bytes.Length);
        bytes.CopyTo(new Span<byte>(p, bytes.Length));
        return (sbyte*)p;
    }

    internal static string T(sbyte* s) {
        return s == null ? null : new string(s);
    }

    internal static string T(DString* d) {
        // A DString keeps its text pointer as an int at offset 12.
        return T((sbyte*)*(int*)((byte*)d + 12));
    }

    internal static DString* D(string s) {
        DString* d = (DString*)A(20);
        Module1.StringAssign(d, S(s));
        return d;
    }

    internal static void Put(byte* p, int offset, string s) {
        *(int*)(p + offset) = (int)S(s);
    }

    internal static dtsFileDate* Date(int year, int month, int day, int hour, int minute, int second) {
        // The date record is 7 bytes: a ushort year, then one byte each for month, day, hour,
        // minute and second.
        byte* p = A(7);
        *(ushort*)p = (ushort)year;
        p[2] = (byte)month;
        p[3] = (byte)day;
        p[4] = (byte)hour;
        p[5] = (byte)minute;
        p[6] = (byte)second;
        return (dtsFileDate*)p;
    }

    // DSearchResults with an engine results handle and a 256-byte request buffer.
    internal static byte* Results(int handle) {
        byte* r = A(600);
        *(int*)(r + 4) = handle;
        *(int*)(r + 504) = 256;
        *(int*)(r + 508) = (int)A(256);
        return r;
    }
}
