/*
 * Low-level helpers work on engine records through raw pointers and fixed byte offsets: comparing,
 * clamping, copying and checking equality for two option layouts, plus managing retrieved-file
 * tables, error info, search-result display names and versioned job copies. Addresses are kept in
 * 32-bit int fields and cast back to pointers, so every helper here assumes 32-bit pointers. The
 * option helpers form a pipeline: CopyOptionsToOptions2 maps dtsOptions fields to their
 * dtsOptions2 offsets, and ValidateOptions2 clamps the same fields at the new offsets that
 * ValidateOptions uses at the old ones. AllocRetrievedFileTable owns both table buffers; Init,
 * Copy and Free all go through it.
 */
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;

internal partial class Module1 {
    /// <summary>
    /// Orders two dates field by field: the 16-bit value at offset 0 first, then the signed bytes
    /// at offsets 2 to 6 in turn, and the first field that differs decides. For example, equal
    /// leading values and byte 2 of 5 against 3 give true. Fully equal dates give false, so this is
    /// a strict greater-than.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsFileDateGreater(dtsFileDate* a, dtsFileDate* other) {
        sbyte value;
        sbyte otherValue;
        ushort year = (*(ushort*)a);
        ushort otherYear = (*(ushort*)other);
        if (year != otherYear) {
            return year > otherYear;
        }
        value = (*((sbyte*)a + 2));
        otherValue = (*((sbyte*)other + 2));
        if (value != otherValue) {
            return value > otherValue;
        }
        value = (*((sbyte*)a + 3));
        otherValue = (*((sbyte*)other + 3));
        if (value != otherValue) {
            return value > otherValue;
        }
        value = (*((sbyte*)a + 4));
        otherValue = (*((sbyte*)other + 4));
        if (value != otherValue) {
            return value > otherValue;
        }
        value = (*((sbyte*)a + 5));
        otherValue = (*((sbyte*)other + 5));
        if (value != otherValue) {
            return value > otherValue;
        }
        value = (*((sbyte*)a + 6));
        otherValue = (*((sbyte*)other + 6));
        if (value != otherValue) {
            return value > otherValue;
        }
        return false;
    }
    /// <summary>
    /// Copies through the versioned copier with 2752 as the assumed size for a zero size field, and
    /// returns a so assignments can be chained.
    /// </summary>
    internal static unsafe dtsIndexJob* AssignIndexJob(dtsIndexJob* a, dtsIndexJob* other) {
        CopyIndexJobStruct(a, other, 2752);
        return a;
    }
    /// <summary>
    /// Same as AssignIndexJob, with 3254 as the assumed size for a search job whose size field is
    /// zero.
    /// </summary>
    internal static unsafe dtsSearchJob* AssignSearchJob(dtsSearchJob* a, dtsSearchJob* other) {
        CopySearchJobStruct(a, other, 3254);
        return a;
    }
    /// <summary>
    /// Compares NUL-terminated strings by signed bytes, like strcmp, with a null pointer sorting
    /// before any non-null one and two nulls counting as equal. For example, "ab" against "abc"
    /// reaches the terminator on the left at index 2, and 0 is less than 'c', so the result is -1.
    /// </summary>
    internal static unsafe int CompareStrings(sbyte* a, sbyte* b) {
        if (a != null) {
            if (b == null) {
                return 1;
            }
            while (true) {
                sbyte left = (*a);
                sbyte right = (*b);
                if (left < right) {
                    return -1;
                }
                if (left > right) {
                    return 1;
                }
                // Both bytes are equal here, so a zero on the left means both strings ended
                // together.
                if (left == 0) {
                    return 0;
                }
                a++;
                b++;
            }
        }
        if (b == null) {
            return 0;
        }
        return -1;
    }
    /// <summary>
    /// Raises the value to lowBound, then lowers it to highBound; if lowBound exceeds highBound,
    /// the result ends at highBound.
    /// </summary>
    internal static unsafe void ClampOptionsValue(int* val, int lowBound, int highBound) {
        if ((*val) < lowBound) {
            *val = lowBound;
        }
        if ((*val) > highBound) {
            *val = highBound;
        }
    }
    /// <summary>
    /// Clamps seven int fields of a dtsOptions in place into fixed ranges, with a below-range value
    /// raised to the minimum and an above-range value cut to the maximum. ValidateOptions2 applies
    /// the same ranges at the dtsOptions2 offsets these fields map to.
    /// </summary>
    internal static unsafe void ValidateOptions(dtsOptions* a) {
        byte* p = (byte*)a;
        int value;
        value = *(int*)(p + 1808);
        if (value < 16) {
            *(int*)(p + 1808) = 16;
        }
        else if (value > 524288) {
            *(int*)(p + 1808) = 524288;
        }
        value = *(int*)(p + 1812);
        if (value < 4) {
            *(int*)(p + 1812) = 4;
        }
        else if (value > 8192) {
            *(int*)(p + 1812) = 8192;
        }
        value = *(int*)(p + 5932);
        if (value < 1) {
            *(int*)(p + 5932) = 1;
        }
        else if (value > 32) {
            *(int*)(p + 5932) = 32;
        }
        value = *(int*)(p + 1816);
        if (value < 4) {
            *(int*)(p + 1816) = 4;
        }
        else if (value > 2048) {
            *(int*)(p + 1816) = 2048;
        }
        value = *(int*)(p + 2332);
        if (value < 4) {
            *(int*)(p + 2332) = 4;
        }
        else if (value > 128) {
            *(int*)(p + 2332) = 128;
        }
        value = *(int*)(p + 6728);
        if (value < 1024) {
            *(int*)(p + 6728) = 1024;
        }
        else if (value > 20971520) {
            *(int*)(p + 6728) = 20971520;
        }
        // Zero is left as it is for this field, so it is exempt from the range; any other value is
        // kept within 3 to 1024, so 2 becomes 3 and 5000 becomes 1024.
        value = *(int*)(p + 6740);
        if (value != 0) {
            if (value < 3) {
                *(int*)(p + 6740) = 3;
            }
            else if (value > 1024) {
                *(int*)(p + 6740) = 1024;
            }
        }
    }
    /// <summary>
    /// Forwards to the three-argument overload with 6988, the size this file uses for a dtsOptions.
    /// </summary>
    internal static unsafe void CopyOptions(dtsOptions* a, dtsOptions* other) {
        CopyOptions(a, other, 6988);
    }
    /// <summary>
    /// The size fields at offset 0 must match first. A raw byte compare over that many bytes gives
    /// a fast true, and if it fails, the fields are compared one by one. This way bytes left over
    /// after a string's terminator, or padding, do not make two equal settings look different.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool OptionsEqual(dtsOptions* a, dtsOptions* other) {
        byte* left = (byte*)a;
        byte* right = (byte*)other;
        int structSize = *(int*)left;
        if (*(int*)right != structSize) {
            return false;
        }
        uint remaining = (uint)structSize;
        uint index = 0;
        while (index < remaining && left[index] == right[index]) {
            index++;
        }
        if (index == remaining) {
            return true;
        }
        if (*(int*)(left + 4) != *(int*)(right + 4)) {
            return false;
        }
        // Strings held inline are compared only up to their terminator, through CompareStrings.
        if (CompareStrings((sbyte*)(left + 8), (sbyte*)(right + 8)) != 0) {
            return false;
        }
        if (*(int*)(left + 264) != *(int*)(right + 264)) {
            return false;
        }
        if (CompareStrings((sbyte*)(left + 268), (sbyte*)(right + 268)) != 0) {
            return false;
        }
        if (*(int*)(left + 780) != *(int*)(right + 780)) {
            return false;
        }
        if (CompareStrings((sbyte*)(left + 784), (sbyte*)(right + 784)) != 0) {
            return false;
        }
        if (CompareStrings((sbyte*)(left + 1296), (sbyte*)(right + 1296)) != 0) {
            return false;
        }
        if (*(int*)(left + 1808) != *(int*)(right + 1808)) {
            return false;
        }
        if (*(int*)(left + 1812) != *(int*)(right + 1812)) {
            return false;
        }
        if (*(int*)(left + 1816) != *(int*)(right + 1816)) {
            return false;
        }
        if (CompareStrings((sbyte*)(left + 1820), (sbyte*)(right + 1820)) != 0) {
            return false;
        }
        if (*(int*)(left + 2332) != *(int*)(right + 2332)) {
            return false;
        }
        if (CompareStrings((sbyte*)(left + 2336), (sbyte*)(right + 2336)) != 0) {
            return false;
        }
        if (CompareStrings((sbyte*)(left + 2848), (sbyte*)(right + 2848)) != 0) {
            return false;
        }
        if (CompareStrings((sbyte*)(left + 3360), (sbyte*)(right + 3360)) != 0) {
            return false;
        }
        if (CompareStrings((sbyte*)(left + 3880), (sbyte*)(right + 3880)) != 0) {
            return false;
        }
        if (CompareStrings((sbyte*)(left + 4392), (sbyte*)(right + 4392)) != 0) {
            return false;
        }
        if (CompareStrings((sbyte*)(left + 6752), (sbyte*)(right + 6752)) != 0) {
            return false;
        }
        if (CompareStrings((sbyte*)(left + 4904), (sbyte*)(right + 4904)) != 0) {
            return false;
        }
        if (CompareStrings((sbyte*)(left + 5416), (sbyte*)(right + 5416)) != 0) {
            return false;
        }
        if (*(int*)(left + 5928) != *(int*)(right + 5928)) {
            return false;
        }
        if (*(int*)(left + 5932) != *(int*)(right + 5932)) {
            return false;
        }
        if (CompareStrings((sbyte*)(left + 5948), (sbyte*)(right + 5948)) != 0) {
            return false;
        }
        if ((*((sbyte*)left + 6460)) != (*((sbyte*)right + 6460))) {
            return false;
        }
        if ((*((sbyte*)left + 6461)) != (*((sbyte*)right + 6461))) {
            return false;
        }
        if ((*((sbyte*)left + 6462)) != (*((sbyte*)right + 6462))) {
            return false;
        }
        if ((*((sbyte*)left + 6463)) != (*((sbyte*)right + 6463))) {
            return false;
        }
        if ((*((sbyte*)left + 6464)) != (*((sbyte*)right + 6464))) {
            return false;
        }
        if ((*((sbyte*)left + 6465)) != (*((sbyte*)right + 6465))) {
            return false;
        }
        if ((*((sbyte*)left + 6466)) != (*((sbyte*)right + 6466))) {
            return false;
        }
        if (*(int*)(left + 6468) != *(int*)(right + 6468)) {
            return false;
        }
        // This 256-byte block is compared byte for byte in full, not as a string, so every byte in
        // it counts.
        for (int i = 0; i < 256; i++) {
            if (left[6472 + i] != right[6472 + i]) {
                return false;
            }
        }
        if (*(int*)(left + 6728) != *(int*)(right + 6728)) {
            return false;
        }
        if (*(int*)(left + 6732) != *(int*)(right + 6732)) {
            return false;
        }
        if (*(int*)(left + 6740) != *(int*)(right + 6740)) {
            return false;
        }
        return *(int*)(left + 6748) == *(int*)(right + 6748);
    }
    /// <summary>
    /// Copies each numeric field, the byte flags and both 256-byte blocks from the dtsOptions
    /// layout to its dtsOptions2 offset. The size field at offset 0 and the dtsOptions2
    /// pointer-string fields are not written, so a keeps its own values there. The field pairs here
    /// are the ones the two Validate and Equal methods treat as matching, such as 1808 to 284 and
    /// 6728 to 628.
    /// </summary>
    internal static unsafe void CopyOptionsToOptions2(dtsOptions2* a, dtsOptions* source) {
        byte* dest = (byte*)a;
        byte* src = (byte*)source;
        *(int*)(dest + 4) = *(int*)(src + 4);
        memmove(dest + 8, src + 8, 256u);
        *(int*)(dest + 264) = *(int*)(src + 264);
        *(int*)(dest + 272) = *(int*)(src + 780);
        *(int*)(dest + 284) = *(int*)(src + 1808);
        *(int*)(dest + 288) = *(int*)(src + 1812);
        *(int*)(dest + 292) = *(int*)(src + 1816);
        *(int*)(dest + 300) = *(int*)(src + 2332);
        *(int*)(dest + 316) = *(int*)(src + 3872);
        *(int*)(dest + 340) = *(int*)(src + 5928);
        *(int*)(dest + 344) = *(int*)(src + 5932);
        *(int*)(dest + 348) = *(int*)(src + 5936);
        *(int*)(dest + 352) = *(int*)(src + 5944);
        (*((sbyte*)dest + 360)) = (*((sbyte*)src + 6460));
        (*((sbyte*)dest + 361)) = (*((sbyte*)src + 6461));
        (*((sbyte*)dest + 362)) = (*((sbyte*)src + 6462));
        (*((sbyte*)dest + 363)) = (*((sbyte*)src + 6463));
        (*((sbyte*)dest + 364)) = (*((sbyte*)src + 6464));
        (*((sbyte*)dest + 365)) = (*((sbyte*)src + 6465));
        (*((sbyte*)dest + 366)) = (*((sbyte*)src + 6466));
        (*((sbyte*)dest + 367)) = (*((sbyte*)src + 6467));
        *(int*)(dest + 368) = *(int*)(src + 6468);
        // The block at 6472 lands at 372, where Options2Equal compares it as 256 raw bytes.
        memmove(dest + 372, src + 6472, 256u);
        *(int*)(dest + 628) = *(int*)(src + 6728);
        *(int*)(dest + 632) = *(int*)(src + 6732);
        *(int*)(dest + 640) = *(int*)(src + 6740);
        *(int*)(dest + 644) = *(int*)(src + 6744);
        *(int*)(dest + 648) = *(int*)(src + 6748);
        *(int*)(dest + 636) = *(int*)(src + 6736);
    }
    /// <summary>
    /// Works the same way as ClampOptionsValue: the low bound is applied first, so when the bounds
    /// are crossed the high bound wins.
    /// </summary>
    internal static unsafe void ClampOptions2Value(int* val, int lowBound, int highBound) {
        if ((*val) < lowBound) {
            *val = lowBound;
        }
        if ((*val) > highBound) {
            *val = highBound;
        }
    }
    /// <summary>
    /// Uses the same ranges as ValidateOptions on the dtsOptions2 offsets that
    /// CopyOptionsToOptions2 fills: 284, 288, 344, 292, 300, 628 and 640.
    /// </summary>
    internal static unsafe void ValidateOptions2(dtsOptions2* a) {
        byte* p = (byte*)a;
        int value;
        value = *(int*)(p + 284);
        if (value < 16) {
            *(int*)(p + 284) = 16;
        }
        else if (value > 524288) {
            *(int*)(p + 284) = 524288;
        }
        value = *(int*)(p + 288);
        if (value < 4) {
            *(int*)(p + 288) = 4;
        }
        else if (value > 8192) {
            *(int*)(p + 288) = 8192;
        }
        value = *(int*)(p + 344);
        if (value < 1) {
            *(int*)(p + 344) = 1;
        }
        else if (value > 32) {
            *(int*)(p + 344) = 32;
        }
        value = *(int*)(p + 292);
        if (value < 4) {
            *(int*)(p + 292) = 4;
        }
        else if (value > 2048) {
            *(int*)(p + 292) = 2048;
        }
        value = *(int*)(p + 300);
        if (value < 4) {
            *(int*)(p + 300) = 4;
        }
        else if (value > 128) {
            *(int*)(p + 300) = 128;
        }
        value = *(int*)(p + 628);
        if (value < 1024) {
            *(int*)(p + 628) = 1024;
        }
        else if (value > 20971520) {
            *(int*)(p + 628) = 20971520;
        }
        // As in ValidateOptions, a zero here stays zero, and any other value is kept within 3 to
        // 1024.
        value = *(int*)(p + 640);
        if (value != 0) {
            if (value < 3) {
                *(int*)(p + 640) = 3;
            }
            else if (value > 1024) {
                *(int*)(p + 640) = 1024;
            }
        }
    }
    /// <summary>
    /// Forwards to the three-argument overload with 908, the size this file uses for a dtsOptions2.
    /// </summary>
    internal static unsafe void CopyOptions2(dtsOptions2* a, dtsOptions2* other) {
        CopyOptions2(a, other, 908);
    }
    /// <summary>
    /// Has the same fast byte-compare path as OptionsEqual. Here, though, most string fields hold
    /// addresses, so the fallback loads each 32-bit pointer and compares the text it points to. Two
    /// null pointers count as equal, and a null against a non-null pointer does not.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool Options2Equal(dtsOptions2* a, dtsOptions2* other) {
        byte* left = (byte*)a;
        byte* right = (byte*)other;
        int structSize = *(int*)left;
        if (*(int*)right != structSize) {
            return false;
        }
        uint remaining = (uint)structSize;
        uint index = 0;
        while (index < remaining && left[index] == right[index]) {
            index++;
        }
        if (index == remaining) {
            return true;
        }
        if (*(int*)(left + 4) != *(int*)(right + 4)) {
            return false;
        }
        if (CompareStrings((sbyte*)(left + 8), (sbyte*)(right + 8)) != 0) {
            return false;
        }
        if (*(int*)(left + 264) != *(int*)(right + 264)) {
            return false;
        }
        if (CompareStrings((sbyte*)*(int*)(left + 268), (sbyte*)*(int*)(right + 268)) != 0) {
            return false;
        }
        if (*(int*)(left + 272) != *(int*)(right + 272)) {
            return false;
        }
        if (CompareStrings((sbyte*)*(int*)(left + 276), (sbyte*)*(int*)(right + 276)) != 0) {
            return false;
        }
        if (CompareStrings((sbyte*)*(int*)(left + 280), (sbyte*)*(int*)(right + 280)) != 0) {
            return false;
        }
        if (*(int*)(left + 284) != *(int*)(right + 284)) {
            return false;
        }
        if (*(int*)(left + 288) != *(int*)(right + 288)) {
            return false;
        }
        if (*(int*)(left + 292) != *(int*)(right + 292)) {
            return false;
        }
        if (CompareStrings((sbyte*)*(int*)(left + 296), (sbyte*)*(int*)(right + 296)) != 0) {
            return false;
        }
        if (*(int*)(left + 300) != *(int*)(right + 300)) {
            return false;
        }
        if (CompareStrings((sbyte*)*(int*)(left + 304), (sbyte*)*(int*)(right + 304)) != 0) {
            return false;
        }
        if (CompareStrings((sbyte*)*(int*)(left + 308), (sbyte*)*(int*)(right + 308)) != 0) {
            return false;
        }
        if (CompareStrings((sbyte*)*(int*)(left + 312), (sbyte*)*(int*)(right + 312)) != 0) {
            return false;
        }
        if (CompareStrings((sbyte*)*(int*)(left + 320), (sbyte*)*(int*)(right + 320)) != 0) {
            return false;
        }
        if (CompareStrings((sbyte*)*(int*)(left + 324), (sbyte*)*(int*)(right + 324)) != 0) {
            return false;
        }
        if (CompareStrings((sbyte*)*(int*)(left + 328), (sbyte*)*(int*)(right + 328)) != 0) {
            return false;
        }
        if (CompareStrings((sbyte*)*(int*)(left + 332), (sbyte*)*(int*)(right + 332)) != 0) {
            return false;
        }
        if (CompareStrings((sbyte*)*(int*)(left + 336), (sbyte*)*(int*)(right + 336)) != 0) {
            return false;
        }
        if (*(int*)(left + 340) != *(int*)(right + 340)) {
            return false;
        }
        if (*(int*)(left + 344) != *(int*)(right + 344)) {
            return false;
        }
        if (CompareStrings((sbyte*)*(int*)(left + 356), (sbyte*)*(int*)(right + 356)) != 0) {
            return false;
        }
        if ((*((sbyte*)left + 360)) != (*((sbyte*)right + 360))) {
            return false;
        }
        if ((*((sbyte*)left + 361)) != (*((sbyte*)right + 361))) {
            return false;
        }
        if ((*((sbyte*)left + 362)) != (*((sbyte*)right + 362))) {
            return false;
        }
        if ((*((sbyte*)left + 363)) != (*((sbyte*)right + 363))) {
            return false;
        }
        if ((*((sbyte*)left + 364)) != (*((sbyte*)right + 364))) {
            return false;
        }
        if ((*((sbyte*)left + 365)) != (*((sbyte*)right + 365))) {
            return false;
        }
        if ((*((sbyte*)left + 366)) != (*((sbyte*)right + 366))) {
            return false;
        }
        if (*(int*)(left + 368) != *(int*)(right + 368)) {
            return false;
        }
        for (int i = 0; i < 256; i++) {
            if (left[372 + i] != right[372 + i]) {
                return false;
            }
        }
        if (*(int*)(left + 628) != *(int*)(right + 628)) {
            return false;
        }
        if (*(int*)(left + 632) != *(int*)(right + 632)) {
            return false;
        }
        if (*(int*)(left + 640) != *(int*)(right + 640)) {
            return false;
        }
        return *(int*)(left + 648) == *(int*)(right + 648);
    }
    /// <summary>
    /// Zeroes both buffer pointers, the size field and the field at offset 12 before allocating.
    /// AllocRetrievedFileTable frees any non-zero pointer, so leftover bytes in fresh memory would
    /// otherwise be passed to free.
    /// </summary>
    internal static unsafe dtsRetrievedFileTable* InitRetrievedFileTable(dtsRetrievedFileTable* a, int aMaxCount) {
        *(int*)a = 0;
        *(int*)((byte*)a + 4) = 0;
        *(int*)((byte*)a + 8) = 0;
        *(int*)((byte*)a + 12) = 0;
        AllocRetrievedFileTable(a, aMaxCount);
        return a;
    }
    /// <summary>
    /// Carries over the field at offset 12 and reallocates a to other's capacity, which releases
    /// a's old buffers. It then copies capacity times 795 bytes of entries and capacity times 4
    /// bytes of name slots. The name slots are copied as raw 32-bit values.
    /// </summary>
    internal static unsafe void CopyRetrievedFileTable(dtsRetrievedFileTable* a, dtsRetrievedFileTable* other) {
        *(int*)((byte*)a + 12) = *(int*)((byte*)other + 12);
        AllocRetrievedFileTable(a, *(int*)((byte*)other + 8));
        memmove((void*)*(int*)a, (void*)*(int*)other, (uint)(*(int*)((byte*)other + 8) * 795));
        memmove((void*)*(int*)((byte*)a + 4), (void*)*(int*)((byte*)other + 4), (uint)(*(int*)((byte*)other + 8) << 2));
    }
    /// <summary>
    /// Frees any existing entry and name buffers, then allocates new ones for aMaxSize slots, or
    /// none when aMaxSize is zero. The capacity at offset 8 is stored even when allocation returns
    /// null. Calling it with 0 is how FreeRetrievedFileTable releases everything.
    /// </summary>
    internal static unsafe void AllocRetrievedFileTable(dtsRetrievedFileTable* a, int aMaxSize) {
        uint files = (uint)(*(int*)a);
        if (files != 0) {
            free((void*)files);
            *(int*)a = 0;
        }
        uint fileNames = (uint)(*(int*)((byte*)a + 4));
        if (fileNames != 0) {
            free((void*)fileNames);
            *(int*)((byte*)a + 4) = 0;
        }
        if (aMaxSize != 0)
        {
            int byteCount;
            // 5402474 times 795 is 4294966830, the largest such product that fits in 32 unsigned
            // bits. The int product may wrap negative, but the cast back to uint gives the exact
            // byte count; beyond this bound, -1 becomes uint.MaxValue.
            if ((uint)aMaxSize <= 5402474) {
                byteCount = aMaxSize * 795;
            }
            else
            {
                byteCount = -1;
            }
            byte* allocated = (byte*)malloc((uint)byteCount);
            byte* table;
            bool constructed = false;
            try
            {
                if (allocated != null) {
                    byte* entry = allocated;
                    // Each 795-byte entry gets the same seven leading bytes zeroed that
                    // InitRetrievedFile clears; the rest of the entry is left uninitialised.
                    for (int remaining = aMaxSize - 1; remaining >= 0; remaining--)
                    {
                        *(short*)entry = 0;
                        entry[2] = 0;
                        entry[3] = 0;
                        entry[4] = 0;
                        entry[5] = 0;
                        entry[6] = 0;
                        entry = entry + 795;
                    }
                    table = allocated;
                }
                else
                {
                    table = null;
                }
                // Set only after the loop finishes, so an exception while setting up the entries
                // makes the finally block free the block.
                constructed = true;
            }
            finally
            {
                if (!constructed)
                {
                    free(allocated);
                }
            }
            *(int*)a = (int)table;
            uint namesSize;
            // 1073741823 is the largest count whose times-4 size fits in 32 bits; larger counts
            // request uint.MaxValue bytes.
            if ((uint)aMaxSize <= 1073741823) {
                namesSize = (uint)(aMaxSize << 2);
            }
            else {
                namesSize = uint.MaxValue;
            }
            *(int*)((byte*)a + 4) = (int)malloc(namesSize);
        }
        *(int*)((byte*)a + 8) = aMaxSize;
    }
    /// <summary>
    /// Clears the 16-bit field at offset 0 and the bytes at offsets 2 to 6, the same seven bytes
    /// AllocRetrievedFileTable zeroes in each table entry, and returns a.
    /// </summary>
    internal static unsafe dtsRetrievedFile* InitRetrievedFile(dtsRetrievedFile* a) {
        byte* p = (byte*)a;
        *(short*)p = 0;
        p[2] = 0;
        p[3] = 0;
        p[4] = 0;
        p[5] = 0;
        p[6] = 0;
        return a;
    }
    internal static unsafe void FreeRetrievedFileTable(dtsRetrievedFileTable* a) {
        AllocRetrievedFileTable(a, 0);
    }
    /// <summary>
    /// Zeroes only the field at offset 12; both buffers and the capacity stay, so the table can be
    /// refilled without reallocating.
    /// </summary>
    internal static unsafe void ClearRetrievedFileTable(dtsRetrievedFileTable* a) {
        *(int*)((byte*)a + 12) = 0;
    }
    /// <summary>
    /// After the sized copy, the fields at offsets 8, 12, 16, 247 and 56 to 68 are set to zero, so
    /// the copy does not keep the source's values in them. Offset 247 is not 4-byte aligned, and it
    /// is written as a 32-bit int at that exact position.
    /// </summary>
    internal static unsafe void CopyIndexProgressInfo(dtsIndexProgressInfo* a, dtsIndexProgressInfo* other) {
        CopyIndexProgressInfo(a, other, 279);
        *(int*)((byte*)a + 8) = 0;
        *(int*)((byte*)a + 12) = 0;
        *(int*)((byte*)a + 16) = 0;
        *(int*)((byte*)a + 247) = 0;
        *(int*)((byte*)a + 56) = 0;
        *(int*)((byte*)a + 60) = 0;
        *(int*)((byte*)a + 64) = 0;
        *(int*)((byte*)a + 68) = 0;
    }
    /// <summary>
    /// Frees the buffer addressed at offset 40, then zeroes that pointer and the field at 44. A
    /// second call then passes null to free, which the C library treats as a no-op.
    /// </summary>
    internal static unsafe void FreeMapHitsJobHits(dtsMapHitsJob* a) {
        free((void*)*(int*)((byte*)a + 40));
        *(int*)((byte*)a + 40) = 0;
        *(int*)((byte*)a + 44) = 0;
    }
    /// <summary>
    /// Zeroes the fields that GetErrorCount (offset 36) and HaveErrors (offset 44) read, so
    /// afterwards both report 0.
    /// </summary>
    internal static unsafe void ClearErrorInfo(dtsErrorInfo* a) {
        *(int*)((byte*)a + 36) = 0;
        *(int*)((byte*)a + 40) = 0;
        *(int*)((byte*)a + 44) = 0;
    }
    /// <summary>
    /// Releases the five pointer fields at offsets 8 to 24.
    /// </summary>
    internal static unsafe void FreeErrorInfoStrings(dtsErrorInfo* a) {
        free((void*)*(int*)((byte*)a + 8));
        free((void*)*(int*)((byte*)a + 12));
        free((void*)*(int*)((byte*)a + 16));
        free((void*)*(int*)((byte*)a + 20));
        free((void*)*(int*)((byte*)a + 24));
    }
    /// <summary>
    /// Returns 1 when the int at offset 44 is non-zero, else 0; it does not read the count at
    /// offset 36.
    /// </summary>
    internal static unsafe int HaveErrors(dtsErrorInfo* a) {
        int result;
        if (*(int*)((byte*)a + 44) == 0) {
            result = 0;
        }
        else {
            result = 1;
        }
        return result;
    }
    internal static unsafe int GetErrorCount(dtsErrorInfo* a) {
        return *(int*)((byte*)a + 36);
    }
    /// <summary>
    /// Forwards to the three-argument overload with 190 as the size of a dtsSearchResultsItem.
    /// </summary>
    internal static unsafe void CopySearchResultsItem(dtsSearchResultsItem* a, dtsSearchResultsItem* other) {
        CopySearchResultsItem(a, other, 190);
    }
    /// <summary>
    /// Returns 1 for null, an empty string, or text made only of isspace characters. For example, "
    /// \t" gives 1 and " a" gives 0.
    /// </summary>
    internal static unsafe int IsBlank(sbyte* p) {
        if (p == null || (*p) == 0) {
            return 1;
        }
        sbyte c = (*p);
        // Quick exit: a first byte above 32 (the space character) or a negative byte cannot be
        // whitespace, so isspace is skipped for it.
        if (c > 32 || c < 0) {
            return 0;
        }
        while (c != 0) {
            // Negative bytes are rejected before isspace is called, so it only ever sees values
            // from 1 to 127.
            if (c < 0 || isspace(c) == 0) {
                return 0;
            }
            p = p + 1;
            c = (*p);
        }
        return 1;
    }
    /// <summary>
    /// Returns a pointer into fn just past its last backslash or forward slash, fn itself when
    /// there is no separator or fn is one character long, and null for null or empty input. For
    /// example, "dir/a.txt" gives "a.txt", and "dir/" gives a pointer to the terminator, which is
    /// an empty string.
    /// </summary>
    internal static unsafe sbyte* GetFileNamePart(sbyte* fn) {
        if (fn == null || (*fn) == 0) {
            return null;
        }
        sbyte* end = fn;
        do {
            end++;
        } while ((*end) != 0);
        // The length minus one, so the backward scan starts at the last character, not at the
        // terminator.
        uint lastIndex = (uint)(end - fn - 1);
        if (lastIndex == 0) {
            return fn;
        }
        for (int index = (int)lastIndex; index >= 0; index--)
        {
            sbyte c = fn[index];
            if (c == 92 || c == 47) {
                return fn + index + 1;
            }
        }
        return fn;
    }
    /// <summary>
    /// Reads the filename pointer at offset 8 and the title at offset 12, and returns the filename
    /// itself when it is null or empty. Otherwise it starts from the file-name part and may replace
    /// it with the title, depending on the type id and the two flags.
    /// </summary>
    internal static unsafe sbyte* GetDisplayName(dtsSearchResultsItem* a, int fPdfUseTitleAsName, int fHtmlUseTitleAsName) {
        sbyte* filename = (sbyte*)*(int*)((byte*)a + 8);
        sbyte* title = (sbyte*)*(int*)((byte*)a + 12);
        sbyte* name = GetFileNamePart(filename);
        if (name == null) {
            return filename;
        }
        // A name holding both '>' and '|' is cut to the text after its last '|'.
        if (strchr(name, 62) != null && strchr(name, 124) != null) {
            name = strrchr(name, 124) + 1;
        }
        bool hasTitle;
        // A title counts only if it is not blank and differs from the full filename when compared
        // case-insensitively.
        if (IsBlank(title) == 0 && _stricmp(title, filename) != 0) {
            hasTitle = true;
        }
        else {
            hasTitle = false;
        }
        // The type id is read from offset 67, which is not 4-byte aligned. Types 227 and 226 use
        // the title only when their own flag is non-zero; any other type uses the title whenever
        // one counts.
        int typeId = *(int*)((byte*)a + 67);
        if (typeId == 227) {
            if (fPdfUseTitleAsName != 0 && hasTitle) {
                name = title;
            }
        }
        else if (typeId == 226) {
            if (fHtmlUseTitleAsName != 0 && hasTitle) {
                name = title;
            }
        }
        else if (hasTitle) {
            name = title;
        }
        return name;
    }
    /// <summary>
    /// Defaults to the string at offset 16. For type 227 or 226, when the matching flag is zero and
    /// the title is not blank, the title is returned here instead. That is the case where
    /// GetDisplayName kept the file name and did not use the title.
    /// </summary>
    internal static unsafe sbyte* GetDisplayTitle(dtsSearchResultsItem* a, int fPdfUseTitleAsName, int fHtmlUseTitleAsName) {
        sbyte* result = (sbyte*)*(int*)((byte*)a + 16);
        sbyte* title = (sbyte*)*(int*)((byte*)a + 12);
        if (*(int*)((byte*)a + 67) == 227 && fPdfUseTitleAsName == 0 && IsBlank(title) == 0) {
            result = title;
        }
        if (*(int*)((byte*)a + 67) == 226 && fHtmlUseTitleAsName == 0 && IsBlank(title) == 0) {
            result = title;
        }
        return result;
    }
    /// <summary>
    /// Type 212 is reported as 232 when the filename at offset 8 contains '|'; every other id goes
    /// unchanged to GetTypeIdName.
    /// </summary>
    internal static unsafe sbyte* GetTypeName(dtsSearchResultsItem* a) {
        int typeId = *(int*)((byte*)a + 67);
        if (typeId == 212) {
            int mappedType;
            if (strchr((sbyte*)*(int*)((byte*)a + 8), 124) == null) {
                mappedType = typeId;
            }
            else {
                mappedType = 232;
            }
            typeId = mappedType;
        }
        return GetTypeIdName(typeId);
    }
    /// <summary>
    /// Equality looks only at the first four bytes of each entry, not the whole 32-byte record.
    /// </summary>
    internal static unsafe int FileMapEntryEqual(dtsFileMapEntry* a, dtsFileMapEntry* other) {
        return ((*((int*)a)) == (*((int*)other))) ? 1 : 0;
    }
    /// <summary>
    /// Copies all 32 bytes and returns a; this does the same as CopyFileMapEntry.
    /// </summary>
    [System.Runtime.CompilerServices.SpecialName]
    internal static unsafe dtsFileMapEntry* AssignFileMapEntry(dtsFileMapEntry* a, dtsFileMapEntry* other) {
        memmove(a, other, 32u);
        return a;
    }
    internal static unsafe dtsFileMapEntry* CopyFileMapEntry(dtsFileMapEntry* a, dtsFileMapEntry* other) {
        memmove(a, other, 32u);
        return a;
    }
    /// <summary>
    /// Forwards to the sized overload with 52 for dtsExtractionOptions.
    /// </summary>
    internal static unsafe void CopyExtractionOptions(dtsExtractionOptions* a, dtsExtractionOptions* other) {
        CopyExtractionOptions(a, other, 52);
    }
    /// <summary>
    /// Forwards to the sized overload with 136 for dtsOutputInfo.
    /// </summary>
    internal static unsafe void CopyOutputInfo(dtsOutputInfo* a, dtsOutputInfo* other) {
        CopyOutputInfo(a, other, 136);
    }
    /// <summary>
    /// Forwards to the sized overload with 152 for dtsSearchReportJob.
    /// </summary>
    internal static unsafe void CopySearchReportJob(dtsSearchReportJob* a, dtsSearchReportJob* other) {
        CopySearchReportJob(a, other, 152);
    }
    /// <summary>
    /// Forwards to the sized overload with 368 for dtsCrashHandlerInfo.
    /// </summary>
    internal static unsafe void CopyCrashHandlerInfo(dtsCrashHandlerInfo* a, dtsCrashHandlerInfo* other) {
        CopyCrashHandlerInfo(a, other, 368);
    }
    /// <summary>
    /// Forwards to the sized overload with 452 for dtsIndexInfo.
    /// </summary>
    internal static unsafe void CopyIndexInfo(dtsIndexInfo* a, dtsIndexInfo* other) {
        CopyIndexInfo(a, other, 452);
    }
    /// <summary>
    /// Forwards to the sized overload with 56 for dtsSearchProgressInfo.
    /// </summary>
    internal static unsafe void CopySearchProgressInfo(dtsSearchProgressInfo* a, dtsSearchProgressInfo* other) {
        CopySearchProgressInfo(a, other, 56);
    }
    /// <summary>
    /// Copies between job records whose first int gives their size, with zero meaning defaultSize.
    /// Only the smaller of the two sizes is copied, so neither record is read or written past its
    /// own end. For example, a dest size of 0 (taken as 2752) with a source size of 3000 copies
    /// 2752 bytes.
    /// </summary>
    internal static unsafe void CopyIndexJobStruct(dtsIndexJob* dest, dtsIndexJob* source, int defaultSize) {
        int destSize;
        int destCount;
        int sourceSize;
        int sourceCount;
        int copyCount;
        destSize = *(int*)dest;
        if (destSize == 0) {
            destCount = defaultSize;
        }
        else {
            destCount = destSize;
        }
        sourceSize = *(int*)source;
        if (sourceSize == 0) {
            sourceCount = defaultSize;
        }
        else {
            sourceCount = sourceSize;
        }
        if (destCount <= sourceCount) {
            copyCount = destCount;
        }
        else {
            copyCount = sourceCount;
        }
        memmove(dest, source, (uint)copyCount);
        *(int*)dest = destSize;
    }
    /// <summary>
    /// Uses the same size-bounded copy as CopyIndexJobStruct for search jobs. For example, a source
    /// size of 0 (taken as 3254) and a dest size of 3000 copy 3000 bytes, and dest's bytes past the
    /// copied length are left untouched.
    /// </summary>
    internal static unsafe void CopySearchJobStruct(dtsSearchJob* dest, dtsSearchJob* source, int defaultSize) {
        int destSize;
        int destCount;
        int sourceSize;
        int sourceCount;
        int copyCount;
        destSize = *(int*)dest;
        if (destSize == 0) {
            destCount = defaultSize;
        }
        else {
            destCount = destSize;
        }
        sourceSize = *(int*)source;
        if (sourceSize == 0) {
            sourceCount = defaultSize;
        }
        else {
            sourceCount = sourceSize;
        }
        if (destCount <= sourceCount) {
            copyCount = destCount;
        }
        else {
            copyCount = sourceCount;
        }
        memmove(dest, source, (uint)copyCount);
        *(int*)dest = destSize;
    }
}
