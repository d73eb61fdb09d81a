/*
 * Checks the edge cases the Module1 jobs depend on: null and empty strings, buffers that are too
 * small, out-of-range dates and sizes, and ownership of engine handles and memory. Each test sets
 * up raw records through Mem and checks single fields by offset. Several expectations can be
 * traced through Runtime.cs, for instance the buffer that ToA empties and the tm layout that
 * _gmtime64_s fills.
 */
using System;
using System.IO;
using Xunit;
using static Engine;
using static Mem;
using static Module1;

// The rules and error paths the jobs rest on: bounds, null and empty input, ownership.
public unsafe class RuleTests {
    [Fact]
    public void TextBoundsAndEmptyInput() {
        // A null haystack and an empty needle both give null rather than a match.
        Assert.True(stristr(null, S("a")) == null && stristr(S("abc"), S("")) == null);
        Assert.True(strrstr(S("ab"), S("abc")) == null && strrstr(S(""), S("a")) == null);
        sbyte* t = S("ABab");
        // The search is case-sensitive: in "ABab" the last "ab" is at 2, and the "AB" at 0 does
        // not count.
        Assert.Equal(2, (int)(strrstr(t, S("ab")) - t));
        DString* d = D("abc");
        // A null or empty needle, one longer than the text, or a zero char all give -1. Only the
        // NoCase search matches "ABC".
        Assert.Equal(-1, StringFindNoCase(d, null, 0));
        Assert.Equal(-1, StringFind(d, S(""), 0));
        Assert.Equal(-1, StringFindNoCase(d, S("abcd"), 0));
        Assert.Equal(-1, StringFind(d, (sbyte)0));
        Assert.Equal(0, StringFindNoCase(d, S("ABC"), 0));
        Assert.Equal(-1, StringFind(d, S("ABC"), 0));
        // A truncation marker that is not found leaves the text unchanged.
        StringTruncateAtText(d, S("x"));
        StringTruncateAtChar(d, (sbyte)'x');
        Assert.Equal("abc", T(d));
        sbyte* buf = (sbyte*)A(4);
        // "-420" needs 5 bytes with its terminator. With a size of 4, ToA takes its too-small
        // path, so the call returns false and the buffer is emptied.
        Assert.False(I32_to_A(-420, buf, 4, 10));
        Assert.Equal("", T(buf));
        // Radix 1 is outside 2..36.
        Assert.False(U32_to_A(5, buf, 4, 1));
        char* w = stackalloc char[3];
        // With room for 3 chars, only 2 are converted and the third slot holds the terminator.
        Assert.Equal(2, AnsiToUnicode(w, S("abcdef"), 3));
        Assert.Equal("ab", new string(w));
        // Null counts as blank. The UTF-8 bytes of U+00A0 fall outside isspace's range (space or
        // 9..13), so that string is not blank.
        Assert.Equal(1, IsBlank(null));
        Assert.Equal(0, IsBlank(S("\u00a0")));
        Assert.Equal(0, IsBlank(S(" x")));
        Assert.Equal(1, wcsIsBlank(null));
        // Control characters other than tab, and multi-byte UTF-8 input, are rejected.
        Assert.False(IsAsciiText(S("a\u0001"), -1));
        Assert.False(IsAsciiText(S("é"), -1));
        Assert.True(IsAsciiText(S("tab\tok"), -1));
        Assert.False(StringStartsWithNoCase(D(" alpha"), S("alpha"), false));
        fixed (char* s = "ab", e = "xab") {
            Assert.False(wcsEndsWith(s, e));
        }
        // Null sorts before the empty string, and two nulls compare equal.
        Assert.True(CompareStrings(null, S("")) < 0 && CompareStrings(null, null) == 0 && CompareStrings(S("b"), S("a")) > 0);
    }

