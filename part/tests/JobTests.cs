/*
 * Exercises the Module1 jobs one test per area, building each record as a zeroed block and reading
 * fields back at fixed byte offsets. Text and strings come from Mem, so every address a record
 * stores fits its 32-bit field. Engine-backed tests first register a managed object with Open and
 * then pass the returned handle through the records. A few tests also touch the file system
 * through temporary directories and delete them at the end.
 */
using System;
using System.IO;
using Xunit;
using static Mem;
using static Module1;
using static Engine;

// One test per job of Module1.
public unsafe class JobTests {
    [Fact]
    public void Text() {
        sbyte* text = S("abcab");
        Assert.Equal("World", T(stristr(S("Hello World"), S("WORLD"))));
        // "abcab" holds "ab" at 0 and 3; strrstr gives the later one, so the offset is 3.
        Assert.Equal(3, (int)(strrstr(text, S("ab")) - text));
        Assert.Equal(1, IsBlank(S(" \t\r\n")));
        fixed (char* w = " \t\u000b") {
            Assert.Equal(1, wcsIsBlank(w));
        }
        char* wide = stackalloc char[8];
        sbyte* narrow = (sbyte*)A(8);
        // The count 3 excludes the terminator, and the 8-char buffer leaves room for it.
        Assert.Equal(3, AnsiToUnicode(wide, S("abc"), 8));
        Assert.Equal(3, UnicodeToAnsi(narrow, wide, 8));
        Assert.Equal("abc", T(narrow));
        sbyte* buf = (sbyte*)A(70);
        Assert.True(I32_to_A(-42, buf, 70, 10) && T(buf) == "-42");
        Assert.True(U32_to_A(255, buf, 70, 16) && T(buf) == "ff");
        Assert.True(I64_to_A(-5000000000, buf, 70, 10) && T(buf) == "-5000000000");
        Assert.True(U64_to_A(ulong.MaxValue, buf, 70, 16) && T(buf) == "ffffffffffffffff");
        // 31 in hex is "1f", written with lowercase digits.
        Assert.Equal("1f", T(HexNumGetText(HexNumInit((HexNum*)A(64), 31))));
        DString* d = D("Alpha beta Gamma beta");
        // "beta" first occurs at 6. Starting the case-sensitive search at 7 skips that match and
        // finds the second one at 17.
        Assert.Equal(6, StringFindNoCase(d, S("BETA"), 0));
        Assert.Equal(17, StringFind(d, S("beta"), 7));
        Assert.Equal(11, StringFind(d, (sbyte)'G'));
        Assert.Equal(17, StringFindLast(d, S("beta")));
        Assert.True(StringContains(d, S("Gamma")));
        // Passing true lets the two leading spaces be skipped before the prefix is compared.
        Assert.True(StringStartsWithNoCase(D("  alpha beta"), S("ALPHA"), true));
        fixed (char* s = "report.PDF", e = ".PDF") {
            Assert.True(wcsEndsWith(s, e));
        }
        StringToUpper(d);
        Assert.Equal("ALPHA BETA GAMMA BETA", T(d));
        StringToLower(d);
        // The text is lowered first so that " gamma" matches. Truncating at it leaves "alpha
        // beta".
        StringTruncateAtText(d, S(" gamma"));
        Assert.Equal("alpha beta", T(d));
        // Truncation happens at the first space, not the last.
        StringTruncateAtChar(d, (sbyte)' ');
        Assert.Equal("alpha", T(d));
        // After StringAllocate the int at offset 8 reads 40 and the text reads as empty.
        StringAllocate(d, 40);
        Assert.Equal(40, *(int*)((byte*)d + 8));
        Assert.Equal("", T(d));
        Assert.True(StartsWithNoBreakSpace(S("\u00a0x")));
    }

