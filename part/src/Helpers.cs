using System.Collections.Generic;
using System.Runtime.InteropServices;

// Module1's own helpers. Layouts used here:
// DString: +4 length, +8 capacity, +12 buffer, +16 owns buffer. DWString: +0 buffer, +4 length, +8 capacity.
// DStringProperty (32): a DString, +20 assigned. DStringSet: +0 count, +4 packed items (NUL after each, one
// more at the end), +8 packed size. Holders (MemoryStreamPtr, FileStreamPtr, SearchResultsPtr,
// SearchFilterPtr, DataSourcePtr): +0 pointer, +4 owns. ByteBuffer: +0 capacity, +4 data, +8 owns.
// IntArrayBase/DIntArray: +0 count, +4 capacity, +8 data, +12 owns. DBitVector: +0 words, +4 word count.
internal unsafe partial class Module1 {
    // Callback entry points handed to the engine in dtsInputStream / dtsDataSource records.
    internal static int rn, rg, rh, rf, re, rk, rl, rm;

    private static readonly nint[] typeNames = {
        Marshal.StringToHGlobalAnsi("Unknown"), Marshal.StringToHGlobalAnsi("Archive"), Marshal.StringToHGlobalAnsi("HTML"),
        Marshal.StringToHGlobalAnsi("PDF"), Marshal.StringToHGlobalAnsi("Archive member")
    };

    internal static void StringFreeBuffer(DString* a) {
        byte* p = (byte*)a;
        if (p[16] != 0) {
            free((void*)*(int*)(p + 12));
        }
        *(int*)(p + 4) = 0;
        *(int*)(p + 8) = 0;
        *(int*)(p + 12) = 0;
        p[16] = 0;
    }

    /// <summary>
    /// Assigns n bytes; s may point into the string's own buffer.
    /// </summary>
    internal static void StringAssignBytes(DString* a, sbyte* s, int n) {
        byte* p = (byte*)a;
        void* old = (void*)*(int*)(p + 12);
        bool owned = p[16] != 0;
        if (old == null || n > *(int*)(p + 8)) {
            p[16] = 0;
            StringAllocate(a, n);
        } else {
            owned = false;
        }
        sbyte* buf = (sbyte*)*(int*)(p + 12);
        if (buf == null) {
            return;
        }
        if (n > 0) {
            memmove(buf, s, (uint)n);
        }
        buf[n] = 0;
        *(int*)(p + 4) = n;
        if (owned) {
            free(old);
        }
    }

    internal static void StringCopy(DString* a, DString* other) {
        StringAssignBytes(a, (sbyte*)*(int*)((byte*)other + 12), *(int*)((byte*)other + 4));
    }

    internal static DString* StringAssign(DString* a, sbyte* s) {
        StringAssignBytes(a, s, s == null ? 0 : (int)strlen(s));
        return a;
    }

    internal static void StringTruncate(DString* a, int index) {
        if (index >= 0 && index < *(int*)((byte*)a + 4)) {
            ((sbyte*)*(int*)((byte*)a + 12))[index] = 0;
            *(int*)((byte*)a + 4) = index;
        }
    }

    internal static void WStringFree(DWString* a) {
        free((void*)*(int*)a);
        *(int*)a = 0;
        *(int*)((byte*)a + 4) = 0;
        *(int*)((byte*)a + 8) = 0;
    }

    /// <summary>
    /// std.dm holds +0 buffer and +4 length; StdStringAssignBytes takes a byte count.
    /// </summary>
    internal static void StdStringAssignBytes(std.dm* a, char* s, uint bytes) {
        sbyte* buf = (sbyte*)malloc(bytes + 1);
        memmove(buf, s, bytes);
        buf[bytes] = 0;
        *(int*)a = (int)buf;
        *(int*)((byte*)a + 4) = (int)bytes;
    }

    internal static void StdStringAssign(std.dm* a, sbyte* s) {
        StdStringAssignBytes(a, (char*)s, (uint)strlen(s));
    }

    internal static void StringPropertySetText(DStringProperty* a, sbyte* s) {
        StringAssign((DString*)a, s);
    }