    [Fact]
    public void StringCopiesAndDecoding() {
        // The stored text is UTF-8, so "é" is two bytes but decodes to one char. A 3-char buffer
        // holds "hé" plus the terminator.
        DString* d = D("héllo");
        Assert.Equal("héllo", new string(StringToUnicode(d)));
        char* small = stackalloc char[3];
        StringToUnicode(d, small, 3);
        Assert.Equal("hé", new string(small));
        int buffer = *(int*)((byte*)d + 12);
        // Assigning a string to itself must keep its buffer; a copy gets a new one.
        StringAssign(d, d);
        Assert.Equal(buffer, *(int*)((byte*)d + 12));
        DString* copy = StringInitCopy((DString*)A(20), d);
        Assert.Equal("héllo", T(copy));
        Assert.NotEqual(buffer, *(int*)((byte*)copy + 12));
        tm* time = (tm*)A(36);
        // 951782400 is 2000-02-29 00:00:00 UTC. In tm order this gives day 29, month 1
        // (zero-based), year 100, weekday 2 (Tuesday) and yearday 59 (31 + 28).
        long when = 951782400;
        Assert.Equal(0, gmtime_s(time, &when));
        Assert.Equal(new[] { 0, 0, 0, 29, 1, 100, 2, 59, 0 }, new ReadOnlySpan<int>(time, 9).ToArray());
        // A negative time takes _gmtime64_s's error path.
        when = -1;
        Assert.NotEqual(0, gmtime_s(time, &when));
    }

    [Fact]
    public void FileDateRules() {
        // Hour 24, minute 60 and second 60 are each invalid.
        Assert.False(IsFileDateTimeValid(Date(2000, 1, 1, 24, 0, 0)) || IsFileDateTimeValid(Date(2000, 1, 1, 0, 60, 0)) || IsFileDateTimeValid(Date(2000, 1, 1, 0, 0, 60)));
        // Years 1000 and 4000 both fall outside the accepted range, while 1001 is inside it.
        Assert.False(IsFileDateDayValid(Date(1000, 1, 1, 0, 0, 0)) || IsFileDateDayValid(Date(4000, 1, 1, 0, 0, 0)));
        Assert.False(IsFileDateDayValid(Date(2000, 0, 1, 0, 0, 0)) || IsFileDateDayValid(Date(2000, 1, 32, 0, 0, 0)));
        Assert.True(IsFileDateValid(Date(1001, 12, 31, 0, 0, 0)) && !IsFileDateValid(Date(1001, 13, 31, 0, 0, 0)));
        // The year decides before anything else, so the first second of 2001 beats the last second
        // of 2000.
        Assert.True(IsFileDateGreater(Date(2001, 1, 1, 0, 0, 0), Date(2000, 12, 31, 23, 59, 59)));
        // An invalid month does not make a date greater.
        Assert.False(IsFileDateGreater(Date(2000, 200, 1, 0, 0, 0), Date(2000, 1, 1, 0, 0, 0)));
    }

    [Fact]
    public void OptionsRules() {
        byte* o = A(6988);
        // Validating a zeroed record leaves the int at 6740 at 0.
        ValidateOptions((dtsOptions*)o);
        Assert.Equal(0, *(int*)(o + 6740));
        byte* a = A(6988);
        byte* b = A(6988);
        *(int*)a = 6988;
        *(int*)b = 6752;
        Assert.False(OptionsEqual((dtsOptions*)a, (dtsOptions*)b));
        *(int*)b = 6988;
        // "x" ends at byte 9, so a differing byte 10 after the terminator is ignored, while a
        // difference at 6672 is not.
        strCopy((sbyte*)a + 8, S("x"), 256);
        strCopy((sbyte*)b + 8, S("x"), 256);
        a[10] = 1;
        Assert.True(OptionsEqual((dtsOptions*)a, (dtsOptions*)b));
        a[6472 + 200] = 1;
        Assert.False(OptionsEqual((dtsOptions*)a, (dtsOptions*)b));
        byte* c = A(908);
        byte* e = A(908);
        *(int*)c = *(int*)e = 908;
        // The two "words" strings live at different addresses yet compare equal, so the comparison
        // is by text.
        Put(c, 276, "words");
        Put(e, 276, "words");
        Assert.True(Options2Equal((dtsOptions2*)c, (dtsOptions2*)e));
        Put(e, 276, "other");
        Assert.False(Options2Equal((dtsOptions2*)c, (dtsOptions2*)e));
    }