    [Fact]
    public void FileDates() {
        // a is one second later than b, which is enough for IsFileDateGreater, and a date is never
        // greater than itself.
        dtsFileDate* a = Date(2024, 5, 17, 23, 59, 59);
        dtsFileDate* b = Date(2024, 5, 17, 23, 59, 58);
        Assert.True(IsFileDateValid(a));
        Assert.True(IsFileDateGreater(a, b));
        Assert.False(IsFileDateGreater(b, a));
        Assert.False(IsFileDateGreater(a, a));
        // After InitFileDate the day no longer validates. FileDateInit is expected to zero all
        // seven bytes of b.
        InitFileDate(a);
        FileDateInit((DFileDate*)b);
        Assert.False(IsFileDateDayValid(a));
        Assert.Equal(new byte[7], new ReadOnlySpan<byte>(b, 7).ToArray());
    }

    [Fact]
    public void OptionsRecords() {
        // Out-of-range values are clamped: 1 at 1808 becomes 16, 100000 at 1812 becomes 8192, and
        // the zero at 6728 becomes 1024.
        byte* o = A(6988);
        *(int*)(o + 1808) = 1;
        *(int*)(o + 1812) = 100000;
        ValidateOptions((dtsOptions*)o);
        Assert.Equal(16, *(int*)(o + 1808));
        Assert.Equal(8192, *(int*)(o + 1812));
        Assert.Equal(1024, *(int*)(o + 6728));
        // In the 908-byte second record, 500 at offset 300 is clamped down to 128.
        byte* o2 = A(908);
        *(int*)(o2 + 300) = 500;
        ValidateOptions2((dtsOptions2*)o2);
        Assert.Equal(128, *(int*)(o2 + 300));
        // Both records carry the size 6988 in their first int and the same value at 780. A single
        // differing int at 264 is enough to make OptionsEqual false.
        byte* src = A(6988);
        byte* same = A(6988);
        *(int*)src = *(int*)same = 6988;
        *(int*)(src + 780) = 7;
        *(int*)(same + 780) = 7;
        Assert.True(OptionsEqual((dtsOptions*)src, (dtsOptions*)same));
        *(int*)(src + 264) = 3;
        Assert.False(OptionsEqual((dtsOptions*)src, (dtsOptions*)same));
        // The index path lives at offset 8 (256 bytes) and the home path at 268 (512 bytes).
        strCopy((sbyte*)src + 8, S("c:\\index"), 256);
        strCopy((sbyte*)src + 268, S("c:\\home"), 512);
        // The value at 780 in the first layout lands at 272 in the second. The index path keeps
        // offset 8.
        CopyOptionsToOptions2((dtsOptions2*)o2, (dtsOptions*)src);
        Assert.Equal(7, *(int*)(o2 + 272));
        Assert.Equal("c:\\index", T((sbyte*)o2 + 8));
        // The 7436-byte DOptions holds the raw record followed by DStrings at 6988 (home) and 7116
        // (index). Its leading int is expected to stay 0 rather than take the source size.
        byte* options = A(7436);
        OptionsCopyFrom((DOptions*)options, (dtsOptions*)src);
        Assert.Equal(0, *(int*)options);
        Assert.Equal("c:\\home", T((DString*)(options + 6988)));
        Assert.Equal("c:\\index", T((DString*)(options + 7116)));
        // Options2CopyFrom turns the pointer at offset 268 into the DString at 908 of the
        // 1356-byte record.
        byte* other2 = A(908);
        *(int*)other2 = 908;
        Put(other2, 268, "d:\\home");
        byte* options2 = A(1356);
        Options2CopyFrom((DOptions2*)options2, (dtsOptions2*)other2);
        Assert.Equal("d:\\home", T((DString*)(options2 + 908)));
    }

    [Fact]
    public void SizeHeaderCopies() {
        byte* job = A(3300);
        byte* other = A(3300);
        // The source is filled with 0x33 so the test can see exactly which bytes are copied. Byte
        // 3253 is copied, byte 3254 is not, and the leading size int stays 0.
        new Span<byte>(other, 3300).Fill(0x33);
        AssignSearchJob((dtsSearchJob*)job, (dtsSearchJob*)other);
        Assert.Equal(0, *(int*)job);
        Assert.Equal(0x33, job[3253]);
        Assert.Equal(0, job[3254]);
        AssignIndexJob((dtsIndexJob*)job, (dtsIndexJob*)other);
        Assert.Equal(0, *(int*)job);
    }

