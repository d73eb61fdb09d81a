using System.Runtime.InteropServices;

// C run-time functions and the allocators. Module1 keeps pointers in 32-bit fields, so malloc/free and
// @new/delete hand out memory from one region mapped below 2 GiB.
internal unsafe partial class Module1 {
    [DllImport("libc")] private static extern nint mmap(nint addr, nuint length, int prot, int flags, int fd, nint offset);
    [DllImport("libc")] private static extern int munmap(nint addr, nuint length);
    [DllImport("libc")] private static extern nuint strlen(sbyte* s);
    [DllImport("libc")] internal static extern void* memmove(void* dest, void* source, nuint count);
    [DllImport("libc")] internal static extern int strncmp(sbyte* a, sbyte* b, nuint count);
    [DllImport("libc")] internal static extern sbyte* strrchr(sbyte* s, int c);
    [DllImport("libc")] internal static extern sbyte* strchr(sbyte* s, int c);
    [DllImport("libc")] internal static extern sbyte* strstr(sbyte* s, sbyte* sub);
    [DllImport("libc", EntryPoint = "time")] internal static extern long _time64(long* t);

    private const long LowSize = 0x10000000;
    private static byte* lowBase, lowTop;
    private static readonly int*[] freeLists = new int*[32];
    private static readonly object lowLock = new object();

    private static byte* LowRegion() {
        // Anonymous private mapping (MAP_PRIVATE|MAP_ANONYMOUS|MAP_NORESERVE|MAP_FIXED_NOREPLACE); the
        // flag values are the same on x86-64 and arm64.
        for (long hint = 0x10000000; hint + LowSize <= 0x80000000L && lowBase == null; hint += LowSize) {
            nint p = mmap((nint)hint, (nuint)LowSize, 3, 0x22 | 0x4000 | 0x100000, -1, 0);
            if (p != -1 && p + LowSize <= 0x80000000L) {
                lowBase = lowTop = (byte*)p;
            } else if (p != -1) {
                munmap(p, (nuint)LowSize);
            }
        }
        return lowBase;
    }

    /// <summary>
    /// malloc: blocks come in power-of-two classes with a 16-byte header holding the class; freed
    /// blocks go back to their class list. Returns null when the region cannot hold the request.
    /// </summary>
    internal static void* malloc(uint size) {
        int cls = 5;
        while (cls < 31 && (1L << cls) < (long)size + 16) {
            cls++;
        }
        lock (lowLock) {
            if (lowBase == null && LowRegion() == null || (1L << cls) > LowSize) {
                return null;
            }
            int* block = freeLists[cls];
            if (block != null) {
                freeLists[cls] = *(int**)(block + 4);
            } else {
                if (lowTop + (1L << cls) > lowBase + LowSize) {
                    return null;
                }
                block = (int*)lowTop;
                lowTop += 1L << cls;
            }
            *block = cls;
            return block + 4;
        }
    }

    internal static void free(void* p) {
        if (p == null) {
            return;
        }
        int* block = (int*)p - 4;
        lock (lowLock) {
            *(int**)p = freeLists[*block];
            freeLists[*block] = block;
        }
    }

    internal static void* @new(uint size) {
        return malloc(size);
    }

    internal static void delete(void* p) {
        free(p);
    }

    internal static int isspace(int c) {
        return (c == ' ' || (c >= '\t' && c <= '\r')) ? 1 : 0;
    }

    internal static int clock() {
        return (int)(System.DateTime.Now - System.Diagnostics.Process.GetCurrentProcess().StartTime).TotalMilliseconds;
    }

    /// <summary>
    /// Compares case-insensitively by lowering ASCII letters, as the Microsoft run-time does.
    /// </summary>
    internal static int _strnicmp(sbyte* a, sbyte* b, nuint count) {
        for (nuint i = 0; i < count; i++) {
            int x = (byte)a[i] >= 'A' && (byte)a[i] <= 'Z' ? (byte)a[i] + 32 : (byte)a[i];
            int y = (byte)b[i] >= 'A' && (byte)b[i] <= 'Z' ? (byte)b[i] + 32 : (byte)b[i];
            if (x != y || x == 0) {
                return x - y;
            }
        }
        return 0;
    }

