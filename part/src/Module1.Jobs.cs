internal partial class Module1 {
    /// <summary>
    /// Each of these structs starts with an int size field, and zero there means defaultSize. The
    /// copy length is the smaller of the two sizes. For example, a destination size of 100 and a
    /// source size of 120 copy 100 bytes, so a smaller destination is never overrun and a smaller
    /// source is never over-read.
    /// </summary>
    internal static unsafe void CopyOptions(dtsOptions* dest, dtsOptions* source, int defaultSize) {
        int destSize;
        if (*(int*)dest == 0) {
            destSize = defaultSize;
        } else {
            destSize = *(int*)dest;
        }
        int sourceSize;
        if (*(int*)source == 0) {
            sourceSize = defaultSize;
        } else {
            sourceSize = *(int*)source;
        }
        int copySize;
        if (destSize <= sourceSize) {
            copySize = destSize;
        } else {
            copySize = sourceSize;
        }
        // memmove overwrites the destination's size field with the source's. Writing the saved
        // value back keeps the destination's own declared size, including a zero that means
        // defaultSize.
        int savedSize = *(int*)dest;
        memmove(dest, source, (uint)copySize);
        *(int*)dest = savedSize;
    }

    /// <summary>
    /// Uses the same size-header copy as CopyOptions, applied to dtsOptions2. The int at offset 0
    /// of each struct gives its size, and zero selects defaultSize.
    /// </summary>
    internal static unsafe void CopyOptions2(dtsOptions2* dest, dtsOptions2* source, int defaultSize) {
        int destSize;
        if (*(int*)dest == 0) {
            destSize = defaultSize;
        } else {
            destSize = *(int*)dest;
        }
        int sourceSize;
        if (*(int*)source == 0) {
            sourceSize = defaultSize;
        } else {
            sourceSize = *(int*)source;
        }
        int copySize;
        if (destSize <= sourceSize) {
            copySize = destSize;
        } else {
            copySize = sourceSize;
        }
        int savedSize = *(int*)dest;
        memmove(dest, source, (uint)copySize);
        *(int*)dest = savedSize;
    }

    /// <summary>
    /// Unlike the other copy helpers, this struct keeps its size field at byte offset 220, not at
    /// offset 0. The memmove still starts at the beginning of the struct, so copySize counts from
    /// offset 0. With copySize of 224 or more the size field itself is copied, which is why it is
    /// restored afterwards.
    /// </summary>
    internal static unsafe void CopyIndexProgressInfo(dtsIndexProgressInfo* dest, dtsIndexProgressInfo* source, int defaultSize) {
        int destSize;
        if (*(int*)((byte*)dest + 220) == 0) {
            destSize = defaultSize;
        } else {
            destSize = *(int*)((byte*)dest + 220);
        }
        int sourceSize;
        if (*(int*)((byte*)source + 220) == 0) {
            sourceSize = defaultSize;
        } else {
            sourceSize = *(int*)((byte*)source + 220);
        }
        int copySize;
        if (destSize <= sourceSize) {
            copySize = destSize;
        } else {
            copySize = sourceSize;
        }
        // The destination's size at offset 220 is saved before the copy and written back after it,
        // whether or not the copy reached that offset.
        int savedSize = *(int*)((byte*)dest + 220);
        memmove(dest, source, (uint)copySize);
        *(int*)((byte*)dest + 220) = savedSize;
    }

    /// <summary>
    /// Uses the same size-header copy as CopyOptions. It copies min(destSize, sourceSize) bytes and
    /// restores the destination's size int at offset 0.
    /// </summary>
    internal static unsafe void CopySearchResultsItem(dtsSearchResultsItem* dest, dtsSearchResultsItem* source, int defaultSize) {
        int destSize;
        if (*(int*)dest == 0) {
            destSize = defaultSize;
        } else {
            destSize = *(int*)dest;
        }
        int sourceSize;
        if (*(int*)source == 0) {
            sourceSize = defaultSize;
        } else {
            sourceSize = *(int*)source;
        }
        int copySize;
        if (destSize <= sourceSize) {
            copySize = destSize;
        } else {
            copySize = sourceSize;
        }
        int savedSize = *(int*)dest;
        memmove(dest, source, (uint)copySize);
        *(int*)dest = savedSize;
    }

    /// <summary>
    /// Uses the same size-header copy as CopyOptions, for extraction options.
    /// </summary>
    internal static unsafe void CopyExtractionOptions(dtsExtractionOptions* dest, dtsExtractionOptions* source, int defaultSize) {
        int destSize;
        if (*(int*)dest == 0) {
            destSize = defaultSize;
        } else {
            destSize = *(int*)dest;
        }
        int sourceSize;
        if (*(int*)source == 0) {
            sourceSize = defaultSize;
        } else {
            sourceSize = *(int*)source;
        }
        int copySize;
        if (destSize <= sourceSize) {
            copySize = destSize;
        } else {
            copySize = sourceSize;
        }
        int savedSize = *(int*)dest;
        memmove(dest, source, (uint)copySize);
        *(int*)dest = savedSize;
    }

    /// <summary>
    /// Uses the same size-header copy as CopyOptions, for output info. OutputBaseDestroy later
    /// frees the dtsOutputInfo embedded at offset 400 of an output object.
    /// </summary>
    internal static unsafe void CopyOutputInfo(dtsOutputInfo* dest, dtsOutputInfo* source, int defaultSize) {
        int destSize;
        if (*(int*)dest == 0) {
            destSize = defaultSize;
        } else {
            destSize = *(int*)dest;
        }
        int sourceSize;
        if (*(int*)source == 0) {
            sourceSize = defaultSize;
        } else {
            sourceSize = *(int*)source;
        }
        int copySize;
        if (destSize <= sourceSize) {
            copySize = destSize;
        } else {
            copySize = sourceSize;
        }
        int savedSize = *(int*)dest;
        memmove(dest, source, (uint)copySize);
        *(int*)dest = savedSize;
    }

    /// <summary>
    /// Uses the same size-header copy as CopyOptions, for report jobs.
    /// </summary>
    internal static unsafe void CopySearchReportJob(dtsSearchReportJob* dest, dtsSearchReportJob* source, int defaultSize) {
        int destSize;
        if (*(int*)dest == 0) {
            destSize = defaultSize;
        } else {
            destSize = *(int*)dest;
        }
        int sourceSize;
        if (*(int*)source == 0) {
            sourceSize = defaultSize;
        } else {
            sourceSize = *(int*)source;
        }
        int copySize;
        if (destSize <= sourceSize) {
            copySize = destSize;
        } else {
            copySize = sourceSize;
        }
        int savedSize = *(int*)dest;
        memmove(dest, source, (uint)copySize);
        *(int*)dest = savedSize;
    }

    /// <summary>
    /// Uses the same size-header copy as CopyOptions. CrashHandlerInfoCopyFrom calls it before
    /// setting its string properties.
    /// </summary>
    internal static unsafe void CopyCrashHandlerInfo(dtsCrashHandlerInfo* dest, dtsCrashHandlerInfo* source, int defaultSize) {
        int destSize;
        if (*(int*)dest == 0) {
            destSize = defaultSize;
        } else {
            destSize = *(int*)dest;
        }
        int sourceSize;
        if (*(int*)source == 0) {
            sourceSize = defaultSize;
        } else {
            sourceSize = *(int*)source;
        }
        int copySize;
        if (destSize <= sourceSize) {
            copySize = destSize;
        } else {
            copySize = sourceSize;
        }
        int savedSize = *(int*)dest;
        memmove(dest, source, (uint)copySize);
        *(int*)dest = savedSize;
    }

    /// <summary>
    /// Uses the same size-header copy as CopyOptions, for index info.
    /// </summary>
    internal static unsafe void CopyIndexInfo(dtsIndexInfo* dest, dtsIndexInfo* source, int defaultSize) {
        int destSize;
        if (*(int*)dest == 0) {
            destSize = defaultSize;
        } else {
            destSize = *(int*)dest;
        }
        int sourceSize;
        if (*(int*)source == 0) {
            sourceSize = defaultSize;
        } else {
            sourceSize = *(int*)source;
        }
        int copySize;
        if (destSize <= sourceSize) {
            copySize = destSize;
        } else {
            copySize = sourceSize;
        }
        int savedSize = *(int*)dest;
        memmove(dest, source, (uint)copySize);
        *(int*)dest = savedSize;
    }

    /// <summary>
    /// Uses the same size-header copy as CopyOptions, for search progress info.
    /// </summary>
    internal static unsafe void CopySearchProgressInfo(dtsSearchProgressInfo* dest, dtsSearchProgressInfo* source, int defaultSize) {
        int destSize;
        if (*(int*)dest == 0) {
            destSize = defaultSize;
        } else {
            destSize = *(int*)dest;
        }
        int sourceSize;
        if (*(int*)source == 0) {
            sourceSize = defaultSize;
        } else {
            sourceSize = *(int*)source;
        }
        int copySize;
        if (destSize <= sourceSize) {
            copySize = destSize;
        } else {
            copySize = sourceSize;
        }
        int savedSize = *(int*)dest;
        memmove(dest, source, (uint)copySize);
        *(int*)dest = savedSize;
    }

    /// <summary>
    /// Zeroes the first 16 bytes as four ints. It returns the same pointer so the call can be used
    /// inside an expression.
    /// </summary>
    internal static unsafe dtsHitLocation* ClearHitLocation(dtsHitLocation* hit) {
        *(int*)hit = 0;
        *(int*)((byte*)hit + 4) = 0;
        *(int*)((byte*)hit + 8) = 0;
        *(int*)((byte*)hit + 12) = 0;
        return hit;
    }

    /// <summary>
    /// The raw struct copy runs first. Each string property is then set from a fixed-size inline
    /// character buffer in other. Destination properties sit 32 bytes apart from offset 6988, but
    /// the calls pair them with source buffers out of offset order. The pairing of each destination
    /// and source offset is what must be kept when editing. Options2CopyFrom's dtsOptions overload
    /// reads the same source offsets.
    /// </summary>
    internal static unsafe void OptionsCopyFrom(DOptions* options, dtsOptions* other) {
        CopyOptions((dtsOptions*)options, other);
        StringPropertySetText((DStringProperty*)((byte*)options + 6988), (sbyte*)other + 268);
        StringPropertySetText((DStringProperty*)((byte*)options + 7020), (sbyte*)other + 1296);
        StringPropertySetText((DStringProperty*)((byte*)options + 7052), (sbyte*)other + 784);
        StringPropertySetText((DStringProperty*)((byte*)options + 7084), (sbyte*)other + 1820);
        StringPropertySetText((DStringProperty*)((byte*)options + 7116), (sbyte*)other + 8);
        StringPropertySetText((DStringProperty*)((byte*)options + 7244), (sbyte*)other + 3880);
        StringPropertySetText((DStringProperty*)((byte*)options + 7276), (sbyte*)other + 4392);
        StringPropertySetText((DStringProperty*)((byte*)options + 7340), (sbyte*)other + 4904);
        StringPropertySetText((DStringProperty*)((byte*)options + 7308), (sbyte*)other + 5416);
        StringPropertySetText((DStringProperty*)((byte*)options + 7212), (sbyte*)other + 3360);
        StringPropertySetText((DStringProperty*)((byte*)options + 7148), (sbyte*)other + 2336);
        StringPropertySetText((DStringProperty*)((byte*)options + 7180), (sbyte*)other + 2848);
        StringPropertySetText((DStringProperty*)((byte*)options + 7372), (sbyte*)other + 5948);
        StringPropertySetText((DStringProperty*)((byte*)options + 7404), (sbyte*)other + 6752);
    }

    /// <summary>
    /// Reads the int stored at byte offset 264 directly. OptionsSetValue writes the same slot.
    /// </summary>
    internal static unsafe int OptionsGetValue(DOptions* options) {
        return *(int*)((byte*)options + 264);
    }

    internal static unsafe void OptionsSetValue(DOptions* options, int v) {
        *(int*)((byte*)options + 264) = v;
    }

    /// <summary>
    /// Unlike the dtsOptions overload, most string sources here are read as 4-byte pointers stored
    /// at offsets 268 to 356. Only offset 8 is an inline buffer. The destination offsets from 908
    /// to 1324 match the other overload, so both overloads fill the same DOptions2 properties.
    /// </summary>
    internal static unsafe void Options2CopyFrom(DOptions2* options, dtsOptions2* other) {
        CopyOptions2((dtsOptions2*)options, other);
        StringPropertySetText((DStringProperty*)((byte*)options + 908), (sbyte*)*(int*)((byte*)other + 268));
        StringPropertySetText((DStringProperty*)((byte*)options + 940), (sbyte*)*(int*)((byte*)other + 280));
        StringPropertySetText((DStringProperty*)((byte*)options + 972), (sbyte*)*(int*)((byte*)other + 276));
        StringPropertySetText((DStringProperty*)((byte*)options + 1004), (sbyte*)*(int*)((byte*)other + 296));
        StringPropertySetText((DStringProperty*)((byte*)options + 1036), (sbyte*)other + 8);
        StringPropertySetText((DStringProperty*)((byte*)options + 1164), (sbyte*)*(int*)((byte*)other + 320));
        StringPropertySetText((DStringProperty*)((byte*)options + 1196), (sbyte*)*(int*)((byte*)other + 324));
        StringPropertySetText((DStringProperty*)((byte*)options + 1260), (sbyte*)*(int*)((byte*)other + 332));
        StringPropertySetText((DStringProperty*)((byte*)options + 1228), (sbyte*)*(int*)((byte*)other + 336));
        StringPropertySetText((DStringProperty*)((byte*)options + 1132), (sbyte*)*(int*)((byte*)other + 312));
        StringPropertySetText((DStringProperty*)((byte*)options + 1068), (sbyte*)*(int*)((byte*)other + 304));
        StringPropertySetText((DStringProperty*)((byte*)options + 1100), (sbyte*)*(int*)((byte*)other + 308));
        StringPropertySetText((DStringProperty*)((byte*)options + 1292), (sbyte*)*(int*)((byte*)other + 356));
        StringPropertySetText((DStringProperty*)((byte*)options + 1324), (sbyte*)*(int*)((byte*)other + 328));
    }

    /// <summary>
    /// The string properties are filled from dtsOptions inline buffers before CopyOptionsToOptions2
    /// copies the remaining fields.
    /// </summary>
    internal static unsafe void Options2CopyFrom(DOptions2* options, dtsOptions* other) {
        // Source offsets in other are the same inline buffers that OptionsCopyFrom reads. Each is
        // paired with the same DOptions2 slot that the dtsOptions2 overload uses.
        StringPropertySetText((DStringProperty*)((byte*)options + 908), (sbyte*)other + 268);
        StringPropertySetText((DStringProperty*)((byte*)options + 940), (sbyte*)other + 1296);
        StringPropertySetText((DStringProperty*)((byte*)options + 972), (sbyte*)other + 784);
        StringPropertySetText((DStringProperty*)((byte*)options + 1004), (sbyte*)other + 1820);
        StringPropertySetText((DStringProperty*)((byte*)options + 1036), (sbyte*)other + 8);
        StringPropertySetText((DStringProperty*)((byte*)options + 1164), (sbyte*)other + 3880);
        StringPropertySetText((DStringProperty*)((byte*)options + 1196), (sbyte*)other + 4392);
        StringPropertySetText((DStringProperty*)((byte*)options + 1260), (sbyte*)other + 4904);
        StringPropertySetText((DStringProperty*)((byte*)options + 1228), (sbyte*)other + 5416);
        StringPropertySetText((DStringProperty*)((byte*)options + 1132), (sbyte*)other + 3360);
        StringPropertySetText((DStringProperty*)((byte*)options + 1068), (sbyte*)other + 2336);
        StringPropertySetText((DStringProperty*)((byte*)options + 1100), (sbyte*)other + 2848);
        StringPropertySetText((DStringProperty*)((byte*)options + 1292), (sbyte*)other + 5948);
        StringPropertySetText((DStringProperty*)((byte*)options + 1324), (sbyte*)other + 6752);
        CopyOptionsToOptions2((dtsOptions2*)options, other);
    }

    /// <summary>
    /// Uses offset 264, the same slot as OptionsGetValue. Options2SetValue writes it.
    /// </summary>
    internal static unsafe int Options2GetValue(DOptions2* options) {
        return *(int*)((byte*)options + 264);
    }

    internal static unsafe void Options2SetValue(DOptions2* options, int v) {
        *(int*)((byte*)options + 264) = v;
    }

    /// <summary>
    /// Data passed back from native callbacks is accepted as a job only when the int at byte offset
    /// 4 equals the fixed tag constant. The &amp;&amp; checks for null before reading that offset.
    /// Any other pointer yields null, so callers ignore data that is not a job.
    /// </summary>
    internal static unsafe DJobBase* JobFromData(void* pData) {
        DJobBase* job;
        if (pData != null && *(int*)((byte*)pData + 4) == 1126240820) {
            job = (DJobBase*)pData;
        } else {
            job = null;
        }
        return job;
    }

    /// <summary>
    /// Returns 0 when pErrorInfo is null or its user-data pointer fails the job tag check.
    /// Otherwise it returns JobOnError's result. The user-data pointer is read from offset 4 as a
    /// 32-bit int, so the layout assumes 4-byte pointers.
    /// </summary>
    internal static unsafe int HandleJobError(dtsErrorInfo* pErrorInfo) {
        int fRet;
        if (pErrorInfo == null) {
            fRet = 0;
        } else {
            DJobBase* job;
            // The pointer is checked for null before its own offset 4 is read for the tag.
            void* userData = (void*)*(int*)((byte*)pErrorInfo + 4);
            if (userData != null && *(int*)((byte*)userData + 4) == 1126240820) {
                job = (DJobBase*)userData;
            } else {
                job = null;
            }
            fRet = 0;
            if (job != null) {
                fRet = JobOnError(job, pErrorInfo);
            }
        }
        return fRet;
    }

    /// <summary>
    /// Stores the parent pointer as a raw int at offset 120. Nothing here takes ownership of the
    /// parent or checks it.
    /// </summary>
    internal static unsafe void JobSetParent(DJobBase* job, DJobBase* parent) {
        *(int*)((byte*)job + 120) = (int)parent;
    }

    /// <summary>
    /// Uses the same tag check as JobFromData. Messages whose data is not a tagged job return 0
    /// without being dispatched to JobOnMessage.
    /// </summary>
    internal static unsafe int HandleJobMessage(void* pData, dtsMessage* msg) {
        DJobBase* job;
        if (pData != null && *(int*)((byte*)pData + 4) == 1126240820) {
            job = (DJobBase*)pData;
        } else {
            job = null;
        }
        int fRet = 0;
        if (job != null) {
            fRet = JobOnMessage(job, msg);
        }
        return fRet;
    }

    /// <summary>
    /// Writes 0 to offset 96, the value JobIsRunning reports, and 1 to offset 100. It stores
    /// aFailed at offset 92. MergeJobExecute and VerifyJobExecute repeat these three writes inline.
    /// </summary>
    internal static unsafe void JobFinish(DJobBase* job, int aFailed) {
        *(int*)((byte*)job + 96) = 0;
        *(int*)((byte*)job + 100) = 1;
        *(int*)((byte*)job + 92) = aFailed;
    }

    /// <summary>
    /// Returns the raw int at offset 96. It is nonzero while the job runs and becomes 0 after
    /// JobFinish.
    /// </summary>
    internal static unsafe int JobIsRunning(DJobBase* job) {
        return *(int*)((byte*)job + 96);
    }

    /// <summary>
    /// Returns 1 unconditionally and reads no state.
    /// </summary>
    internal static int AlwaysTrue() {
        return 1;
    }

    /// <summary>
    /// The job's dtsErrorInfo is embedded inline at offset 8. Its text is formatted into dest with
    /// 65536 as the third argument.
    /// </summary>
    internal static unsafe void JobGetErrorText(DJobBase* job, DString* dest) {
        GetErrorInfoText(dest, (dtsErrorInfo*)((byte*)job + 8), 65536);
    }

    /// <summary>
    /// The int at offset 484 is cleared first. Only when a native handle is held at offset 4 is the
    /// request text fetched into the buffer at offset 508, whose size comes from offset 504. That
    /// text is then mirrored into the property at offset 452, and item 0 is loaded. The later
    /// writes run even without a handle. They set the current-item index at 488 to -1 and clear
    /// byte 517, the loaded flag checked by SearchResultsEnsureFields, so fields reload on next
    /// use. They also stamp offset 492 with clock().
    /// </summary>
    internal static unsafe void SearchResultsReset(DSearchResults* results) {
        *(int*)((byte*)results + 484) = 0;
        uint handle = (uint)*(int*)((byte*)results + 4);
        if (handle != 0) {
            dtsSR_GetSearchRequest(handle, *(int*)((byte*)results + 508), *(int*)((byte*)results + 504));
            StringPropertySetText((DStringProperty*)((byte*)results + 452), (sbyte*)*(int*)((byte*)results + 508));
            *(int*)((byte*)results + 24) = 0;
            LoadSearchResultsItem((dtsSearchResults*)results, 0);
        }
        *(int*)((byte*)results + 488) = -1;
        *((byte*)results + 516) = 0;
        *((byte*)results + 517) = 0;
        *(int*)((byte*)results + 492) = clock();
    }

    /// <summary>
    /// Other's handle is copied before the current native handle is freed and replaced by the copy,
    /// so assigning a record to itself keeps a live handle. Reset then refreshes the request text
    /// and cached state for the new handle.
    /// </summary>
    internal static unsafe DSearchResults* SearchResultsAssign(DSearchResults* results, DSearchResults* other) {
        // Copying other's handle before freeing this record's handle matters when other is this
        // same record.
        int copy = dtsSR_Copy(*(int*)((byte*)other + 4));
        dtsSR_Free(*(int*)((byte*)results + 4));
        *(int*)((byte*)results + 4) = copy;
        SearchResultsReset(results);
        return results;
    }

    /// <summary>
    /// Builds the highlight file for the item index held at offset 488. After SearchResultsReset
    /// that index is -1 until an item is selected. The returned buffer is handed to StringTake with
    /// 1 as its last argument.
    /// </summary>
    internal static unsafe void SearchResultsMakePdfHighlightFile(DSearchResults* results, DString* dest) {
        void* highlightFile = dtsSR_MakePdfWebHighlightFile(*(int*)((byte*)results + 4), *(int*)((byte*)results + 488), 0);
        StringTake(dest, highlightFile, 1);
    }

    /// <summary>
    /// When the native call returns null, dest is cleared, so selections left over from an earlier
    /// call do not remain.
    /// </summary>
    internal static unsafe void SearchResultsGetSelections(DSearchResults* results, DIntArray* dest) {
        void* selections = dtsSR_GetSelections(*(int*)((byte*)results + 4));
        if (selections != null) {
            IntArrayTake(dest, selections, 1);
        } else {
            ArrayClear((IntArrayBase*)dest);
        }
    }

    /// <summary>
    /// Loads fields lazily. Byte 517 marks the packed field list from offset 207 as already
    /// unpacked into the string set at 520. After one load, later calls skip it until
    /// SearchResultsReset clears the byte.
    /// </summary>
    internal static unsafe void SearchResultsEnsureFields(DSearchResults* results) {
        if (*((byte*)results + 517) == 0) {
            StringSetLoadPacked((DStringSet*)((byte*)results + 520), *(int*)((byte*)results + 207), -1);
            *((byte*)results + 517) = 1;
        }
    }

    /// <summary>
    /// Names starting with '_' are looked up in the internal set at offset 560; all others go to
    /// the field set at 520. Both sets store name and value side by side, so a name found at index
    /// 4 returns the value at index 5. The method returns 0 on a hit and -1 on a miss, and leaves
    /// dest untouched on a miss. fieldName must be non-null because its first char is read.
    /// </summary>
    internal static unsafe int SearchResultsGetField(DSearchResults* results, sbyte* fieldName, DString* dest) {
        if (*fieldName == (sbyte)'_') {
            SearchResultsEnsureInternalFields(results);
            int internalIndex = StringSetPropertyFindName((DStringSetProperty*)((byte*)results + 560), fieldName);
            if (internalIndex > -1) {
                StringAssign(dest, StringSetGetItem((DStringSet*)((byte*)results + 560), internalIndex + 1));
                return 0;
            }
            return -1;
        }
        SearchResultsEnsureFields(results);
        DStringSet* fields = (DStringSet*)((byte*)results + 520);
        int fieldIndex = StringSetFindName(fields, fieldName);
        if (fieldIndex > -1) {
            StringAssign(dest, StringSetGetItem(fields, fieldIndex + 1));
            return 0;
        }
        return -1;
    }

    /// <summary>
    /// Passes the call straight to GetDisplayName with the same flags.
    /// </summary>
    internal static unsafe sbyte* GetItemDisplayName(dtsSearchResultsItem* item, int fPdfTitleAsName, int fHtmlTitleAsName) {
        return GetDisplayName(item, fPdfTitleAsName, fHtmlTitleAsName);
    }

    /// <summary>
    /// Treats the field set as a DStringSet and clears it.
    /// </summary>
    internal static unsafe void FieldSetFree(DFieldSet* fieldSet) {
        StringSetClear((DStringSet*)fieldSet);
    }

    /// <summary>
    /// The full flag word is an int at offset 3666. A 16-bit copy at offset 3658 is rewritten after
    /// the change, so bits above 15 are dropped in that copy. For example, flag 2 with a nonzero
    /// value sets bit 2, and a zero value clears it with ~2.
    /// </summary>
    internal static unsafe void SearchJobSetFlag(DSearchJob* searchJob, int flag, int value) {
        int* flags = (int*)((byte*)searchJob + 3666);
        if (value != 0) {
            *flags = *flags | flag;
        } else {
            *flags = *flags & ~flag;
        }
        *(short*)((byte*)searchJob + 3658) = (short)*flags;
    }

    /// <summary>
    /// Replaces the whole int flag word at 3666 in a single write instead of changing one bit.
    /// </summary>
    internal static unsafe void SearchJobSetFlags(DSearchJob* searchJob, int flags) {
        *(int*)((byte*)searchJob + 3666) = flags;
        *(short*)((byte*)searchJob + 3658) = 0;
    }

    /// <summary>
    /// Zeroes both the int flag word and its 16-bit copy.
    /// </summary>
    internal static unsafe void SearchJobClearFlags(DSearchJob* searchJob) {
        *(int*)((byte*)searchJob + 3666) = 0;
        *(short*)((byte*)searchJob + 3658) = 0;
    }

    /// <summary>
    /// Any fuzziness above 0 sets bit 1, and 0 or less clears it with -2, which is ~1. The level
    /// itself is stored as a short at 3660 even when negative. For example, fuzziness 3 gives bit 1
    /// set and 3 stored, while -1 gives bit 1 cleared and -1 stored.
    /// </summary>
    internal static unsafe void SearchJobSetFuzziness(DSearchJob* searchJob, int fuzziness) {
        int* flags = (int*)((byte*)searchJob + 3666);
        if (fuzziness > 0) {
            *flags = *flags | 1;
        } else {
            *flags = *flags & -2;
        }
        *(short*)((byte*)searchJob + 3658) = (short)*flags;
        *(short*)((byte*)searchJob + 3660) = (short)fuzziness;
    }

    /// <summary>
    /// Phonic search uses bit 2, and -3 is ~2. The 16-bit copy is refreshed afterwards.
    /// </summary>
    internal static unsafe void SearchJobSetPhonic(DSearchJob* searchJob, int v) {
        int* flags = (int*)((byte*)searchJob + 3666);
        if (v != 0) {
            *flags = *flags | 2;
        } else {
            *flags = *flags & -3;
        }
        *(short*)((byte*)searchJob + 3658) = (short)*flags;
    }

    /// <summary>
    /// Stemming uses bit 4, and -5 is ~4.
    /// </summary>
    internal static unsafe void SearchJobSetStemming(DSearchJob* searchJob, int v) {
        int* flags = (int*)((byte*)searchJob + 3666);
        if (v != 0) {
            *flags = *flags | 4;
        } else {
            *flags = *flags & -5;
        }
        *(short*)((byte*)searchJob + 3658) = (short)*flags;
    }

    /// <summary>
    /// Negative values are clamped to 0. The short at 3654 holds the value only when it is below
    /// 32767, otherwise 0. The full int is kept at 3678. For example, 100 gives both fields 100,
    /// while 50000 gives a short of 0 and an int of 50000.
    /// </summary>
    internal static unsafe void SearchJobSetMaxFiles(DSearchJob* searchJob, int aMaxFiles) {
        if (aMaxFiles < 0) {
            aMaxFiles = 0;
        }
        if (aMaxFiles >= 32767) {
            *(short*)((byte*)searchJob + 3654) = 0;
        } else {
            *(short*)((byte*)searchJob + 3654) = (short)aMaxFiles;
        }
        *(int*)((byte*)searchJob + 3678) = aMaxFiles;
    }

    /// <summary>
    /// The int at 3678 is preferred. The short at 3654 is used only when that int is 0, which
    /// covers a limit stored in the short alone.
    /// </summary>
    internal static unsafe int SearchJobGetMaxFiles(DSearchJob* searchJob) {
        int result = *(int*)((byte*)searchJob + 3678);
        if (result == 0) {
            result = *(short*)((byte*)searchJob + 3654);
        }
        return result;
    }

    /// <summary>
    /// Sets four bits in turn: 16 for v, 64 for fWordNet, 128 for fWordNetRelated and 32 for
    /// fUserSynonyms. Each negative mask is the complement of its bit. The 16-bit copy is refreshed
    /// after every step, but only the final write matters, because the steps touch different bits.
    /// </summary>
    internal static unsafe void SearchJobSetSynonyms(DSearchJob* searchJob, int v, int fWordNet, int fUserSynonyms, int fWordNetRelated) {
        int* flags = (int*)((byte*)searchJob + 3666);
        if (v != 0) {
            *flags = *flags | 16;
        } else {
            *flags = *flags & -17;
        }
        int current = *flags;
        *(short*)((byte*)searchJob + 3658) = (short)current;
        if (fWordNet != 0) {
            *flags = current | 64;
        } else {
            *flags = current & -65;
        }
        current = *flags;
        *(short*)((byte*)searchJob + 3658) = (short)current;
        if (fWordNetRelated != 0) {
            *flags = current | 128;
        } else {
            *flags = current & -129;
        }
        current = *flags;
        *(short*)((byte*)searchJob + 3658) = (short)current;
        if (fUserSynonyms != 0) {
            *flags = current | 32;
        } else {
            *flags = current & -33;
        }
        *(short*)((byte*)searchJob + 3658) = (short)*flags;
    }

    /// <summary>
    /// Natural-language search uses bit 8, and -9 is ~8.
    /// </summary>
    internal static unsafe void SearchJobSetNaturalLanguage(DSearchJob* searchJob, int v) {
        int* flags = (int*)((byte*)searchJob + 3666);
        if (v != 0) {
            *flags = *flags | 8;
        } else {
            *flags = *flags & -9;
        }
        *(short*)((byte*)searchJob + 3658) = (short)*flags;
    }

    /// <summary>
    /// Stores the target index at offset 208 and the clear flag at 216 for MergeJobExecute to use.
    /// </summary>
    internal static unsafe void MergeJobSetTarget(DIndexMergeJob* mergeJob, int iTarget, int fShouldClear) {
        *(int*)((byte*)mergeJob + 208) = iTarget;
        *(int*)((byte*)mergeJob + 216) = fShouldClear;
    }

    /// <summary>
    /// JobStart runs before the native merge on the job struct embedded at offset 168. Afterwards
    /// the native result at 220 becomes the failed value at 92, using the same three writes as
    /// JobFinish.
    /// </summary>
    internal static unsafe void MergeJobExecute(DIndexMergeJob* mergeJob) {
        JobStart((DJobBase*)mergeJob);
        dtssMergeIndexes((dtsIndexMergeJob*)((byte*)mergeJob + 168));
        *(int*)((byte*)mergeJob + 96) = 0;
        *(int*)((byte*)mergeJob + 100) = 1;
        *(int*)((byte*)mergeJob + 92) = *(int*)((byte*)mergeJob + 220);
    }

    /// <summary>
    /// Mirrors MergeJobExecute. The embedded verify struct is at 156, and its result at 196 becomes
    /// the failed value.
    /// </summary>
    internal static unsafe void VerifyJobExecute(DIndexVerifyJob* verifyJob) {
        JobStart((DJobBase*)verifyJob);
        dtssVerifyIndex((dtsIndexVerifyJob*)((byte*)verifyJob + 156));
        *(int*)((byte*)verifyJob + 96) = 0;
        *(int*)((byte*)verifyJob + 100) = 1;
        *(int*)((byte*)verifyJob + 92) = *(int*)((byte*)verifyJob + 196);
    }

    /// <summary>
    /// The output info embedded at offset 400 is freed before the base job is destroyed.
    /// </summary>
    internal static unsafe void OutputBaseDestroy(DOutputBase* output) {
        FreeOutputInfo((dtsOutputInfo*)((byte*)output + 400));
        JobDestroy((DJobBase*)output);
    }

    /// <summary>
    /// Mode 2 at offset 536 is written before OutputBaseApplyMaxLength, which then applies the new
    /// mode.
    /// </summary>
    internal static unsafe void OutputBaseSetUnlimited(DOutputBase* output) {
        *(int*)((byte*)output + 536) = 2;
        OutputBaseApplyMaxLength(output);
    }

    /// <summary>
    /// Both the length at 540 and mode 1 are written before OutputBaseApplyMaxLength runs.
    /// </summary>
    internal static unsafe void OutputBaseSetMaxLength(DOutputBase* output, int aMaxLen) {
        *(int*)((byte*)output + 540) = aMaxLen;
        *(int*)((byte*)output + 536) = 1;
        OutputBaseApplyMaxLength(output);
    }

    /// <summary>
    /// Only stores the format id at offset 424. Nothing else is recomputed here.
    /// </summary>
    internal static unsafe void OutputBaseSetFormat(DOutputBase* output, int fmtId) {
        *(int*)((byte*)output + 424) = fmtId;
    }

    /// <summary>
    /// Uses the same tag check at offset 4 as JobFromData, but returns the pointer as an output
    /// object.
    /// </summary>
    internal static unsafe DOutputBase* OutputFromData(void* pData) {
        DOutputBase* output;
        if (pData != null && *(int*)((byte*)pData + 4) == 1126240820) {
            output = (DOutputBase*)pData;
        } else {
            output = null;
        }
        return output;
    }

    /// <summary>
    /// Existing hits are cleared first. Then each of the ct ints is appended in order. When ct is 0
    /// or less, hits is never read and the array stays empty. FileConvertUpdateHits runs after the
    /// array is complete.
    /// </summary>
    internal static unsafe void FileConvertSetHits(DFileConvertJob* convertJob, int* hits, int ct) {
        IntArrayBase* hitArray = (IntArrayBase*)((byte*)convertJob + 3116);
        ArrayClear(hitArray);
        if (0 < ct) {
            int* hit = hits;
            int remaining = ct;
            do {
                ArrayAppend(hitArray, hit);
                hit += 1;
                remaining -= 1;
            } while (remaining > 0);
        }
        FileConvertUpdateHits(convertJob);
    }

    /// <summary>
    /// Finds the length of the null-terminated text by scanning for its zero byte. An empty string
    /// skips the loop and yields 0. text must be non-null because its first byte is read.
    /// </summary>
    internal static unsafe void FileConvertSetInputText(DFileConvertJob* convertJob, sbyte* text, sbyte* aFn, int aTypeId) {
        sbyte* end = text;
        if (*text != 0) {
            do {
                end += 1;
            } while (*end != 0);
        }
        int textSize = (int)(end - text);
        FileConvertSetInput(convertJob, text, textSize, aFn, aTypeId);
    }

    /// <summary>
    /// After applying the max length, the address of the struct embedded at offset 400 is stored
    /// into offset 744 as a 32-bit pointer to this same object. If the object moves, this step has
    /// to run again.
    /// </summary>
    internal static unsafe void ReportJobPrepare(DSearchReportJob* reportJob) {
        OutputBaseApplyMaxLength((DOutputBase*)reportJob);
        *(int*)((byte*)reportJob + 744) = (int)((byte*)reportJob + 400);
    }

    /// <summary>
    /// The mask -10 is ~9, so it clears bits 1 and 8, the other context modes, and then sets bit 2.
    /// fExact adds bit 16, and n goes to offset 752. For example, flags 13 become 13 &amp; ~9 = 4,
    /// then 6, and 22 with fExact.
    /// </summary>
    internal static unsafe void ReportJobSetParagraphContext(DSearchReportJob* reportJob, int n, int fExact) {
        int flags = (*(int*)((byte*)reportJob + 748) & -10) | 2;
        *(int*)((byte*)reportJob + 748) = flags;
        if (fExact != 0) {
            *(int*)((byte*)reportJob + 748) = flags | 16;
        }
        *(int*)((byte*)reportJob + 752) = n;
    }

    /// <summary>
    /// The mask -4 is ~3, which clears the word and paragraph modes (bits 1 and 2) before setting
    /// bit 8.
    /// </summary>
    internal static unsafe void ReportJobSetWholeFile(DSearchReportJob* reportJob) {
        *(int*)((byte*)reportJob + 748) = (*(int*)((byte*)reportJob + 748) & -4) | 8;
    }

    /// <summary>
    /// The mask -11 is ~10, which clears bits 2 and 8 before setting bit 1. The context size n goes
    /// into the same slot at 752 that paragraph context uses.
    /// </summary>
    internal static unsafe void ReportJobSetWordContext(DSearchReportJob* reportJob, int n) {
        *(int*)((byte*)reportJob + 748) = (*(int*)((byte*)reportJob + 748) & -11) | 1;
        *(int*)((byte*)reportJob + 752) = n;
    }

    /// <summary>
    /// Sets bit 4 and leaves the bit vector at 856 as it is.
    /// </summary>
    internal static unsafe void ReportJobSelectAll(DSearchReportJob* reportJob) {
        *(int*)((byte*)reportJob + 748) = *(int*)((byte*)reportJob + 748) | 4;
    }

    /// <summary>
    /// Clears bit 4 so the bit vector is used, then sets bits nFirst through nLast inclusive. Bits
    /// set earlier are not cleared. When nFirst is greater than nLast, nothing is set.
    /// </summary>
    internal static unsafe void ReportJobSelectItems(DSearchReportJob* reportJob, int nFirst, int nLast) {
        *(int*)((byte*)reportJob + 748) = *(int*)((byte*)reportJob + 748) & -5;
        int item = nFirst;
        if (nFirst <= nLast) {
            DBitVector* selection = (DBitVector*)((byte*)reportJob + 856);
            do {
                BitVectorSet(selection, item);
                item += 1;
            } while (item <= nLast);
        }
    }

    /// <summary>
    /// Each ConvertPath variant writes its mode flags to offset 104 before ConvertPathExecute runs.
    /// This one uses 48.
    /// </summary>
    internal static unsafe void ConvertPathResolveMapped(DConvertPathRequest* request) {
        *(int*)((byte*)request + 104) = 48;
        ConvertPathExecute(request);
    }

    /// <summary>
    /// Uses mode 2. readFromRegistry adds the 64 bit to give 66. The site id at 120 is written
    /// before execution.
    /// </summary>
    internal static unsafe void ConvertPathToLocal(DConvertPathRequest* request, int siteId, bool readFromRegistry) {
        *(int*)((byte*)request + 104) = 2;
        if (readFromRegistry) {
            *(int*)((byte*)request + 104) = 66;
        }
        *(int*)((byte*)request + 120) = siteId;
        ConvertPathExecute(request);
    }

    /// <summary>
    /// Uses mode 1, or 65 with the 64 bit for readFromRegistry, and sets the site id before
    /// execution.
    /// </summary>
    internal static unsafe void ConvertPathToVirtual(DConvertPathRequest* request, int siteId, bool readFromRegistry) {
        *(int*)((byte*)request + 104) = 1;
        if (readFromRegistry) {
            *(int*)((byte*)request + 104) = 65;
        }
        *(int*)((byte*)request + 120) = siteId;
        ConvertPathExecute(request);
    }

    /// <summary>
    /// Uses mode 8 and writes no site id.
    /// </summary>
    internal static unsafe void ConvertPathToUnc(DConvertPathRequest* request) {
        *(int*)((byte*)request + 104) = 8;
        ConvertPathExecute(request);
    }

    /// <summary>
    /// The tag at offset 0 is what JobThreadFromData checks. Bytes 4 to 6 are cleared, the handle
    /// at 8 starts at 0, and the job pointer goes to 12.
    /// </summary>
    internal static unsafe DJobThread* JobThreadInit(DJobThread* thread, DJobBase* aJob) {
        *(int*)thread = 1986483269;
        *((byte*)thread + 4) = 0;
        *((byte*)thread + 5) = 0;
        *((byte*)thread + 6) = 0;
        *(int*)((byte*)thread + 12) = (int)aJob;
        *(int*)((byte*)thread + 8) = 0;
        return thread;
    }

    /// <summary>
    /// The handle slot is zeroed before CloseHandle, so a later call or JobThreadCloseHandle finds
    /// 0 and closes nothing again. Clearing the tag last makes JobThreadFromData reject this block
    /// afterwards.
    /// </summary>
    internal static unsafe void JobThreadDestroy(DJobThread* thread) {
        uint handle = (uint)*(int*)((byte*)thread + 8);
        if (handle != 0) {
            *(int*)((byte*)thread + 8) = 0;
            CloseHandle(handle);
        }
        *(int*)thread = 0;
    }

    /// <summary>
    /// Unlike JobFromData, the tag here is read at offset 0.
    /// </summary>
    internal static unsafe DJobThread* JobThreadFromData(void* pData) {
        DJobThread* thread;
        if (pData != null && *(int*)pData == 1986483269) {
            thread = (DJobThread*)pData;
        } else {
            thread = null;
        }
        return thread;
    }

    /// <summary>
    /// Bytes 5 and 4 are set before _endthreadex, which ends the calling thread. This must run on
    /// the job's own thread, and no code after it executes.
    /// </summary>
    internal static unsafe void JobThreadExit(DJobThread* thread) {
        *((byte*)thread + 5) = 1;
        *((byte*)thread + 4) = 1;
        _endthreadex(0u);
    }

    /// <summary>
    /// Thread entry point that passes pData to JobThreadRun and returns exit code 0.
    /// </summary>
    internal static unsafe uint JobThreadProc(void* pData) {
        JobThreadRun(pData);
        return 0;
    }

    /// <summary>
    /// Closes the handle without clearing the tag, unlike JobThreadDestroy. The block still passes
    /// JobThreadFromData afterwards.
    /// </summary>
    internal static unsafe void JobThreadCloseHandle(DJobThread* thread) {
        uint handle = (uint)*(int*)((byte*)thread + 8);
        if (handle != 0) {
            *(int*)((byte*)thread + 8) = 0;
            CloseHandle(handle);
        }
    }

    /// <summary>
    /// Calls JobThreadFinish with 0.
    /// </summary>
    internal static unsafe void JobThreadCleanup(DJobThread* thread) {
        JobThreadFinish(thread, 0);
    }

    internal static unsafe DCrashHandlerInfo* CrashHandlerInfoInit(DCrashHandlerInfo* info, dtsCrashHandlerInfo* other) {
        CrashHandlerInfoCopyFrom(info, other);
        return info;
    }

    /// <summary>
    /// After the raw copy, the string at 368 comes from the pointer at 348. When that text is
    /// blank, the inline buffer at 92 is used instead. The string at 400 is always taken from the
    /// pointer at 352.
    /// </summary>
    internal static unsafe void CrashHandlerInfoCopyFrom(DCrashHandlerInfo* info, dtsCrashHandlerInfo* other) {
        CopyCrashHandlerInfo((dtsCrashHandlerInfo*)info, other);
        if (IsBlank((sbyte*)*(int*)((byte*)other + 348)) != 0) {
            StringPropertySetText((DStringProperty*)((byte*)info + 368), (sbyte*)other + 92);
        } else {
            StringPropertySetText((DStringProperty*)((byte*)info + 368), (sbyte*)*(int*)((byte*)other + 348));
        }
        StringPropertySetText((DStringProperty*)((byte*)info + 400), (sbyte*)*(int*)((byte*)other + 352));
    }

    /// <summary>
    /// The element buffer pointer is stored as an int at offset 8.
    /// </summary>
    internal static unsafe int* ArrayGetData(IntArrayBase* array) {
        return (int*)*(int*)((byte*)array + 8);
    }

    /// <summary>
    /// The holder keeps the pointer at offset 0 and an ownership byte at offset 4. Both are zeroed
    /// before SearchResultsPtrFree runs, so it finds nothing owned to free. Ownership is then set only for a
    /// non-null pointer.
    /// </summary>
    internal static unsafe SearchResultsPtr* SearchResultsPtrInit(SearchResultsPtr* holder, DSearchResults* p) {
        *((byte*)holder + 4) = 0;
        *(int*)holder = 0;
        SearchResultsPtrFree(holder);
        *(int*)holder = (int)p;
        *((byte*)holder + 4) = (byte)((p == null) ? 0 : 1);
        return holder;
    }

    internal static unsafe void SearchResultsPtrDestroy(SearchResultsPtr* holder) {
        SearchResultsPtrFree(holder);
    }

    /// <summary>
    /// When p is already the held pointer nothing changes, so assigning an object to its own holder
    /// does not free it. Otherwise the old pointer is released and p is stored, owned only if
    /// non-null.
    /// </summary>
    internal static unsafe SearchResultsPtr* SearchResultsPtrAssign(SearchResultsPtr* holder, DSearchResults* p) {
        if ((int)p != *(int*)holder) {
            SearchResultsPtrFree(holder);
            SearchResultsPtrFree(holder);
            *(int*)holder = (int)p;
            *((byte*)holder + 4) = (byte)((p == null) ? 0 : 1);
        }
        return holder;
    }

    /// <summary>
    /// Returns the held pointer without changing ownership.
    /// </summary>
    internal static unsafe DSearchResults* SearchResultsPtrGet(SearchResultsPtr* holder) {
        return (DSearchResults*)*(int*)holder;
    }

    internal static unsafe DSearchResults* SearchResultsPtrDeref(SearchResultsPtr* holder) {
        return (DSearchResults*)*(int*)holder;
    }

    /// <summary>
    /// Zeroes the holder, then takes p with the same scheme as SearchResultsPtrInit.
    /// </summary>
    internal static unsafe SearchFilterPtr* SearchFilterPtrInit(SearchFilterPtr* holder, dtsSearchFilter* p) {
        *((byte*)holder + 4) = 0;
        *(int*)holder = 0;
        SearchFilterPtrFree(holder);
        *(int*)holder = (int)p;
        *((byte*)holder + 4) = (byte)((p == null) ? 0 : 1);
        return holder;
    }

    internal static unsafe void SearchFilterPtrDestroy(SearchFilterPtr* holder) {
        SearchFilterPtrFree(holder);
    }

    internal static unsafe dtsSearchFilter* SearchFilterPtrGet(SearchFilterPtr* holder) {
        return (dtsSearchFilter*)*(int*)holder;
    }

    /// <summary>
    /// Frees whatever the holder owns, then takes p and returns it.
    /// </summary>
    internal static unsafe dtsSearchFilter* SearchFilterPtrReset(SearchFilterPtr* holder, dtsSearchFilter* p) {
        SearchFilterPtrFree(holder);
        *(int*)holder = (int)p;
        *((byte*)holder + 4) = (byte)((p == null) ? 0 : 1);
        return p;
    }

    internal static unsafe DataSourcePtr* DataSourcePtrInit(DataSourcePtr* holder, DDataSourceBase* p) {
        *((byte*)holder + 4) = 0;
        *(int*)holder = 0;
        DataSourcePtrFree(holder);
        *(int*)holder = (int)p;
        *((byte*)holder + 4) = (byte)((p == null) ? 0 : 1);
        return holder;
    }

    internal static unsafe void DataSourcePtrDestroy(DataSourcePtr* holder) {
        DataSourcePtrFree(holder);
    }

    /// <summary>
    /// Both this check and DataSourcePtrIsEmpty look only at the pointer, not the ownership byte.
    /// </summary>
    internal static unsafe bool DataSourcePtrIsNull(DataSourcePtr* holder) {
        return *(int*)holder == 0;
    }

    internal static unsafe bool DataSourcePtrIsEmpty(DataSourcePtr* holder) {
        return *(int*)holder == 0;
    }

    /// <summary>
    /// Frees the current pointer, then takes ownership of p when it is non-null.
    /// </summary>
    internal static unsafe DSearchResults* SearchResultsPtrReset(SearchResultsPtr* holder, DSearchResults* p) {
        SearchResultsPtrFree(holder);
        *(int*)holder = (int)p;
        *((byte*)holder + 4) = (byte)((p == null) ? 0 : 1);
        return p;
    }

    /// <summary>
    /// Drops the pointer and ownership without freeing. The caller must then free the object.
    /// </summary>
    internal static unsafe void SearchResultsPtrRelease(SearchResultsPtr* holder) {
        *((byte*)holder + 4) = 0;
        *(int*)holder = 0;
    }

    /// <summary>
    /// Only an owning holder frees anything. The filter's native handle at its offset 0 is zeroed
    /// before dtsSF_Free, then the wrapper is deleted. The holder is cleared in every case, so a
    /// non-owned pointer is forgotten without being freed.
    /// </summary>
    internal static unsafe void SearchFilterPtrFree(SearchFilterPtr* holder) {
        if (*((byte*)holder + 4) != 0) {
            dtsSearchFilter* filter = (dtsSearchFilter*)*(int*)holder;
            *(int*)holder = 0;
            if (filter != null) {
                uint filterHandle = (uint)*(int*)filter;
                if (filterHandle != 0) {
                    *(int*)filter = 0;
                    dtsSF_Free(filterHandle);
                }
                delete(filter);
            }
        }
        *(int*)holder = 0;
        *((byte*)holder + 4) = 0;
    }
}