    [Fact]
    public void RetrievedFileTables() {
        // The 16-byte table holds the array pointer at 0, a nonzero int at 4, the capacity at 8
        // and the count at 12.
        byte* table = A(16);
        InitRetrievedFileTable((dtsRetrievedFileTable*)table, 3);
        Assert.Equal(3, *(int*)(table + 8));
        byte* files = (byte*)*(int*)table;
        Assert.True(files != null && *(int*)(table + 4) != 0);
        // The test marks one byte in the array and sets the count to 2, so the copy has data to
        // carry over.
        files[795 + 10] = 7;
        *(int*)(table + 12) = 2;
        byte* copy = A(16);
        InitRetrievedFileTable((dtsRetrievedFileTable*)copy, 0);
        Assert.Equal(0, *(int*)copy);
        // The copy gets its own array (a different pointer) holding the marked byte and the count
        // of 2.
        CopyRetrievedFileTable((dtsRetrievedFileTable*)copy, (dtsRetrievedFileTable*)table);
        Assert.Equal(2, *(int*)(copy + 12));
        Assert.Equal(7, ((byte*)*(int*)copy)[795 + 10]);
        Assert.NotEqual(*(int*)table, *(int*)copy);
        // Clearing zeroes the count but keeps the capacity of 3; freeing then zeroes all four
        // ints.
        ClearRetrievedFileTable((dtsRetrievedFileTable*)table);
        Assert.Equal(0, *(int*)(table + 12));
        Assert.Equal(3, *(int*)(table + 8));
        FreeRetrievedFileTable((dtsRetrievedFileTable*)table);
        Assert.Equal(new int[4], new ReadOnlySpan<int>(table, 4).ToArray());
    }

    [Fact]
    public void SearchResultItems() {
        // The 190-byte item holds text pointers at 8 (path), 12 and 16, and the type id at 67.
        byte* item = A(190);
        Put(item, 8, "c:\\docs\\report.pdf");
        Put(item, 12, "Annual Report");
        Put(item, 16, "Finance");
        *(int*)(item + 67) = 227;
        dtsSearchResultsItem* it = (dtsSearchResultsItem*)item;
        Assert.Equal("a.txt", T(GetFileNamePart(S("c:\\docs\\a.txt"))));
        // With a second argument of 0 the name is the last path part. With 1 it is the text at 12,
        // and GetDisplayTitle with 1 returns the text at 16.
        Assert.Equal("report.pdf", T(GetDisplayName(it, 0, 0)));
        Assert.Equal("Annual Report", T(GetDisplayName(it, 1, 0)));
        Assert.Equal("Annual Report", T(GetDisplayTitle(it, 0, 0)));
        Assert.Equal("Finance", T(GetDisplayTitle(it, 1, 0)));
        // Type id 227 maps to "PDF".
        Assert.Equal("PDF", T(GetTypeName(it)));
    }

    [Fact]
    public void SearchJobs() {
        byte* j = A(3700);
        DSearchJob* job = (DSearchJob*)j;
        // The int at 3666 keeps both bits, while the short at 3658 keeps only the low 16 bits:
        // 0x10200 becomes 0x200.
        SearchJobSetFlag(job, 0x10000 | 0x200, 1);
        Assert.Equal(0x10200, *(int*)(j + 3666));
        Assert.Equal(0x200, *(short*)(j + 3658));
        SearchJobSetFuzziness(job, 3);
        SearchJobSetPhonic(job, 1);
        SearchJobSetStemming(job, 1);
        SearchJobSetNaturalLanguage(job, 1);
        SearchJobSetSynonyms(job, 1, 1, 0, 1);
        // Each setter ORs its own bits into the int at 3666. Fuzziness 3 is also stored in the
        // short at 3660.
        Assert.Equal(0x10200 | 1 | 2 | 4 | 8 | 16 | 64 | 128, *(int*)(j + 3666));
        Assert.Equal(3, *(short*)(j + 3660));
        // 50000 does not fit the short at 3654, which stays 0, yet SearchJobGetMaxFiles still
        // returns 50000.
        SearchJobSetMaxFiles(job, 50000);
        Assert.Equal(0, *(short*)(j + 3654));
        Assert.Equal(50000, SearchJobGetMaxFiles(job));
        SearchJobSetFlags(job, 0xff);
        Assert.Equal(0, *(short*)(j + 3658));
        SearchJobClearFlags(job);
        Assert.Equal(0, *(int*)(j + 3666));
    }