    [Fact]
    public void ProgressInfoCopyDropsPointers() {
        byte* info = A(300);
        byte* other = A(300);
        new Span<byte>(other, 300).Fill(0x5a);
        // Filling the source with 0x5a makes any copied value visible. These three fields still
        // come out zero.
        CopyIndexProgressInfo((dtsIndexProgressInfo*)info, (dtsIndexProgressInfo*)other);
        Assert.Equal(0, *(int*)(info + 8) | *(int*)(info + 247) | *(int*)(info + 68));
    }

    [Fact]
    public void ItemNameRules() {
        // Null and empty paths give null, a lone backslash comes back whole, and a trailing
        // separator gives "".
        Assert.True(GetFileNamePart(null) == null && GetFileNamePart(S("")) == null);
        Assert.Equal("\\", T(GetFileNamePart(S("\\"))));
        Assert.Equal("", T(GetFileNamePart(S("c:\\docs\\"))));
        // A forward slash also counts as a separator.
        Assert.Equal("b", T(GetFileNamePart(S("a/b"))));
        byte* item = A(190);
        dtsSearchResultsItem* it = (dtsSearchResultsItem*)item;
        // For type 212, the name is the part after the last "|", and a path containing ">" is
        // typed "Archive member".
        Put(item, 8, "c:\\mail.pst>Inbox|Re: hi");
        *(int*)(item + 67) = 212;
        Assert.Equal("Re: hi", T(GetDisplayName(it, 0, 0)));
        Assert.Equal("Archive member", T(GetTypeName(it)));
        Put(item, 8, "c:\\docs\\a.txt");
        Assert.Equal("Archive", T(GetTypeName(it)));
        // A title that matches the path regardless of case, or is only spaces, falls back to the
        // file name.
        Put(item, 12, "C:\\DOCS\\A.TXT");
        Assert.Equal("a.txt", T(GetDisplayName(it, 0, 0)));
        Put(item, 12, "  ");
        Assert.Equal("a.txt", T(GetDisplayName(it, 0, 0)));
        Put(item, 12, "Home page");
        Put(item, 16, "sub");
        Assert.Equal("Home page", T(GetDisplayName(it, 0, 0)));
        Assert.Equal("sub", T(GetDisplayTitle(it, 0, 0)));
        *(int*)(item + 67) = 226;
        Assert.Equal("a.txt", T(GetDisplayName(it, 0, 0)));
        Assert.Equal("Home page", T(GetDisplayTitle(it, 0, 0)));
        Assert.Equal("Home page", T(GetDisplayName(it, 0, 1)));
    }

    [Fact]
    public void SearchJobRules() {
        byte* j = A(3700);
        DSearchJob* job = (DSearchJob*)j;
        // A negative limit zeroes both the short at 3654 and the int at 3678. With the int at 0,
        // the getter reads the short.
        SearchJobSetMaxFiles(job, -5);
        Assert.True(*(short*)(j + 3654) == 0 && *(int*)(j + 3678) == 0);
        SearchJobSetMaxFiles(job, 100);
        Assert.Equal(100, *(short*)(j + 3654));
        *(int*)(j + 3678) = 0;
        Assert.Equal(100, SearchJobGetMaxFiles(job));
        // 70000 wraps in the short: 70000 - 65536 = 4464.
        SearchJobSetFuzziness(job, 70000);
        Assert.Equal(70000 - 65536, *(short*)(j + 3660));
        // Setting and then clearing bit 4 still leaves 1 in the int at 3666.
        SearchJobSetFlag(job, 4, 1);
        SearchJobSetFlag(job, 4, 0);
        Assert.Equal(1, *(int*)(j + 3666));
    }