    internal static void StringPropertyMarkAssigned(DStringProperty* a) {
        *((byte*)a + 20) = 1;
    }

    internal static sbyte* StringSetGetPacked(DStringSet* a) {
        return (sbyte*)*(int*)((byte*)a + 4);
    }

    internal static void StringSetClear(DStringSet* a) {
        free((void*)*(int*)((byte*)a + 4));
        *(int*)a = 0;
        *(int*)((byte*)a + 4) = 0;
        *(int*)((byte*)a + 8) = 0;
    }

    /// <summary>
    /// Loads packed items (each NUL-terminated, a final NUL after the last); a negative size means
    /// the packed text is measured up to that final NUL.
    /// </summary>
    internal static void StringSetLoadPacked(DStringSet* a, int items, int size) {
        StringSetClear(a);
        sbyte* s = (sbyte*)items;
        if (s == null) {
            return;
        }
        if (size < 0) {
            size = 0;
            while (s[size] != 0) {
                size += (int)strlen(s + size) + 1;
            }
            size++;
        }
        sbyte* buf = (sbyte*)malloc((uint)size + 2);
        memmove(buf, s, (uint)size);
        buf[size] = 0;
        buf[size + 1] = 0;
        int count = 0;
        for (sbyte* q = buf; q < buf + size && *q != 0; q += strlen(q) + 1) {
            count++;
        }
        *(int*)a = count;
        *(int*)((byte*)a + 4) = (int)buf;
        *(int*)((byte*)a + 8) = size;
    }

    internal static sbyte* StringSetGetItem(DStringSet* a, int index) {
        if (index < 0 || index >= *(int*)a) {
            return null;
        }
        sbyte* q = StringSetGetPacked(a);
        while (index-- > 0) {
            q += strlen(q) + 1;
        }
        return q;
    }

    /// <summary>
    /// Index of the first name (the items at even indexes, each followed by its value) equal to name,
    /// ignoring case, or -1.
    /// </summary>
    internal static int StringSetFindName(DStringSet* a, sbyte* name) {
        for (int i = 0; i < *(int*)a; i += 2) {
            if (_stricmp(StringSetGetItem(a, i), name) == 0) {
                return i;
            }
        }
        return -1;
    }

    internal static int StringSetPropertyFindName(DStringSetProperty* a, sbyte* name) {
        return StringSetFindName((DStringSet*)a, name);
    }

    internal static void ByteBufferFree(ByteBuffer* a) {
        if (*((byte*)a + 8) != 0) {
            free((void*)*(int*)((byte*)a + 4));
        }
        ByteBufferClear(a);
    }

    internal static void ByteBufferAllocate(ByteBuffer* a, int size) {
        ByteBufferFree(a);
        void* p = malloc((uint)size);
        ByteBufferSetData(a, (sbyte*)p, p == null ? 0 : size, true);
    }

    internal static void ArrayClear(IntArrayBase* a) {
        *(int*)a = 0;
    }

    internal static void ArrayAppend(IntArrayBase* a, int* v) {
        byte* p = (byte*)a;
        int n = *(int*)p;
        if (n >= *(int*)(p + 4)) {
            int cap = n < 8 ? 16 : n * 2;
            int* data = (int*)malloc((uint)cap * 4);
            memmove(data, (void*)*(int*)(p + 8), (uint)n * 4);
            if (p[12] != 0) {
                free((void*)*(int*)(p + 8));
            }
            *(int*)(p + 8) = (int)data;
            *(int*)(p + 4) = cap;
            p[12] = 1;
        }
        ((int*)*(int*)(p + 8))[n] = *v;
        *(int*)p = n + 1;
    }

    internal static void BitVectorSet(DBitVector* a, int bit) {
        byte* p = (byte*)a;
        int words = *(int*)(p + 4);
        if (bit >> 5 >= words) {
            int size = (bit >> 5) + 1 > words * 2 ? (bit >> 5) + 1 : words * 2;
            uint* data = (uint*)malloc((uint)size * 4);
            new System.Span<uint>(data, size).Clear();
            memmove(data, (void*)*(int*)p, (uint)words * 4);
            free((void*)*(int*)p);
            *(int*)p = (int)data;
            *(int*)(p + 4) = size;
        }
        ((uint*)*(int*)p)[bit >> 5] |= 1u << (bit & 31);
    }