    [Fact]
    public void ReportJobs() {
        byte* r = A(900);
        DSearchReportJob* job = (DSearchReportJob*)r;
        // Word context sets mode bit 1 at 748 and stores the word count at 752.
        ReportJobSetWordContext(job, 5);
        Assert.Equal(1, *(int*)(r + 748));
        Assert.Equal(5, *(int*)(r + 752));
        // Paragraph context replaces bit 1 with 2 and adds 16 for the second argument of 1.
        ReportJobSetParagraphContext(job, 2, 1);
        Assert.Equal(2 | 16, *(int*)(r + 748));
        // Whole file and select-all swap bit 2 for 4 and add 8, keeping 16.
        ReportJobSetWholeFile(job);
        ReportJobSelectAll(job);
        Assert.Equal(4 | 8 | 16, *(int*)(r + 748));
        // Selecting items 3 to 5 drops bit 4 and builds a bitmap at the pointer in 856: bits 3, 4
        // and 5 give 0x38.
        ReportJobSelectItems(job, 3, 5);
        Assert.Equal(8 | 16, *(int*)(r + 748));
        Assert.Equal(0x38u, *(uint*)*(int*)(r + 856));
        // Prepare stores the address of offset 400 of the same record into 744.
        ReportJobPrepare(job);
        Assert.Equal((int)(r + 400), *(int*)(r + 744));
    }

    [Fact]
    public void MemoryStreamsAndDataSources() {
        // The 1888-byte stream is taken from @new so the clone and the filled records can refer to
        // it.
        DMemoryInputStream* m = MemoryStreamInit((DMemoryInputStream*)@new(1888));
        byte* p = (byte*)m;
        MemoryStreamSetData(m, S("0123456789"), 10);
        sbyte* buf = (sbyte*)A(16);
        Assert.Equal(4, MemoryStreamRead(m, buf, 4));
        Assert.Equal("0123", T(buf));
        // After seeking to 8 only "89" is left, so a request for 5 bytes returns 2.
        MemoryStreamSeek(m, 8);
        Assert.Equal(2, MemoryStreamRead(m, buf, 5));
        // Removing 3 bytes at 2 drops "234" from "0123456789" and leaves the 7 bytes "0156789".
        MemoryStreamRemove(m, 2, 3);
        StringAssign((DString*)(p + 1816), S("doc.txt"));
        strCopy((sbyte*)p + 52, S("mem.txt"), 512);
        // The clone gets its own data buffer (a different pointer at 1872) holding the same 7
        // bytes, and a copy of the DString at 1816.
        DMemoryInputStream* clone = MemoryStreamClone(m);
        Assert.Equal("0156789", new string((sbyte*)*(int*)((byte*)clone + 1872), 0, 7));
        Assert.NotEqual(*(int*)(p + 1872), *(int*)((byte*)clone + 1872));
        Assert.Equal("doc.txt", T((DString*)((byte*)clone + 1816)));
        Assert.True(InputStreamFromData(m) == m);
        byte* s = A(98);
        // The 98-byte record gets the stream pointer at 26, the address of the name at 52 in its
        // first int, the DString text at 4, and 10 in the long at 86.
        InputStreamFillRecord((DInputStreamBase*)m, (dtsInputStream*)s);
        Assert.Equal((int)m, *(int*)(s + 26));
        Assert.Equal((int)(p + 52), *(int*)s);
        Assert.Equal("doc.txt", T((sbyte*)*(int*)(s + 4)));
        Assert.Equal(10L, *(long*)(s + 86));
        // Both tag values are needed for DataSource2FromData to accept the block. With only the
        // one at 4, just DataSourceFromData does.
        byte* ds = A(300);
        *(int*)(ds + 4) = 33686018;
        *(int*)(ds + 224) = 50529027;
        Assert.True(DataSourceFromData(ds) != null && DataSource2FromData(ds) != null);
        rk = 5;
        byte* dest = A(44);
        DataSource2FillRecord((DDataSourceBase2*)ds, (dtsDataSource*)dest);
        Assert.Equal((int)ds, *(int*)(dest + 4));
        Assert.Equal(5, *(int*)(dest + 32));
        // The 76-byte record's pointers at 4 and 20 become DStrings at 76 and 108 of the 140-byte
        // info.
        byte* info = A(140);
        byte* other = A(76);
        Put(other, 4, "a.doc");
        Put(other, 20, "A document");
        DataSourceFileInfoCopyFrom((DDataSourceFileInfo*)info, (dtsDataSourceFileInfo*)other);
        Assert.Equal("a.doc", T((DString*)(info + 76)));
        Assert.Equal("A document", T((DString*)(info + 108)));
        // Filling from the stream record takes the name text at offset 52 of the stream and the
        // size from its long at 86.
        DataSourceFileInfoCopyFromStream((DDataSourceFileInfo*)info, (dtsInputStream*)s);
        Assert.Equal("mem.txt", T((DString*)(info + 76)));
        Assert.Equal(10L, *(long*)(info + 8));
    }