    [Fact]
    public void ReportSelectionRules() {
        byte* r = A(900);
        DSearchReportJob* job = (DSearchReportJob*)r;
        // A range whose start is past its end clears the mode int and leaves no bitmap pointer.
        // Item 1 alone gives bitmap value 2.
        ReportJobSelectAll(job);
        ReportJobSelectItems(job, 5, 4);
        Assert.Equal(0, *(int*)(r + 748));
        Assert.Equal(0, *(int*)(r + 856));
        ReportJobSelectItems(job, 1, 1);
        Assert.Equal(2u, *(uint*)*(int*)(r + 856));
    }

    [Fact]
    public void StreamBoundsAndTags() {
        DMemoryInputStream* m = MemoryStreamInit((DMemoryInputStream*)@new(1888));
        byte* p = (byte*)m;
        MemoryStreamSetData(m, S("abcdef"), 6);
        sbyte* buf = (sbyte*)A(16);
        MemoryStreamSeek(m, 4);
        // From position 4 of "abcdef" only "ef" remains, so 2 of the 10 requested bytes are read.
        Assert.Equal(2, MemoryStreamRead(m, buf, 10));
        Assert.Equal("ef", T(buf));
        // Reading after seeking past the end returns -3.
        MemoryStreamSeek(m, 9);
        Assert.Equal(-3, MemoryStreamRead(m, buf, 1));
        // A removal starting past the end changes nothing. One running past the end cuts the data
        // to its first 4 bytes.
        MemoryStreamRemove(m, 10, 2);
        MemoryStreamSeek(m, 0);
        Assert.Equal(6, MemoryStreamRead(m, buf, 10));
        MemoryStreamRemove(m, 4, 10);
        MemoryStreamSeek(m, 0);
        Assert.Equal(4, MemoryStreamRead(m, buf, 10));
        *(long*)(p + 52 + 1606) = 0;
        *(int*)(p + 52 + 1024) = 77;
        byte* s = A(98);
        InputStreamFillRecord((DInputStreamBase*)m, (dtsInputStream*)s);
        Assert.Equal(0, *(int*)(s + 4));
        Assert.Equal(77, *(int*)(s + 8));
        *(long*)(s + 86) = -1;
        Assert.Equal(77L, GetInputStreamSize((dtsInputStream*)s));
        // A null or untagged block is never accepted as a stream.
        Assert.True(InputStreamFromData(null) == null && InputStreamFromData(A(64)) == null);
        byte* ds = A(300);
        *(int*)(ds + 4) = 33686018;
        Assert.True(DataSourceFromData(ds) == ds && DataSource2FromData(ds) == null && DataSourceFromData(null) == null);
    }

    [Fact]
    public void OwnershipRules() {
        int handle = Open(new Results());
        byte* results = Results(handle);
        byte* holder = A(8);
        SearchResultsPtrInit((SearchResultsPtr*)holder, (DSearchResults*)results);
        // Assigning the same results keeps the holder's ownership. Release then gives it up, so
        // Destroy leaves the handle open and CloseHandle still gets 1.
        SearchResultsPtrAssign((SearchResultsPtr*)holder, (DSearchResults*)results);
        SearchResultsPtrRelease((SearchResultsPtr*)holder);
        SearchResultsPtrDestroy((SearchResultsPtr*)holder);
        Assert.Equal(1, CloseHandle((uint)handle));
        byte* filter = A(4);
        *(int*)filter = Open(new object());
        *(int*)holder = (int)filter;
        // With the ownership byte at 0, Free only clears the pointer, so dtsSF_Free can still free
        // the filter's handle.
        holder[4] = 0;
        SearchFilterPtrFree((SearchFilterPtr*)holder);
        Assert.Equal(0, *(int*)holder);
        Assert.Equal(1, dtsSF_Free((uint)*(int*)filter));
        // Reset returns the new filter and makes the holder its owner.
        Assert.True(SearchFilterPtrReset((SearchFilterPtr*)holder, (dtsSearchFilter*)filter) == filter && holder[4] == 1);
        // Holding null never sets the ownership byte.
        DataSourcePtrInit((DataSourcePtr*)holder, null);
        Assert.True(*(int*)holder == 0 && holder[4] == 0);
        FileStreamPtrInit((FileStreamPtr*)holder, null);
        Assert.Equal(0, holder[4]);
        byte* thread = A(16);
        JobThreadInit((DJobThread*)thread, null);
        *(int*)(thread + 8) = Open(new object());
        // Closing the handle zeroes offset 8 but keeps the thread valid. Destroy can then run
        // twice.
        JobThreadCloseHandle((DJobThread*)thread);
        Assert.True(JobThreadFromData(thread) == thread && *(int*)(thread + 8) == 0);
        JobThreadDestroy((DJobThread*)thread);
        JobThreadDestroy((DJobThread*)thread);
        Assert.True(JobThreadFromData(thread) == null);
    }