    /// <summary>
    /// Takes an engine array of ints ended by -1; fTake makes the array own it.
    /// </summary>
    internal static void IntArrayTake(DIntArray* a, void* data, int fTake) {
        byte* p = (byte*)a;
        if (p[12] != 0) {
            free((void*)*(int*)(p + 8));
        }
        int n = 0;
        while (((int*)data)[n] != -1) {
            n++;
        }
        *(int*)p = n;
        *(int*)(p + 4) = n;
        *(int*)(p + 8) = (int)data;
        p[12] = (byte)(fTake != 0 ? 1 : 0);
    }

    internal static void StringTake(DString* a, void* s, int fTake) {
        if (s == null) {
            StringAssign(a, (sbyte*)null);
            return;
        }
        StringFreeBuffer(a);
        int n = (int)strlen((sbyte*)s);
        *(int*)((byte*)a + 4) = n;
        *(int*)((byte*)a + 8) = n;
        *(int*)((byte*)a + 12) = (int)s;
        *((byte*)a + 16) = (byte)(fTake != 0 ? 1 : 0);
    }

    internal static void MemoryStreamPtrFree(MemoryStreamPtr* a) {
        byte* p = (byte*)*(int*)a;
        if (*((byte*)a + 4) != 0 && p != null) {
            StringSetClear((DStringSet*)(p + 4));
            StringFreeBuffer((DString*)(p + 1816));
            StringFreeBuffer((DString*)(p + 1840));
            ByteBufferFree((ByteBuffer*)(p + 1868));
            delete(p);
        }
        MemoryStreamPtrClear(a);
    }

    /// <summary>
    /// A file stream keeps its DFile at 1868, after the input-stream base.
    /// </summary>
    internal static void FileStreamPtrFree(FileStreamPtr* a) {
        byte* p = (byte*)*(int*)a;
        if (*((byte*)a + 4) != 0 && p != null) {
            StringSetClear((DStringSet*)(p + 4));
            StringFreeBuffer((DString*)(p + 1816));
            StringFreeBuffer((DString*)(p + 1840));
            FileClose((DFile*)(p + 1868));
            delete(p);
        }
        FileStreamPtrClear(a);
    }

    internal static void SearchResultsPtrFree(SearchResultsPtr* a) {
        byte* p = (byte*)*(int*)a;
        if (*((byte*)a + 4) != 0 && p != null) {
            dtsSR_Free(*(int*)(p + 4));
            StringFreeBuffer((DString*)(p + 452));
            StringSetClear((DStringSet*)(p + 520));
            StringSetClear((DStringSet*)(p + 560));
            free((void*)*(int*)(p + 508));
            delete(p);
        }
        *(int*)a = 0;
        *((byte*)a + 4) = 0;
    }

    internal static void DataSourcePtrFree(DataSourcePtr* a) {
        DDataSourceBase* p = (DDataSourceBase*)*(int*)a;
        if (*((byte*)a + 4) != 0 && p != null) {
            DataSourceDestroy(p);
            delete(p);
        }
        *(int*)a = 0;
        *((byte*)a + 4) = 0;
    }

    /// <summary>
    /// Constructs a memory stream in a raw 1888-byte block: all fields cleared, tag at 48.
    /// </summary>
    internal static DMemoryInputStream* MemoryStreamInit(DMemoryInputStream* a) {
        new System.Span<byte>(a, 1888).Clear();
        *(int*)((byte*)a + 48) = 2004313702;
        return a;
    }

    internal static void MemoryStreamAppend(DMemoryInputStream* a, sbyte* data, int bytes) {
        byte* p = (byte*)a;
        ByteBuffer* buffer = (ByteBuffer*)(p + 1868);
        int used = *(int*)(p + 1884);
        if (used + bytes > *(int*)buffer) {
            int size = used + bytes > *(int*)buffer * 2 ? used + bytes : *(int*)buffer * 2;
            sbyte* grown = (sbyte*)malloc((uint)size);
            memmove(grown, (void*)*(int*)(p + 1872), (uint)used);
            ByteBufferSetData(buffer, grown, size, true);
        }
        memmove((void*)(*(int*)(p + 1872) + used), data, (uint)bytes);
        MemoryStreamSetSize(a, used + bytes);
    }