    [Fact]
    public void JobsAndThreads() {
        // Writing this value at 4 is what lets JobFromData and OutputFromData accept the block; a
        // zeroed block is rejected.
        byte* job = A(230);
        *(int*)(job + 4) = 1126240820;
        Assert.True(JobFromData(job) == job && OutputFromData(job) == job);
        Assert.True(JobFromData(A(8)) == null);
        byte* thread = A(16);
        JobThreadInit((DJobThread*)thread, (DJobBase*)job);
        Assert.True(JobThreadFromData(thread) == thread);
        // JobThreadExit leaves by throwing Engine.ThreadExit and sets bytes 4 and 5 of the thread
        // to 1.
        Assert.Throws<Engine.ThreadExit>(() => JobThreadExit((DJobThread*)thread));
        Assert.True(thread[4] == 1 && thread[5] == 1);
        // The handle placed at 8 is closed by JobThreadDestroy, so the later CloseHandle gets 0.
        // RuleTests sees 1 for a handle still open.
        int handle = Open(new object());
        *(int*)(thread + 8) = handle;
        JobThreadDestroy((DJobThread*)thread);
        Assert.True(JobThreadFromData(thread) == null);
        Assert.Equal(0, CloseHandle((uint)handle));
        // The 48-byte error record points at the job (offset 4) and its message (offset 8).
        // HandleJobError returns 0 and stores the text for JobGetErrorText.
        byte* error = A(48);
        *(int*)(error + 4) = (int)job;
        Put(error, 8, "disk full");
        Assert.Equal(0, HandleJobError((dtsErrorInfo*)error));
        DString* text = (DString*)A(20);
        JobGetErrorText((DJobBase*)job, text);
        Assert.Equal("disk full", T(text));
        JobFinish((DJobBase*)job, 1);
        Assert.Equal(1, HandleJobMessage(job, (dtsMessage*)A(8)));
        string source = Directory.CreateTempSubdirectory().FullName, target = Directory.CreateTempSubdirectory().FullName;
        File.WriteAllText(Path.Combine(source, "a.txt"), "alpha");
        // The path list at 172 holds two null-terminated entries, target then source.
        Put(job, 172, target + "\0" + source + "\0");
        // With these arguments the merge copies a.txt into the target, sets the int at 100 to 1
        // and leaves 92 at 0.
        MergeJobSetTarget((DIndexMergeJob*)job, 0, 0);
        MergeJobExecute((DIndexMergeJob*)job);
        Assert.True(File.Exists(Path.Combine(target, "a.txt")));
        Assert.Equal(1, *(int*)(job + 100));
        Assert.Equal(0, *(int*)(job + 92));
        // Verifying a path that does not exist sets the int at 92 to 1.
        Put(job, 160, Path.Combine(target, "missing"));
        VerifyJobExecute((DIndexVerifyJob*)job);
        Assert.Equal(1, *(int*)(job + 92));
        Directory.Delete(source, true);
        Directory.Delete(target, true);
    }