    [Fact]
    public void JobErrorsAndOutputs() {
        // A null record, and one whose job pointer does not lead to a tagged job, both return 0.
        Assert.Equal(0, HandleJobError(null));
        byte* error = A(48);
        *(int*)(error + 4) = (int)A(8);
        Assert.Equal(0, HandleJobError((dtsErrorInfo*)error));
        byte* parent = A(230);
        byte* child = A(230);
        *(int*)(parent + 4) = *(int*)(child + 4) = 1126240820;
        // The error is raised on the child but shows up in the parent's error text.
        JobSetParent((DJobBase*)child, (DJobBase*)parent);
        *(int*)(error + 4) = (int)child;
        Put(error, 8, "disk full");
        HandleJobError((dtsErrorInfo*)error);
        DString* text = (DString*)A(20);
        JobGetErrorText((DJobBase*)parent, text);
        Assert.Equal("disk full", T(text));
        Assert.Equal(0, HandleJobMessage(A(8), (dtsMessage*)A(8)));
        // The child's own text at 24 is added after a newline.
        Put(child, 24, "second");
        JobGetErrorText((DJobBase*)child, text);
        Assert.Equal("disk full\nsecond", T(text));
        DFileException* ex = (DFileException*)A(1560);
        // The message is cut to 1023 chars; null empties it.
        FileExceptionSetMessage(ex, S(new string('x', 2000)));
        Assert.Equal(1023, T((sbyte*)ex + 24).Length);
        FileExceptionSetMessage(ex, null);
        Assert.Equal("", T((sbyte*)ex + 24));
        byte* output = A(600);
        *(int*)(output + 4) = 1126240820;
        // A maximum length sets mode 1 at 536 and stores the length at 540. Unlimited sets mode 2.
        OutputBaseSetMaxLength((DOutputBase*)output, 500);
        Assert.Equal(1, *(int*)(output + 536));
        Assert.Equal(500, *(int*)(output + 540));
        OutputBaseSetUnlimited((DOutputBase*)output);
        OutputBaseSetFormat((DOutputBase*)output, 4);
        Assert.Equal(2, *(int*)(output + 536));
        Assert.Equal(4, *(int*)(output + 424));
        // After destruction the block is no longer recognized as an output.
        OutputBaseDestroy((DOutputBase*)output);
        Assert.True(OutputFromData(output) == null);
    }

    [Fact]
    public void IndexJobRules() {
        string target = Directory.CreateTempSubdirectory().FullName, source = Directory.CreateTempSubdirectory().FullName;
        File.WriteAllText(Path.Combine(target, "old.txt"), "old");
        File.WriteAllText(Path.Combine(source, "new.txt"), "new");
        byte* job = A(230);
        Put(job, 172, target + "\0" + source + "\0");
        // With a second argument of 1, the merge leaves only the source files in the target and
        // drops old.txt.
        MergeJobSetTarget((DIndexMergeJob*)job, 0, 1);
        MergeJobExecute((DIndexMergeJob*)job);
        Assert.Equal(new[] { "new.txt" }, Array.ConvertAll(Directory.GetFiles(target), Path.GetFileName));
        // A first argument of 2 makes the merge set the error int at 92.
        MergeJobSetTarget((DIndexMergeJob*)job, 2, 0);
        MergeJobExecute((DIndexMergeJob*)job);
        Assert.Equal(1, *(int*)(job + 92));
        Directory.Delete(source, true);
        Directory.Delete(target, true);
    }