    /// <summary>
    /// Sets the used length and the sizes in the stream's file info.
    /// </summary>
    internal static void MemoryStreamSetSize(DMemoryInputStream* a, int size) {
        *(int*)((byte*)a + 1884) = size;
        *(int*)((byte*)a + 52 + 1024) = size;
        *(long*)((byte*)a + 52 + 1606) = size;
    }

    internal static void CopyFileInfo(dtsFileInfo* dest, dtsFileInfo* source) {
        memmove(dest, source, 1614);
    }

    internal static void CopyFileDate(dtsFileDate* dest, dtsFileDate* source) {
        memmove(dest, source, 7);
    }

    internal static void SetInputStreamSize(dtsInputStream* a, long size) {
        *(long*)((byte*)a + 86) = size;
        *(int*)((byte*)a + 8) = (int)size;
    }

    /// <summary>
    /// The base keeps its dtsDataSource (44 bytes) at 8; the copy names the object as its pData.
    /// </summary>
    internal static void DataSourceFillRecord(DDataSourceBase* a, dtsDataSource* dest) {
        memmove(dest, (byte*)a + 8, 44);
        *(int*)((byte*)dest + 4) = (int)a;
    }

    internal static void CopyDataSourceFileInfo(dtsDataSourceFileInfo* dest, dtsDataSourceFileInfo* source) {
        memmove(dest, source, 76);
    }

    internal static uint GetFileAttributes(sbyte* fn) {
        try {
            return (uint)System.IO.File.GetAttributes(Marshal.PtrToStringUTF8((nint)fn));
        } catch (System.Exception) {
            return uint.MaxValue;
        }
    }

    internal static void FileClose(DFile* a) {
        uint handle = (uint)*(int*)((byte*)a + 8);
        if (handle != 0) {
            *(int*)((byte*)a + 8) = 0;
            CloseHandle(handle);
        }
    }

    internal static sbyte* GetTypeIdName(int typeId) {
        return (sbyte*)typeNames[typeId == 212 ? 1 : typeId == 226 ? 2 : typeId == 227 ? 3 : typeId == 232 ? 4 : 0];
    }

    /// <summary>
    /// Starts a job: cleared error record naming the job as its user data, running set.
    /// </summary>
    internal static void JobStart(DJobBase* job) {
        ClearErrorInfo((dtsErrorInfo*)((byte*)job + 8));
        *(int*)((byte*)job + 12) = (int)job;
        *(int*)((byte*)job + 92) = 0;
        *(int*)((byte*)job + 100) = 0;
        *(int*)((byte*)job + 96) = 1;
    }

    internal static void JobDestroy(DJobBase* job) {
        FreeErrorInfoStrings((dtsErrorInfo*)((byte*)job + 8));
        new System.Span<byte>((byte*)job + 8, 48).Clear();
        *(int*)((byte*)job + 4) = 0;
    }

    /// <summary>
    /// Records an error in the job's own error record (count, flag, latest message) and passes
    /// it on to the parent job. Returns 0 so the engine goes on.
    /// </summary>
    internal static int JobOnError(DJobBase* job, dtsErrorInfo* info) {
        byte* own = (byte*)job + 8;
        if ((byte*)info != own) {
            *(int*)(own + 36) += 1;
            free((void*)*(int*)(own + 8));
            sbyte* msg = (sbyte*)*(int*)((byte*)info + 8);
            sbyte* copy = null;
            if (msg != null) {
                copy = (sbyte*)malloc((uint)strlen(msg) + 1);
                strCopy(copy, msg, (int)strlen(msg) + 1);
            }
            *(int*)(own + 8) = (int)copy;
        }
        *(int*)(own + 44) = 1;
        DJobBase* parent = JobFromData((void*)*(int*)((byte*)job + 120));
        return parent != null ? JobOnError(parent, info) : 0;
    }

