// Stand-in for the search engine's entry points that Module1 calls (dtss*, dtsSR_*, dtsSF_*) and for the
// Windows calls CloseHandle and _endthreadex. Handles name objects in one table (results, filters, threads);
// an index is a folder of documents. Text handed to Module1 lives in its low memory (Module1.malloc).
global using static Engine;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

internal static unsafe class Engine {
    internal sealed class Doc {
        public string Filename = "", Title = "", Subtitle = "";
        public int TypeId;
        public string[] Fields = new string[0];
        public int[] Hits = new int[0];
    }

    internal sealed class Results {
        public string Request = "";
        public List<Doc> Docs = new List<Doc>();
        public List<int> Selections = new List<int>();
        internal List<nint> Owned = new List<nint>();
    }

    private static readonly Dictionary<int, object> handles = new Dictionary<int, object>();
    private static int lastHandle;

    internal static int Open(object state) {
        lock (handles) {
            handles[++lastHandle] = state;
            return lastHandle;
        }
    }

    private static object Take(int handle) {
        lock (handles) {
            handles.Remove(handle, out object state);
            return state;
        }
    }

    private static Results Get(int handle) {
        lock (handles) {
            return handles.TryGetValue(handle, out object state) ? state as Results : null;
        }
    }

    private static sbyte* Text(Results owner, string s) {
        byte[] bytes = Encoding.UTF8.GetBytes(s + "\0");
        sbyte* p = (sbyte*)Module1.malloc((uint)bytes.Length);
        bytes.CopyTo(new Span<byte>(p, bytes.Length));
        owner?.Owned.Add((nint)p);
        return p;
    }

    private static List<string> Packed(sbyte* s) {
        var list = new List<string>();
        while (s != null && *s != 0) {
            ReadOnlySpan<byte> item = MemoryMarshal.CreateReadOnlySpanFromNullTerminated((byte*)s);
            list.Add(Encoding.UTF8.GetString(item));
            s += item.Length + 1;
        }
        return list;
    }

    internal static int CloseHandle(uint handle) {
        return Take((int)handle) != null ? 1 : 0;
    }

    /// <summary>
    /// Ends the calling thread, as the Windows call does: it never returns, but unwinds the thread with ThreadExit.
    /// </summary>
    internal static void _endthreadex(uint code) {
        throw new ThreadExit(code);
    }

    internal sealed class ThreadExit : Exception {
        public ThreadExit(uint code) : base("thread ended with code " + code) { }
    }

    internal static int dtsSF_Free(uint handle) {
        return Take((int)handle) != null ? 1 : 0;
    }

    internal static void dtsSR_Free(int handle) {
        if (Take(handle) is Results results) {
            results.Owned.ForEach(p => Module1.free((void*)p));
        }
    }

    internal static int dtsSR_Copy(int handle) {
        Results r = Get(handle);
        return r == null ? 0 : Open(new Results { Request = r.Request, Docs = new List<Doc>(r.Docs), Selections = new List<int>(r.Selections) });
    }

    internal static void dtsSR_GetSearchRequest(uint handle, int buf, int bufSize) {
        byte[] bytes = Encoding.UTF8.GetBytes((Get((int)handle)?.Request ?? "") + "\0");
        fixed (byte* b = bytes) {
            Module1.strCopy((sbyte*)buf, (sbyte*)b, bufSize);
        }
    }

    /// <summary>
    /// Item record: +8 filename, +12 title, +16 subtitle, +67 type id, +183 fields (name/value, packed).
    /// </summary>
    internal static int dtsSR_GetDocInfo(int handle, int iItem, dtsSearchResultsItem* item) {
        Results r = Get(handle);
        if (r == null || iItem < 0 || iItem >= r.Docs.Count) {
            return 0;
        }
        Doc d = r.Docs[iItem];
        byte* p = (byte*)item;
        *(int*)(p + 8) = (int)Text(r, d.Filename);
        *(int*)(p + 12) = (int)Text(r, d.Title);
        *(int*)(p + 16) = (int)Text(r, d.Subtitle);
        *(int*)(p + 67) = d.TypeId;
        *(int*)(p + 183) = (int)Text(r, string.Concat(Array.ConvertAll(d.Fields, f => f + "\0")));
        return 1;
    }