    [Fact]
    public void OwningHolders() {
        // Holders are 8 bytes: the object pointer at 0 and an ownership byte at 4.
        int handle = Open(new Engine.Results());
        byte* holder = A(8);
        byte* results = Results(handle);
        SearchResultsPtrInit((SearchResultsPtr*)holder, (DSearchResults*)results);
        // Resetting an owning holder to null releases the results, so the handle is already closed
        // when CloseHandle runs.
        SearchResultsPtrReset((SearchResultsPtr*)holder, null);
        Assert.Equal(0, CloseHandle((uint)handle));
        byte* filter = A(4);
        *(int*)filter = Open(new object());
        int filterHandle = *(int*)filter;
        // Destroying the filter holder frees the filter handle, which is why dtsSF_Free then
        // returns 0.
        SearchFilterPtrInit((SearchFilterPtr*)holder, (dtsSearchFilter*)filter);
        SearchFilterPtrDestroy((SearchFilterPtr*)holder);
        Assert.Equal(0, dtsSF_Free((uint)filterHandle));
        DataSourcePtrInit((DataSourcePtr*)holder, (DDataSourceBase*)A(300));
        DataSourcePtrDestroy((DataSourcePtr*)holder);
        Assert.Equal(0, *(int*)holder);
        byte* file = A(2016);
        // FileStreamPtrInit marks the holder as owner. Release hands back the pointer and clears
        // both fields without freeing the stream.
        FileStreamPtrInit((FileStreamPtr*)holder, (DFileInputStream*)file);
        Assert.Equal(1, holder[4]);
        Assert.True(FileStreamPtrRelease((FileStreamPtr*)holder) == file && *(int*)holder == 0 && holder[4] == 0);
        DMemoryInputStream* m = MemoryStreamInit((DMemoryInputStream*)@new(1888));
        MemoryStreamPtrInit((MemoryStreamPtr*)holder, m);
        Assert.True(MemoryStreamPtrRelease((MemoryStreamPtr*)holder) == m && *(int*)holder == 0 && holder[4] == 0);
    }

    [Fact]
    public void ErrorRecords() {
        // ClearErrorInfo zeroes both ints, at 36 and 44.
        byte* e = A(48);
        *(int*)(e + 36) = 3;
        *(int*)(e + 44) = 1;
        ClearErrorInfo((dtsErrorInfo*)e);
        Assert.Equal(0, *(int*)(e + 36) | *(int*)(e + 44));
        // In the 1560-byte exception, the message is at 24, the file name at 1048, and the longs
        // at 0 and 16.
        DFileException* a = (DFileException*)A(1560);
        DFileException* b = (DFileException*)A(1560);
        FileExceptionSetMessage(a, S("read failed"));
        bdt(a, 42);
        FileExceptionSetFileName(a, S("f.txt"));
        *(long*)a = 7;
        // FileExceptionAssign copies both texts and both longs.
        FileExceptionAssign(b, a);
        Assert.Equal("read failed", T((sbyte*)b + 24));
        Assert.Equal("f.txt", T((sbyte*)b + 1048));
        Assert.Equal(42L, *(long*)((byte*)b + 16));
        Assert.Equal(7L, *(long*)b);
        // Clear empties the message and zeroes the long at 16.
        FileExceptionClear(b);
        Assert.Equal("", T((sbyte*)b + 24));
        Assert.Equal(0L, *(long*)((byte*)b + 16));
    }