    internal static int _stricmp(sbyte* a, sbyte* b) {
        return _strnicmp(a, b, nuint.MaxValue);
    }

    /// <summary>
    /// Fills the nine ints of tm (seconds first); a null argument, a negative time or one
    /// after 3000-12-31 23:59:59 gives EINVAL.
    /// </summary>
    internal static int _gmtime64_s(tm* t, long* time) {
        if (t == null || time == null || *time < 0 || *time > 32535215999) {
            return 22;
        }
        System.DateTime d = System.DateTimeOffset.FromUnixTimeSeconds(*time).UtcDateTime;
        int* p = (int*)t;
        p[0] = d.Second;
        p[1] = d.Minute;
        p[2] = d.Hour;
        p[3] = d.Day;
        p[4] = d.Month - 1;
        p[5] = d.Year - 1900;
        p[6] = (int)d.DayOfWeek;
        p[7] = d.DayOfYear - 1;
        p[8] = 0;
        return 0;
    }

    /// <summary>
    /// Writes v in the radix with lowercase digits; '-' only for a negative signed value. EINVAL
    /// for a null buffer, size 0 or a radix outside 2..36; ERANGE (buffer emptied) when too small.
    /// </summary>
    private static int ToA(ulong v, bool negative, sbyte* buf, uint size, int radix) {
        if (buf == null || size == 0 || radix < 2 || radix > 36) {
            return 22;
        }
        sbyte* digits = stackalloc sbyte[66];
        int n = 0;
        do {
            int d = (int)(v % (uint)radix);
            digits[n++] = (sbyte)(d < 10 ? '0' + d : 'a' + d - 10);
            v /= (uint)radix;
        } while (v != 0);
        if (negative) {
            digits[n++] = (sbyte)'-';
        }
        if (n + 1 > size) {
            *buf = 0;
            return 34;
        }
        for (int i = 0; i < n; i++) {
            buf[i] = digits[n - 1 - i];
        }
        buf[n] = 0;
        return 0;
    }

    internal static int _itoa_s(int v, sbyte* buf, uint size, int radix) {
        return radix == 10 && v < 0 ? ToA((ulong)-(long)v, true, buf, size, radix) : ToA((uint)v, false, buf, size, radix);
    }

    internal static int _ultoa_s(uint v, sbyte* buf, uint size, int radix) {
        return ToA(v, false, buf, size, radix);
    }

    internal static int _i64toa_s(long v, sbyte* buf, uint size, int radix) {
        return radix == 10 && v < 0 ? ToA(0UL - (ulong)v, true, buf, size, radix) : ToA((ulong)v, false, buf, size, radix);
    }

    internal static int _ui64toa_s(ulong v, sbyte* buf, uint size, int radix) {
        return ToA(v, false, buf, size, radix);
    }

    /// <summary>
    /// Changes ASCII case in place. A null string, or one with no terminator within size, gives
    /// EINVAL; the latter is emptied.
    /// </summary>
    private static int ChangeCase(sbyte* s, uint size, int from, int to) {
        if (s == null) {
            return 22;
        }
        for (uint i = 0; i < size; i++) {
            if (s[i] == 0) {
                return 0;
            }
            if (s[i] >= from && s[i] <= from + 25) {
                s[i] = (sbyte)(s[i] - from + to);
            }
        }
        *s = 0;
        return 22;
    }

    internal static int _strupr_s(sbyte* s, uint size) {
        return ChangeCase(s, size, 'a', 'A');
    }

    internal static int _strlwr_s(sbyte* s, uint size) {
        return ChangeCase(s, size, 'A', 'a');
    }

    /// <summary>
    /// Copies at most size - 1 bytes and always terminates; a null source gives an empty string.
    /// </summary>
    internal static void strCopy(sbyte* dest, sbyte* source, int size) {
        int i = 0;
        while (source != null && i < size - 1 && source[i] != 0) {
            dest[i] = source[i];
            i++;
        }
        if (size > 0) {
            dest[i] = 0;
        }
    }
}