    [Fact]
    public void SearchResultCaches() {
        var engineResults = new Results();
        engineResults.Docs.Add(new Doc { Filename = "a.txt", Title = "A", Fields = new[] { "Department", "Finance", "Owner", "Lee" } });
        byte* r = Results(Open(engineResults));
        DSearchResults* results = (DSearchResults*)r;
        SearchResultsReset(results);
        DString* dest = (DString*)A(20);
        // An unknown built-in name, a missing field, a name listed only at 207 and a field value
        // all give -1.
        Assert.Equal(-1, SearchResultsGetField(results, S("_Nope"), dest));
        Assert.Equal(-1, SearchResultsGetField(results, S("Missing"), dest));
        Assert.Equal(0, SearchResultsGetField(results, S("_Title"), dest));
        Put(r, 207, "Other\0x\0");
        Assert.Equal(-1, SearchResultsGetField(results, S("Other"), dest));
        Assert.Equal(-1, SearchResultsGetField(results, S("Finance"), dest));
        SearchResultsReset(results);
        // Reset clears both bytes, at 516 and 517.
        Assert.Equal(0, r[516] | r[517]);
        // With 488 back at -1, no highlight file is made and the name is empty.
        SearchResultsMakePdfHighlightFile(results, dest);
        Assert.Equal("", T(dest));
        byte* selections = A(16);
        int one = 1;
        // The array starts non-empty, so the test can check that results with no selections empty
        // it.
        ArrayAppend((IntArrayBase*)selections, &one);
        SearchResultsGetSelections(results, (DIntArray*)selections);
        Assert.Equal(0, *(int*)selections);
        // Without an engine handle, Reset still sets 488 to -1 and 464 to 0.
        byte* noHandle = Results(0);
        SearchResultsReset((DSearchResults*)noHandle);
        Assert.Equal(-1, *(int*)(noHandle + 488));
        Assert.Equal(0, *(int*)(noHandle + 464));
        byte* convert = A(3200);
        int* hits = stackalloc[] { 4, 8 };
        FileConvertSetHits((DFileConvertJob*)convert, hits, 2);
        // A count of 0 clears the hit count at 3116.
        FileConvertSetHits((DFileConvertJob*)convert, hits, 0);
        Assert.Equal(0, *(int*)(convert + 3116));
    }

    [Fact]
    public void PathWithoutMatchingRoot() {
        byte* q = A(128);
        StringAssign((DString*)q, S("D:\\other\\a.htm"));
        StringAssign((DString*)(q + 40), S("C:\\Sites\\web"));
        // A path outside the local root leaves the int at 100 at 0 and copies the input unchanged.
        ConvertPathToVirtual((DConvertPathRequest*)q, 1, false);
        Assert.Equal(0, *(int*)(q + 100));
        Assert.Equal("D:\\other\\a.htm", T((DString*)(q + 20)));
        ConvertPathToUnc((DConvertPathRequest*)q);
        Assert.Equal(0, *(int*)(q + 100));
        // "web2" only shares a prefix with "web", so the path is not treated as under the root.
        StringAssign((DString*)q, S("C:\\Sites\\web2\\a.htm"));
        ConvertPathToVirtual((DConvertPathRequest*)q, 1, false);
        Assert.Equal(0, *(int*)(q + 100));
        Assert.Equal("C:\\Sites\\web2\\a.htm", T((DString*)(q + 20)));
    }
}