    [Fact]
    public void SearchResults() {
        // Fields are name/value pairs, so "Author" maps to "Ann".
        var doc = new Engine.Doc { Filename = "c:\\d\\a.pdf", Title = "Tax", TypeId = 227, Fields = new[] { "Author", "Ann" }, Hits = new[] { 3, 9 } };
        var engineResults = new Engine.Results { Request = "alpha AND beta" };
        engineResults.Docs.Add(doc);
        engineResults.Selections.AddRange(new[] { 0, 2 });
        int handle = Open(engineResults);
        byte* r = Results(handle);
        DSearchResults* results = (DSearchResults*)r;
        // Reset loads the request text into the DString at 452 and sets the int at 488 to -1.
        SearchResultsReset(results);
        Assert.Equal("alpha AND beta", T((DString*)(r + 452)));
        Assert.Equal(-1, *(int*)(r + 488));
        DString* dest = (DString*)A(20);
        // Names with a leading underscore select built-in values. Other names match field names
        // regardless of case.
        Assert.Equal(0, SearchResultsGetField(results, S("_Filename"), dest));
        Assert.Equal("c:\\d\\a.pdf", T(dest));
        Assert.Equal(0, SearchResultsGetField(results, S("author"), dest));
        Assert.Equal("Ann", T(dest));
        Assert.Equal(1, r[517]);
        *(int*)(r + 488) = 0;
        SearchResultsMakePdfHighlightFile(results, dest);
        Assert.True(File.Exists(T(dest)));
        File.Delete(T(dest));
        byte* selections = A(16);
        // The DIntArray holds its count at 0 and its data pointer at 8.
        SearchResultsGetSelections(results, (DIntArray*)selections);
        Assert.Equal(new[] { 0, 2 }, new ReadOnlySpan<int>((int*)*(int*)(selections + 8), *(int*)selections).ToArray());
        int otherHandle = Open(new Engine.Results());
        byte* other = Results(otherHandle);
        // Assigning closes the target's own handle (CloseHandle then gets 0) and gives it a handle
        // different from the source's, along with a copy of the request.
        SearchResultsAssign((DSearchResults*)other, results);
        Assert.Equal(0, CloseHandle((uint)otherHandle));
        Assert.NotEqual(handle, *(int*)(other + 4));
        Assert.Equal("alpha AND beta", T((DString*)(other + 452)));
        // Self-assignment must keep a live handle at offset 4.
        SearchResultsAssign(results, results);
        Assert.NotEqual(0, *(int*)(r + 4));
    }

    [Fact]
    public void PathRequests() {
        // The request holds DStrings at 0 (input path), 20 (output), 40 (local root), 60 (virtual
        // root) and 80 (UNC root).
        byte* q = A(128);
        DConvertPathRequest* request = (DConvertPathRequest*)q;
        StringAssign((DString*)(q + 40), S("C:\\Sites\\web"));
        StringAssign((DString*)(q + 60), S("/web"));
        StringAssign((DString*)(q + 80), S("\\\\srv\\web"));
        StringAssign((DString*)q, S("C:\\Sites\\web\\docs\\a.htm"));
        // The local root is replaced by "/web" and backslashes become slashes. The ints at 104 and
        // 120 read 1 and the passed 3.
        ConvertPathToVirtual(request, 3, false);
        Assert.Equal(1, *(int*)(q + 104));
        Assert.Equal(3, *(int*)(q + 120));
        Assert.Equal("/web/docs/a.htm", T((DString*)(q + 20)));
        // ConvertPathToUnc swaps the local root for the UNC root and keeps the backslashes.
        ConvertPathToUnc(request);
        Assert.Equal("\\\\srv\\web\\docs\\a.htm", T((DString*)(q + 20)));
        StringAssign((DString*)q, S("/web/docs/a.htm"));
        // Going back to local turns slashes into backslashes and sets the int at 104 to 66.
        ConvertPathToLocal(request, 3, true);
        Assert.Equal(66, *(int*)(q + 104));
        Assert.Equal("C:\\Sites\\web\\docs\\a.htm", T((DString*)(q + 20)));
        StringAssign((DString*)q, S("\\\\srv\\web\\b.htm"));
        // A UNC path under the mapped root resolves to the local root.
        ConvertPathResolveMapped(request);
        Assert.Equal("C:\\Sites\\web\\b.htm", T((DString*)(q + 20)));
    }
}