    /// <summary>
    /// Answers the engine's messages: nonzero (abort) once the job is no longer running.
    /// </summary>
    internal static int JobOnMessage(DJobBase* job, dtsMessage* msg) {
        return JobIsRunning(job) == 0 ? 1 : 0;
    }

    /// <summary>
    /// The non-blank texts at 8..24 of the error record, one per line, cut at maxLen bytes.
    /// </summary>
    internal static void GetErrorInfoText(DString* dest, dtsErrorInfo* info, int maxLen) {
        var text = new List<byte>();
        for (int offset = 8; offset <= 24; offset += 4) {
            sbyte* s = (sbyte*)*(int*)((byte*)info + offset);
            if (IsBlank(s) == 0) {
                if (text.Count > 0) {
                    text.Add((byte)'\n');
                }
                text.AddRange(new System.ReadOnlySpan<byte>(s, (int)strlen(s)).ToArray());
            }
        }
        byte[] bytes = text.ToArray();
        fixed (byte* b = bytes) {
            StringAssignBytes(dest, (sbyte*)b, bytes.Length < maxLen ? bytes.Length : maxLen);
        }
    }

    /// <summary>
    /// The output info (at 400) takes the length limit at its offset 28: maxLen in mode 1, else none.
    /// </summary>
    internal static void OutputBaseApplyMaxLength(DOutputBase* output) {
        *(int*)((byte*)output + 428) = *(int*)((byte*)output + 536) == 1 ? *(int*)((byte*)output + 540) : 0;
    }

    /// <summary>
    /// Frees the output text (+4) and clears its length (+8).
    /// </summary>
    internal static void FreeOutputInfo(dtsOutputInfo* info) {
        free((void*)*(int*)((byte*)info + 4));
        *(int*)((byte*)info + 4) = 0;
        *(int*)((byte*)info + 8) = 0;
    }

    /// <summary>
    /// Hands the hit list (IntArrayBase at 3116) to the convert record: pointer at 3132, count at 3136.
    /// </summary>
    internal static void FileConvertUpdateHits(DFileConvertJob* job) {
        *(int*)((byte*)job + 3132) = *(int*)((byte*)job + 3116 + 8);
        *(int*)((byte*)job + 3136) = *(int*)((byte*)job + 3116);
    }

    /// <summary>
    /// The text becomes a memory stream named fn with that type id, owned through the holder at 3140.
    /// </summary>
    internal static void FileConvertSetInput(DFileConvertJob* job, sbyte* text, int size, sbyte* fn, int typeId) {
        DMemoryInputStream* stream = MemoryStreamInit((DMemoryInputStream*)@new(1888));
        MemoryStreamAppend(stream, text, size);
        strCopy((sbyte*)stream + 52, fn, 512);
        *(int*)((byte*)stream + 1860) = typeId;
        MemoryStreamPtrFree((MemoryStreamPtr*)((byte*)job + 3140));
        MemoryStreamPtrInit((MemoryStreamPtr*)((byte*)job + 3140), stream);
    }