    /// <summary>
    /// Writes a highlight file for the item (its file name, then one hit offset per line) and hands its
    /// path to the caller.
    /// </summary>
    internal static void* dtsSR_MakePdfWebHighlightFile(int handle, int iItem, int flags) {
        Results r = Get(handle);
        if (r == null || iItem < 0 || iItem >= r.Docs.Count) {
            return null;
        }
        string path = Path.Combine(Path.GetTempPath(), "hl" + Guid.NewGuid().ToString("N") + ".txt");
        File.WriteAllLines(path, new[] { r.Docs[iItem].Filename }.Concat(Array.ConvertAll(r.Docs[iItem].Hits, h => h.ToString())));
        return Text(null, path);
    }

    /// <summary>
    /// The selected item indexes, ended by -1, in memory the caller takes; null when none.
    /// </summary>
    internal static void* dtsSR_GetSelections(int handle) {
        Results r = Get(handle);
        if (r == null || r.Selections.Count == 0) {
            return null;
        }
        int* list = (int*)Module1.malloc((uint)(r.Selections.Count + 1) * 4);
        r.Selections.CopyTo(new Span<int>(list, r.Selections.Count));
        list[r.Selections.Count] = -1;
        return list;
    }

    /// <summary>
    /// Decodes up to srcLen bytes (stopping at a NUL) into at most maxLen - 1 chars and a terminator.
    /// </summary>
    internal static int dtssUtf8Decode(char* dest, int maxLen, sbyte* src, int srcLen, int flags) {
        if (maxLen <= 0) {
            return 0;
        }
        int n = 0;
        while (n < srcLen && src[n] != 0) {
            n++;
        }
        string s = Encoding.UTF8.GetString((byte*)src, n);
        int count = Math.Min(s.Length, maxLen - 1);
        s.AsSpan(0, count).CopyTo(new Span<char>(dest, count));
        dest[count] = '\0';
        return count;
    }

    /// <summary>
    /// Hands a failure's message to the job that owns the record, through Module1's error handler.
    /// </summary>
    private static void Report(byte* owner, Exception e) {
        byte* info = stackalloc byte[48];
        new Span<byte>(info, 48).Clear();
        *(int*)(info + 4) = (int)owner;
        *(int*)(info + 8) = (int)Text(null, e.Message);
        Module1.HandleJobError((dtsErrorInfo*)info);
        Module1.free((void*)*(int*)(info + 8));
    }

    /// <summary>
    /// Record (at 168 in Module1's merge job): +4 index folders (packed), +40 target, +48 clear target
    /// first, +52 failed. The other folders' documents are copied into the target.
    /// </summary>
    internal static void dtssMergeIndexes(dtsIndexMergeJob* job) {
        byte* p = (byte*)job;
        List<string> folders = Packed((sbyte*)*(int*)(p + 4));
        int target = *(int*)(p + 40);
        bool ok = target >= 0 && target < folders.Count && folders.TrueForAll(Directory.Exists);
        try {
            if (ok && *(int*)(p + 48) != 0) {
                Array.ForEach(Directory.GetFiles(folders[target]), File.Delete);
            }
            for (int i = 0; ok && i < folders.Count; i++) {
                foreach (string f in i == target ? new string[0] : Directory.GetFiles(folders[i])) {
                    File.Copy(f, Path.Combine(folders[target], Path.GetFileName(f)), true);
                }
            }
        } catch (Exception e) {
            ok = false;
            Report(p - 168, e);
        }
        *(int*)(p + 52) = ok ? 0 : 1;
    }

    /// <summary>
    /// Record (at 156 in Module1's verify job): +4 index folder, +40 failed: the folder must exist and
    /// each document in it be readable.
    /// </summary>
    internal static void dtssVerifyIndex(dtsIndexVerifyJob* job) {
        string folder = new string((sbyte*)*(int*)((byte*)job + 4));
        int failed = 0;
        try {
            foreach (string f in Directory.GetFiles(folder)) {
                File.OpenRead(f).Dispose();
            }
        } catch (Exception e) {
            failed = 1;
            Report((byte*)job - 156, e);
        }
        *(int*)((byte*)job + 40) = failed;
    }
}