    /// <summary>
    /// Runs a path request: path (DString at 0) into result (at 20) by swapping a leading root:
    /// local (40), virtual (60) or UNC (80), ending at a separator or at the path's end, the rest
    /// taking the new root's separator. Mode 1 local to virtual, 2 virtual to local, 8 local to UNC,
    /// 48 UNC to local; +64 (registry roots) has no registry here, so the request's roots serve.
    /// Offset 100 tells whether the root matched; otherwise the path is kept as it is.
    /// </summary>
    internal static void ConvertPathExecute(DConvertPathRequest* request) {
        byte* p = (byte*)request;
        int mode = *(int*)(p + 104) & 63;
        int from = mode == 2 ? 60 : mode == 48 ? 80 : 40;
        int to = mode == 1 ? 60 : mode == 8 ? 80 : 40;
        sbyte* path = (sbyte*)*(int*)(p + 12);
        int rootLen = *(int*)(p + from + 4);
        bool match = path != null && rootLen > 0 && _strnicmp(path, (sbyte*)*(int*)(p + from + 12), (uint)rootLen) == 0
            && (path[rootLen] == 0 || path[rootLen] == '\\' || path[rootLen] == '/' || path[rootLen - 1] == '\\' || path[rootLen - 1] == '/');
        *(int*)(p + 100) = match ? 1 : 0;
        if (!match) {
            StringAssign((DString*)(p + 20), path);
            return;
        }
        int toLen = *(int*)(p + to + 4);
        int rest = (int)strlen(path + rootLen);
        byte[] result = new byte[toLen + rest];
        fixed (byte* r = result) {
            memmove(r, (void*)*(int*)(p + to + 12), (uint)toLen);
            memmove(r + toLen, path + rootLen, (uint)rest);
            byte separator = (byte)(toLen > 0 && strchr((sbyte*)*(int*)(p + to + 12), '\\') != null ? '\\' : '/');
            for (int i = toLen; i < result.Length; i++) {
                if (r[i] == '\\' || r[i] == '/') {
                    r[i] = separator;
                }
            }
            StringAssignBytes((DString*)(p + 20), (sbyte*)r, result.Length);
        }
    }

    /// <summary>
    /// Thread body: runs the job through the first slot of its table (a low-memory table of
    /// function pointers named by the int at offset 0 of the job), then cleans up.
    /// </summary>
    internal static void JobThreadRun(void* pData) {
        DJobThread* thread = JobThreadFromData(pData);
        if (thread == null) {
            return;
        }
        DJobBase* job = (DJobBase*)*(int*)((byte*)thread + 12);
        *((byte*)thread + 6) = 1;
        var table = (delegate*<DJobBase*, void>*)*(int*)job;
        if (table != null) {
            table[0](job);
        }
        JobThreadFinish(thread, 0);
    }

    /// <summary>
    /// State bytes: 4 done, 5 left through JobThreadExit, 6 running. The handle is closed.
    /// </summary>
    internal static void JobThreadFinish(DJobThread* thread, int fExited) {
        *((byte*)thread + 4) = 1;
        *((byte*)thread + 5) = (byte)fExited;
        *((byte*)thread + 6) = 0;
        JobThreadCloseHandle(thread);
    }

    /// <summary>
    /// Fills the internal set at 560 once per reset (byte 516) with _Filename, _Title, _Name, _Type
    /// and _Request of the current item (at 24) as name/value pairs.
    /// </summary>
    internal static void SearchResultsEnsureInternalFields(DSearchResults* results) {
        byte* r = (byte*)results;
        if (r[516] != 0) {
            return;
        }
        dtsSearchResultsItem* item = (dtsSearchResultsItem*)(r + 24);
        sbyte*[] values = { (sbyte*)*(int*)(r + 32), (sbyte*)*(int*)(r + 36), GetDisplayName(item, 0, 0), GetTypeName(item), (sbyte*)*(int*)(r + 464) };
        string[] names = { "_Filename", "_Title", "_Name", "_Type", "_Request" };
        var packed = new List<byte>();
        for (int i = 0; i < names.Length; i++) {
            packed.AddRange(System.Text.Encoding.ASCII.GetBytes(names[i] + "\0"));
            packed.AddRange(new System.ReadOnlySpan<byte>(values[i], values[i] == null ? 0 : (int)strlen(values[i])).ToArray());
            packed.Add(0);
        }
        packed.Add(0);
        byte* temp = (byte*)malloc((uint)packed.Count);
        CollectionsMarshal.AsSpan(packed).CopyTo(new System.Span<byte>(temp, packed.Count));
        StringSetLoadPacked((DStringSet*)(r + 560), (int)temp, packed.Count);
        free(temp);
        r[516] = 1;
    }

    /// <summary>
    /// Loads item iItem of the engine results into the record's current item at 24.
    /// </summary>
    internal static void LoadSearchResultsItem(dtsSearchResults* results, int iItem) {
        int handle = *(int*)((byte*)results + 4);
        if (handle != 0) {
            dtsSR_GetDocInfo(handle, iItem, (dtsSearchResultsItem*)((byte*)results + 24));
        }
    }
}
