internal partial class Module1
{
	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	internal static unsafe bool IsDirectory(sbyte* fn)
	{
		// Win32 GetFileAttributes returns a bit mask in which 0x10 is the directory flag, so a
		// path that cannot be queried reads as not being a directory.
		uint attributes = GetFileAttributes(fn);
		if (attributes == uint.MaxValue)
		{
			return false;
		}
		// Tests bit 4 (0x10) of the value GetFileAttributes returns; uint.MaxValue is treated as failure and
		// gives false.
		return (attributes >> 4 & 1u) != 0;
	}

	/// <summary>
	/// Copies the two 32-bit halves of a FILETIME, the high half at offset 4 first and then the low
	/// half at offset 0, which amounts to an 8-byte copy.
	/// </summary>
	internal static unsafe void CopyFileTime(_FILETIME* dest, _FILETIME* source)
	{
		*(int*)((byte*)dest + 4L) = *(int*)((byte*)source + 4L);
		*(int*)dest = *(int*)source;
	}

	/// <summary>
	/// The Win32 BY_HANDLE_FILE_INFORMATION record holds the creation, last-access and last-write
	/// times at byte offsets 4, 12 and 20. These go to offsets 12, 4 and 20 of the target, and then
	/// each of the four bytes at offsets 0 to 3 is set to 1.
	/// </summary>
	internal static unsafe void FileTimesCopyFrom(FileTimes* a, _BY_HANDLE_FILE_INFORMATION* bhfi)
	{
		*(int*)((byte*)a + 12L + 4L) = *(int*)((byte*)bhfi + 4L + 4L);
		*(int*)((byte*)a + 12L) = *(int*)((byte*)bhfi + 4L);
		*(int*)((byte*)a + 20L + 4L) = *(int*)((byte*)bhfi + 20L + 4L);
		*(int*)((byte*)a + 20L) = *(int*)((byte*)bhfi + 20L);
		*(int*)((byte*)a + 4L + 4L) = *(int*)((byte*)bhfi + 12L + 4L);
		*(int*)((byte*)a + 4L) = *(int*)((byte*)bhfi + 12L);
		*(sbyte*)((byte*)a + 2L) = 1;
		*(sbyte*)((byte*)a + 1L) = 1;
		*(sbyte*)((byte*)a + 3L) = 1;
		*(sbyte*)a = 1;
	}

	/// <summary>
	/// This only closes the file and frees no memory for the DFile itself.
	/// </summary>
	internal static unsafe void FileDestroy(DFile* a)
	{
		FileClose(a);
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	internal static unsafe bool bdb(DFile* a)
	{
		return true;
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	internal static unsafe bool bdc(DFile* a)
	{
		return (*(int*)((byte*)a + 28L) >> 3 & 1) != 0;
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	internal static unsafe bool bdd(DFile* a)
	{
		return (*(int*)((byte*)a + 28L) >> 4 & 1) != 0;
	}

	/// <summary>
	/// A DWString keeps its text pointer at offset 0 and its character count at offset 4. Pointers
	/// in these records are held in 32-bit int fields, so the layouts assume four-byte pointers.
	/// </summary>
	internal static unsafe int WStringGetLength(DWString* a)
	{
		return *(int*)((byte*)a + 4L);
	}

	/// <summary>
	/// The handle sits as a 32-bit value at offset 8 and is widened back to a pointer.
	/// </summary>
	internal static unsafe void* FileGetHandle(DFile* a)
	{
		return (void*)(*(int*)((byte*)a + 8L));
	}

	/// <summary>
	/// The record holds longs at offsets 0, 8 and 16, a 1024-byte message text at 24 and a 512-byte
	/// file name at 1048. This copies all five, and strCopy receives each text field's size as its
	/// limit.
	/// </summary>
	internal static unsafe void FileExceptionCopy(DFileException* a, DFileException* other)
	{
		*(long*)((byte*)a + 16L) = *(long*)((byte*)other + 16L);
		strCopy((sbyte*)((byte*)a + 24L), (sbyte*)((byte*)other + 24L), 1024);
		strCopy((sbyte*)((byte*)a + 1048L), (sbyte*)((byte*)other + 1048L), 512);
		*(long*)a = *(long*)other;
		*(long*)((byte*)a + 8L) = *(long*)((byte*)other + 8L);
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal static unsafe DFileException* FileExceptionAssign(DFileException* a, DFileException* other)
	{
		FileExceptionClear(a);
		FileExceptionCopy(a, other);
		return a;
	}

	internal static unsafe void FileExceptionSetMessage(DFileException* a, sbyte* s)
	{
		// A null message leaves an empty string, because only the terminator is written at the
		// start of the message field.
		if (s != null)
		{
			strCopy((sbyte*)((byte*)a + 24L), s, 1024);
		}
		else
		{
			*(sbyte*)((byte*)a + 24L) = 0;
		}
	}

	/// <summary>
	/// Stores v in the long at offset 16, the field that FileExceptionCopy copies and
	/// FileExceptionClear zeroes.
	/// </summary>
	internal static unsafe void bdt(DFileException* a, long v)
	{
		*(long*)((byte*)a + 16L) = v;
	}

	/// <summary>
	/// Zeroes the three longs and writes a terminator at the start of each text field; the rest of
	/// each buffer is left alone but reads as an empty string.
	/// </summary>
	internal static unsafe void FileExceptionClear(DFileException* a)
	{
		*(long*)((byte*)a + 16L) = 0L;
		*(sbyte*)((byte*)a + 24L) = 0;
		*(sbyte*)((byte*)a + 1048L) = 0;
		*(long*)a = 0L;
		*(long*)((byte*)a + 8L) = 0L;
	}

	internal static unsafe void FileExceptionSetFileName(DFileException* a, sbyte* name)
	{
		// The copy into the file-name field at offset 1048 is bounded by that field's 512 bytes.
		strCopy((sbyte*)((byte*)a + 1048L), name, 512);
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	internal static unsafe bool StringContains(DString* a, sbyte* substr)
	{
		// Searches from offset 0. A null or empty substr makes StringFind return -1, so the result
		// is then false.
		return StringFind(a, substr, 0) >= 0;
	}

	internal static unsafe sbyte* Utf8StringFromUiStringGetText(DUtf8StringFromUiString* a)
	{
		// The wrapper keeps its UTF-8 text pointer at offset 12, the same place a DString keeps
		// its text.
		return (sbyte*)(*(int*)((byte*)a + 12L));
	}

	internal static unsafe HexNum* HexNumInit(HexNum* a, long v)
	{
		// Writes the base-16 digits of v into the HexNum's own storage with a 64-byte limit, which
		// is why HexNumGetText can return the same address as the text. For example, 255 becomes
		// "ff".
		I64_to_A(v, (sbyte*)a, 64, 16);
		return a;
	}

	internal static unsafe sbyte* HexNumGetText(HexNum* a)
	{
		return (sbyte*)a;
	}

	internal static unsafe long time(long* _Time)
	{
		// Forwards to the 64-bit CRT _time64, so the value is a 64-bit time_t.
		return _time64(_Time);
	}

	/// <summary>
	/// The layout is a 16-bit year at offset 0 followed by one byte each for month, day, hour,
	/// minute and second at offsets 2 to 6. An all-zero date fails IsFileDateDayValid because its
	/// year is 0 and its month is 0.
	/// </summary>
	internal static unsafe dtsFileDate* InitFileDate(dtsFileDate* a)
	{
		*(short*)a = 0;
		*(sbyte*)((byte*)a + 2L) = 0;
		*(sbyte*)((byte*)a + 3L) = 0;
		*(sbyte*)((byte*)a + 4L) = 0;
		*(sbyte*)((byte*)a + 5L) = 0;
		*(sbyte*)((byte*)a + 6L) = 0;
		return a;
	}

	/// <summary>
	/// Uses the same seven-byte layout as InitFileDate, applied to the DFileDate type.
	/// </summary>
	internal static unsafe DFileDate* FileDateInit(DFileDate* a)
	{
		*(short*)a = 0;
		*(sbyte*)((byte*)a + 2L) = 0;
		*(sbyte*)((byte*)a + 3L) = 0;
		*(sbyte*)((byte*)a + 4L) = 0;
		*(sbyte*)((byte*)a + 5L) = 0;
		*(sbyte*)((byte*)a + 6L) = 0;
		return a;
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	internal static unsafe bool IsFileDateTimeValid(dtsFileDate* a)
	{
		sbyte hour = *(sbyte*)((byte*)a + 4L);
		if (hour >= 0 && hour < 24)
		{
			sbyte minute = *(sbyte*)((byte*)a + 5L);
			if (minute >= 0 && minute < 60)
			{
				sbyte second = *(sbyte*)((byte*)a + 6L);
				return second >= 0 && second < 60;
			}
		}
		return false;
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	internal static unsafe bool IsFileDateDayValid(dtsFileDate* a)
	{
		// The year is read as unsigned 16 bits, so a stored negative value reads as more than 4000
		// and fails.
		ushort year = *(ushort*)a;
		// The year must lie strictly between 1000 and 4000 and the month between 1 and 12; the
		// day is not checked against the month's length.
		if (year > 1000u && year < 4000u)
		{
			sbyte month = *(sbyte*)((byte*)a + 2L);
			if (month >= 1 && month <= 12)
			{
				sbyte day = *(sbyte*)((byte*)a + 3L);
				return day >= 1 && day <= 31;
			}
		}
		return false;
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	internal static unsafe bool IsFileDateValid(dtsFileDate* a)
	{
		// The time fields are checked before the date fields, and both must pass.
		return IsFileDateTimeValid(a) && IsFileDateDayValid(a);
	}

	internal static unsafe int gmtime_s(tm* _Tm, long* _Time)
	{
		// Forwards to the 64-bit CRT _gmtime64_s and returns its error code, which is 0 on
		// success.
		return _gmtime64_s(_Tm, _Time);
	}

	internal static unsafe void WStringFromUiStringDestroy(DWStringFromUiString* a)
	{
		// The record starts with a DWString, so freeing it as one releases its text.
		WStringFree((DWString*)a);
	}

	internal static unsafe char* WStringGetText(DWString* a)
	{
		return (char*)(*(int*)a);
	}

	internal static unsafe DString* StringInitCopy(DString* a, DString* ds)
	{
		// Copies by the source's length at offset 4 rather than by its terminator, using the text
		// pointer at offset 12.
		StringAssignBytes(a, (sbyte*)(*(int*)((byte*)ds + 12L)), *(int*)((byte*)ds + 4L));
		return a;
	}

	internal static unsafe DInputStreamBase* InputStreamFromData(void* pData)
	{
		// Accepts the pointer as an input stream only when the int at offset 48 matches a fixed
		// marker value; any other pointer, including null, gives null.
		if (pData != null && *(int*)((byte*)pData + 48L) == 2004313702L)
		{
			return (DInputStreamBase*)pData;
		}
		return null;
	}

	internal static unsafe void InputStreamSetError(DInputStreamBase* a, int code, sbyte* msg)
	{
		*(int*)((byte*)a + 1836L) = code;
		StringAssign((DString*)((byte*)a + 1840L), msg);
	}

	internal static unsafe void InputStreamFillRecord(DInputStreamBase* a, dtsInputStream* dest)
	{
		*(int*)((byte*)dest + 26L) = (int)a;
		*(int*)((byte*)dest + 30L) = rn;
		*(int*)((byte*)dest + 94L) = rg;
		*(int*)((byte*)dest + 38L) = rh;
		*(int*)((byte*)dest + 78L) = rf;
		*(int*)((byte*)dest + 34L) = re;
		dtsFileInfo* fileInfo = (dtsFileInfo*)((byte*)a + 52L);
		*(int*)dest = (int)fileInfo;
		*(int*)((byte*)dest + 42L) = (int)((nint)a + 564L);
		// The text pointer at offset 1828 is passed on only when IsBlank returns 0; otherwise the
		// slot gets 0.
		if (IsBlank((sbyte*)(*(int*)((byte*)a + 1828L))) == 0)
		{
			*(int*)((byte*)dest + 4L) = *(int*)((byte*)a + 1828L);
		}
		else
		{
			*(int*)((byte*)dest + 4L) = 0;
		}
		// A nonzero 64-bit size takes precedence. For example, a 64-bit field of 0 with a 32-bit
		// field of 5000 gives a size of 5000.
		long size64 = *(long*)((byte*)fileInfo + 1606L);
		long size;
		if (size64 != 0L)
		{
			size = size64;
		}
		else
		{
			size = *(int*)((byte*)fileInfo + 1024L);
		}
		SetInputStreamSize(dest, size);
		// Each date is seven bytes, which is why the two targets sit at offsets 12 and 19.
		CopyFileDate((dtsFileDate*)((byte*)dest + 12L), (dtsFileDate*)((byte*)a + 1080L));
		CopyFileDate((dtsFileDate*)((byte*)dest + 19L), (dtsFileDate*)((byte*)a + 1087L));
		*(int*)((byte*)dest + 46L) = (int)StringSetGetPacked((DStringSet*)((byte*)a + 4L));
		*(int*)((byte*)dest + 62L) = *(int*)((byte*)a + 1836L);
		*(int*)((byte*)dest + 58L) = *(int*)((byte*)a + 1852L);
		*(int*)((byte*)dest + 50L) = *(int*)((byte*)a + 1860L);
	}

	internal static unsafe void MemoryStreamRemove(DMemoryInputStream* a, int offset, int bytes)
	{
		// The used-byte count is at offset 1884, and the data pointer at 1872 is the buffer's
		// pointer field. The read position at 1880 is not adjusted here.
		int used = *(int*)((byte*)a + 1884L);
		if (offset < used)
		{
			// A range running past the end truncates the data to offset. For example, with 10
			// bytes used, an offset of 8 and 5 bytes, the count becomes 8.
			if (offset + bytes > used)
			{
				*(int*)((byte*)a + 1884L) = offset;
			}
			else
			{
				// Shifts the tail down over the removed range with memmove, which allows overlap.
				// For example, with 10 bytes used, an offset of 2 and 3 bytes, bytes 5 to 9 move
				// to 2 to 6 and the count becomes 7.
				int start = *(int*)((byte*)a + 1872L) + offset;
				memmove((void*)start, (void*)(start + bytes), (uint)(used - offset - bytes));
				*(int*)((byte*)a + 1884L) = *(int*)((byte*)a + 1884L) - bytes;
			}
		}
	}

	internal static unsafe void MemoryStreamSetData(DMemoryInputStream* a, void* pData, int bytes)
	{
		// The previous buffer is freed first. pData is then adopted without a copy, with the byte
		// at offset 8 (the flag ByteBufferSetData fills from shouldDelete) set to 0, so the caller
		// must keep pData alive.
		ByteBuffer* buffer = (ByteBuffer*)((byte*)a + 1868L);
		ByteBufferFree(buffer);
		*(int*)((byte*)buffer + 4L) = (int)pData;
		*(int*)buffer = bytes;
		*(sbyte*)((byte*)buffer + 8L) = 0;
		MemoryStreamSetSize(a, bytes);
	}

	internal static unsafe DMemoryInputStream* MemoryStreamClone(DMemoryInputStream* a)
	{
		DMemoryInputStream* clone;
		// The clone is allocated as a raw 1888-byte block and built in place; the caller owns the
		// returned stream.
		DMemoryInputStream* block = (DMemoryInputStream*) @new(1888u);
		bool constructed = false;
		try
		{
			if (block != null)
			{
				clone = MemoryStreamInit(block);
			}
			else
			{
				clone = null;
			}
			constructed = true;
		}
		finally
		{
			// Frees the raw block only if MemoryStreamInit threw before construction was flagged complete.
			if (!constructed)
			{
				delete(block);
			}
		}
		// Copies the file info, the error code, the two strings and the used bytes. The read
		// position at 1880 is not taken from the source.
		CopyFileInfo((dtsFileInfo*)((byte*)clone + 52L), (dtsFileInfo*)((byte*)a + 52L));
		*(int*)((byte*)clone + 1836L) = *(int*)((byte*)a + 1836L);
		StringAssign((DString*)((byte*)clone + 1840L), (DString*)((byte*)a + 1840L));
		StringAssign((DString*)((byte*)clone + 1816L), (DString*)((byte*)a + 1816L));
		ByteBufferAllocate((ByteBuffer*)((byte*)clone + 1868L), *(int*)((byte*)a + 1884L));
		MemoryStreamAppend(clone, (sbyte*)(*(int*)((byte*)a + 1872L)), *(int*)((byte*)a + 1884L));
		return clone;
	}

	internal static unsafe int MemoryStreamRead(DMemoryInputStream* a, void* dest, int bytes)
	{
		int position = *(int*)((byte*)a + 1880L);
		int used = *(int*)((byte*)a + 1884L);
		// Clamps the request to the bytes left. For example, at position 8 with 10 bytes used, a
		// request for 5 copies 2 and leaves the position at 10.
		if (position + bytes >= used)
		{
			bytes = used - position;
		}
		// When nothing is left, no bytes are copied and the returned count is 0 or less; a
		// position past the end is moved back to the used count.
		if (bytes > 0)
		{
			memmove(dest, (void*)(*(int*)((byte*)a + 1872L) + position), (uint)bytes);
		}
		*(int*)((byte*)a + 1880L) = *(int*)((byte*)a + 1880L) + bytes;
		return bytes;
	}

	internal static unsafe void MemoryStreamSeek(DMemoryInputStream* a, long where)
	{
		*(int*)((byte*)a + 1880L) = (int)where;
	}

	internal static unsafe void FileStreamSeek(DFileInputStream* a, long where)
	{
		*(long*)((byte*)a + 2008L) = where;
	}

	internal static unsafe DDataSourceBase* DataSourceFromData(void* pData)
	{
		// Recognises a data source by a fixed marker value in the int at offset 4; any other
		// pointer, including null, gives null.
		if (pData != null && *(int*)((byte*)pData + 4L) == 33686018L)
		{
			return (DDataSourceBase*)pData;
		}
		return null;
	}

	internal static unsafe void DataSource2FillRecord(DDataSourceBase2* a, dtsDataSource* dest)
	{
		// The base fields are filled first, then the three extra slots at offsets 32, 36 and 40.
		DataSourceFillRecord((DDataSourceBase*)a, dest);
		*(int*)((byte*)dest + 32L) = rk;
		*(int*)((byte*)dest + 36L) = rl;
		*(int*)((byte*)dest + 40L) = rm;
	}

	internal static unsafe DDataSourceBase2* DataSource2FromData(void* pData)
	{
		// Requires both the base marker at offset 4 and a second marker at offset 224, so every
		// pointer accepted here also passes DataSourceFromData.
		if (pData != null && *(int*)((byte*)pData + 4L) == 33686018L && *(int*)((byte*)pData + 224L) == 50529027L)
		{
			return (DDataSourceBase2*)pData;
		}
		return null;
	}

	internal static unsafe void DataSourceFileInfoCopyFrom(DDataSourceFileInfo* a, dtsDataSourceFileInfo* other)
	{
		// After the flat copy, the two string properties at offsets 76 and 108 are set again from
		// the text pointers at offsets 4 and 20 of the source and marked as assigned.
		CopyDataSourceFileInfo((dtsDataSourceFileInfo*)a, other);
		DDataSourceFileInfo* ptr = (DDataSourceFileInfo*)((byte*)a + 76L);
		StringPropertySetText((DStringProperty*)ptr, (sbyte*)(*(int*)((byte*)other + 4L)));
		StringPropertyMarkAssigned((DStringProperty*)ptr);
		DDataSourceFileInfo* ptr2 = (DDataSourceFileInfo*)((byte*)a + 108L);
		StringPropertySetText((DStringProperty*)ptr2, (sbyte*)(*(int*)((byte*)other + 20L)));
		StringPropertyMarkAssigned((DStringProperty*)ptr2);
	}

	internal static unsafe void DataSourceFileInfoCopyFromStream(DDataSourceFileInfo* a, dtsInputStream* stream)
	{
		DStringProperty* name = (DStringProperty*)((byte*)a + 76L);
		StringPropertySetText(name, (sbyte*)(*(int*)((byte*)stream + 0L)));
		StringPropertyMarkAssigned(name);
		// The stream's seven-byte dates at offsets 12 and 19 go to offsets 24 and 31 of the
		// target.
		CopyFileDate((dtsFileDate*)((byte*)a + 24L), (dtsFileDate*)((byte*)stream + 12L));
		CopyFileDate((dtsFileDate*)((byte*)a + 31L), (dtsFileDate*)((byte*)stream + 19L));
		long size64 = *(long*)((byte*)stream + 86L);
		long size;
		// Uses the same rule as GetInputStreamSize: a positive 64-bit size wins, and otherwise the
		// 32-bit size at offset 8 is used.
		if (size64 > 0L)
		{
			size = size64;
		}
		else
		{
			size = *(int*)((byte*)stream + 8L);
		}
		*(long*)((byte*)a + 8L) = size;
	}

	/// <summary>
	/// A ByteBuffer holds its count at offset 0, its data pointer at offset 4 and a flag byte at
	/// offset 8. All three are zeroed before any allocation, and a size of zero or less leaves the
	/// buffer empty.
	/// </summary>
	internal static unsafe ByteBuffer* ByteBufferInit(ByteBuffer* a, int aSize)
	{
		*(int*)a = 0;
		*(int*)((byte*)a + 4L) = 0;
		*(sbyte*)((byte*)a + 8L) = 0;
		if (aSize > 0)
		{
			ByteBufferAllocate(a, aSize);
		}
		return a;
	}

	internal static unsafe void ByteBufferDestroy(ByteBuffer* a)
	{
		ByteBufferFree(a);
	}

	internal static unsafe void ByteBufferSetData(ByteBuffer* a, sbyte* pData, int aCount, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool shouldDelete)
	{
		// Releases the current data, then adopts pData as it is; shouldDelete goes into the flag
		// byte at offset 8.
		ByteBufferFree(a);
		*(int*)((byte*)a + 4L) = (int)pData;
		*(int*)a = aCount;
		*(bool*)((byte*)a + 8L) = shouldDelete;
	}

	internal static unsafe FileStreamPtr* FileStreamPtrInit(FileStreamPtr* a, DFileInputStream* p)
	{
		*(sbyte*)((byte*)a + 4L) = 0;
		*(int*)a = 0;
		// The fields are zeroed before FileStreamPtrFree runs, so that call sees an empty pointer.
		// The ownership byte at offset 4 is then 1 exactly when p is not null.
		FileStreamPtrFree(a);
		*(int*)a = (int)p;
		int owns;
		if ((long)p == 0L)
		{
			owns = 0;
		}
		else
		{
			owns = 1;
		}
		*(sbyte*)((byte*)a + 4L) = (sbyte)owns;
		return a;
	}

	internal static unsafe void FileStreamPtrDestroy(FileStreamPtr* a)
	{
		FileStreamPtrFree(a);
	}

	internal static unsafe DFileInputStream* FileStreamPtrRelease(FileStreamPtr* a)
	{
		// Hands the stream to the caller and clears both fields, so a later FileStreamPtrDestroy
		// leaves the stream alone.
		int stream = *(int*)a;
		*(int*)a = 0;
		*(sbyte*)((byte*)a + 4L) = 0;
		return (DFileInputStream*)stream;
	}

	internal static unsafe MemoryStreamPtr* MemoryStreamPtrInit(MemoryStreamPtr* a, DMemoryInputStream* p)
	{
		*(sbyte*)((byte*)a + 4L) = 0;
		*(int*)a = 0;
		// Follows the same order as FileStreamPtrInit: clear the fields, call the free, then take
		// p and set the ownership byte to 1 when p is not null.
		MemoryStreamPtrFree(a);
		*(int*)a = (int)p;
		int owns;
		if ((long)p == 0L)
		{
			owns = 0;
		}
		else
		{
			owns = 1;
		}
		*(sbyte*)((byte*)a + 4L) = (sbyte)owns;
		return a;
	}

	internal static unsafe void MemoryStreamPtrDestroy(MemoryStreamPtr* a)
	{
		MemoryStreamPtrFree(a);
	}

	internal static unsafe DMemoryInputStream* MemoryStreamPtrRelease(MemoryStreamPtr* a)
	{
		// Clears the pointer and the ownership byte, so the caller becomes responsible for the
		// stream.
		int stream = *(int*)a;
		*(int*)a = 0;
		*(sbyte*)((byte*)a + 4L) = 0;
		return (DMemoryInputStream*)stream;
	}

	/// <summary>
	/// Drops the pointer, count and flag without releasing any memory, unlike ByteBufferDestroy and
	/// ByteBufferSetData.
	/// </summary>
	internal static unsafe void ByteBufferClear(ByteBuffer* a)
	{
		*(int*)a = 0;
		*(int*)((byte*)a + 4L) = 0;
		*(sbyte*)((byte*)a + 8L) = 0;
	}

	internal static unsafe void FileStreamPtrClear(FileStreamPtr* a)
	{
		*(sbyte*)((byte*)a + 4L) = 0;
		*(int*)a = 0;
	}

	internal static unsafe void MemoryStreamPtrClear(MemoryStreamPtr* a)
	{
		*(sbyte*)((byte*)a + 4L) = 0;
		*(int*)a = 0;
	}

	/// <summary>
	/// The body is empty, so destroying a data source frees nothing here.
	/// </summary>
	internal static unsafe void DataSourceDestroy(DDataSourceBase* a)
	{
	}

	internal static unsafe long FileStreamTell(DFileInputStream* a)
	{
		return *(long*)((byte*)a + 2008L);
	}

	internal static unsafe long MemoryStreamTell(DMemoryInputStream* a)
	{
		// The position is stored as a 32-bit int and widened to long.
		return *(int*)((byte*)a + 1880L);
	}

	internal static unsafe long GetInputStreamSize(dtsInputStream* a)
	{
		// A positive 64-bit size wins. For example, a 64-bit field of 0 with a 32-bit field of
		// 1200 gives a size of 1200.
		long size64 = *(long*)((byte*)a + 86L);
		if (size64 > 0L)
		{
			return size64;
		}
		return *(int*)((byte*)a + 8L);
	}

	internal static unsafe void StringPropertySet(DStringProperty* a, sbyte* s)
	{
		// Sets the text without marking the property as assigned, which is what
		// StringPropertyAssign adds.
		StringPropertySetText(a, s);
	}

	internal static unsafe DStringProperty* StringPropertyAssign(DStringProperty* a, sbyte* other)
	{
		StringPropertySetText(a, other);
		StringPropertyMarkAssigned(a);
		return a;
	}

	internal static unsafe void InputStreamGetFileInfo(DInputStreamBase* a, dtsFileInfo* info)
	{
		CopyFileInfo(info, (dtsFileInfo*)((byte*)a + 52L));
	}

	internal static unsafe int MemoryStreamGetSize(DMemoryInputStream* a)
	{
		return *(int*)((byte*)a + 1884L);
	}

	internal static unsafe sbyte* StringSetPropertyGetPacked(DStringSetProperty* a)
	{
		return StringSetGetPacked((DStringSet*)a);
	}

	internal static unsafe int AnsiToUnicode(char* dest, sbyte* aSource, int buffSize)
	{
		// Each byte is zero-extended into one UTF-16 unit. At most buffSize-1 units are written,
		// and a terminator follows when buffSize is positive. For example, "abc" with a buffSize
		// of 3 writes 'a', 'b' and a terminator and returns 2.
		int count = 0;
		byte* source = (byte*)aSource;
		if (*aSource != 0)
		{
			while (buffSize > 1)
			{
				*(short*)dest = (short)(*source);
				dest = dest + 1;
				source++;
				buffSize--;
				count++;
				if (*source == 0)
				{
					break;
				}
			}
		}
		if (buffSize > 0)
		{
			*(short*)dest = 0;
		}
		return count;
	}

	internal static unsafe int UnicodeToAnsi(sbyte* aDest, char* source, int buffSize)
	{
		// Each UTF-16 unit keeps only its low byte, so U+0141 becomes 0x41. The counting and
		// termination follow AnsiToUnicode.
		int count = 0;
		byte* dest = (byte*)aDest;
		ushort c = *(ushort*)source;
		if (c != 0)
		{
			while (buffSize > 1)
			{
				*(sbyte*)dest = (sbyte)c;
				dest++;
				source = source + 1;
				buffSize--;
				count++;
				c = *(ushort*)source;
				if (c == 0)
				{
					break;
				}
			}
		}
		if (buffSize > 0)
		{
			*(sbyte*)dest = 0;
		}
		return count;
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	internal static unsafe bool I32_to_A(int v, sbyte* buf, int bufSize, int radix)
	{
		*buf = 0;
		return _itoa_s(v, buf, (uint)bufSize, radix) == 0;
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	internal static unsafe bool U32_to_A(uint v, sbyte* buf, int bufSize, int radix)
	{
		*buf = 0;
		return _ultoa_s(v, buf, (uint)bufSize, radix) == 0;
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	internal static unsafe bool U64_to_A(ulong v, sbyte* buf, int bufSize, int radix)
	{
		*buf = 0;
		return _ui64toa_s(v, buf, (uint)bufSize, radix) == 0;
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	internal static unsafe bool I64_to_A(long v, sbyte* buf, int bufSize, int radix)
	{
		*buf = 0;
		return _i64toa_s(v, buf, (uint)bufSize, radix) == 0;
	}

	internal static unsafe sbyte* stristr(sbyte* s, sbyte* sub)
	{
		// Performs a case-insensitive search with _strnicmp at each start position. A null or
		// empty input on either side gives null. For example, "Hello World" with "WORLD" returns a
		// pointer to index 6.
		if (sub != null && *sub != 0 && s != null && *s != 0)
		{
			sbyte* end = sub;
			do
			{
				end++;
			}
			while (*end != 0);
			int length = (int)(end - sub);
			do
			{
				if (_strnicmp(s, sub, (uint)length) == 0)
				{
					return s;
				}
				s++;
			}
			while (*s != 0);
		}
		return null;
	}

	internal static unsafe sbyte* strrstr(sbyte* text, sbyte* sub)
	{
		// Returns the last case-sensitive match by starting at the text's end minus the pattern
		// length and stepping backwards. For example, "abcabc" with "bc" returns text+4, and a
		// pattern longer than the text returns null.
		if (sub == null || *sub == 0 || text == null || *text == 0)
		{
			return null;
		}
		sbyte* end = sub;
		do
		{
			end++;
		}
		while (*end != 0);
		int length = (int)(end - sub);
		end = text;
		do
		{
			end++;
		}
		while (*end != 0);
		sbyte* start = end - length;
		if (start >= text)
		{
			do
			{
				if (strncmp(start, sub, (uint)length) == 0)
				{
					return start;
				}
				start--;
			}
			while (start >= text);
		}
		return null;
	}

	internal static unsafe int wcsIsBlank(char* p)
	{
		// Returns 1 for null, for an empty string and for text made only of spaces and the
		// controls 9 to 13; any other unit returns 0.
		if (p == null)
		{
			return 1;
		}
		ushort unit = *(ushort*)p;
		while (unit != 0)
		{
			char c = (char)unit;
			if (c > ' ')
			{
				return 0;
			}
			if (c != ' ' && (c < '\t' || c > '\r'))
			{
				return 0;
			}
			p = p + 1;
			unit = *(ushort*)p;
		}
		return 1;
	}

	internal static unsafe void wcsmove(char* dest, char* source, int cch)
	{
		// cch counts characters, so it is doubled to get the byte count for memmove.
		memmove(dest, source, (uint)(cch << 1));
	}

	internal static unsafe std.dm* ToStdString(std.dm* @out, DString* s)
	{
		// Passes only the text pointer, so the copy stops at the first zero byte.
		StdStringAssign(@out, (sbyte*)(*(int*)((byte*)s + 12L)));
		return @out;
	}

	internal static unsafe std.dm* ToStdString(std.dm* @out, DWString* ws)
	{
		// Copies by the stored length times two bytes rather than by terminator.
		StdStringAssignBytes(@out, (char*)(*(int*)ws), (uint)(*(int*)((byte*)ws + 4L) << 1));
		return @out;
	}

	internal static unsafe void StringAllocate(DString* a, int aSize)
	{
		// The old buffer is freed and the capacity zeroed before malloc reserves aSize+1 bytes for
		// the terminator. If malloc fails, the text pointer is null and the capacity stays 0; the
		// length at offset 4 is not touched.
		StringFreeBuffer(a);
		*(int*)((byte*)a + 8L) = 0;
		void* buffer = malloc((uint)(aSize + 1));
		*(int*)((byte*)a + 12L) = (int)buffer;
		if (buffer != null)
		{
			*(sbyte*)((byte*)a + 16L) = 1;
			*(sbyte*)buffer = 0;
			*(int*)((byte*)a + 8L) = aSize;
		}
	}

	internal static int WorstCaseBufferSize(int wchars)
	{
		// Allows 5 bytes per wide character plus 12, so 10 characters give 62.
		return wchars * 5 + 12;
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	internal static unsafe bool IsAsciiText(sbyte* s, int len)
	{
		// A negative len means the length is measured up to the terminator.
		if (len < 0)
		{
			sbyte* end = s;
			if (*s != 0)
			{
				do
				{
					end++;
				}
				while (*end != 0);
			}
			len = (int)(end - s);
		}
		byte* p = (byte*)s;
		int i = 0;
		// Only bytes 9 to 127 pass, so tab, LF and CR are accepted while bytes 0 to 8 and any byte
		// above 127 fail. A len of 0 returns true.
		while (i < len)
		{
			byte b = *p;
			p++;
			if (b > 127)
			{
				return false;
			}
			if (b < 9)
			{
				return false;
			}
			i++;
		}
		return true;
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	internal static unsafe bool StringStartsWithNoCase(DString* a, sbyte* s, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool bSkipSpaces)
	{
		sbyte* text = (sbyte*)(*(int*)((byte*)a + 12L));
		// When asked, leading spaces and the controls 9 to 13 are skipped before comparing.
		if (bSkipSpaces)
		{
			sbyte c = *text;
			while (c != 0)
			{
				if (c > 32)
				{
					break;
				}
				if (c != 32 && (c < 9 || c > 13))
				{
					break;
				}
				text++;
				c = *text;
			}
		}
		sbyte* end = s;
		if (*s != 0)
		{
			do
			{
				end++;
			}
			while (*end != 0);
		}
		int length = (int)(end - s);
		// Compares only as many bytes as s has, case-insensitively, so an empty s always matches.
		return _strnicmp(text, s, (uint)length) == 0;
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	internal static unsafe bool wcsEndsWith(char* s, char* toFind)
	{
		char* findEnd = toFind;
		ushort first = *(ushort*)toFind;
		if (first != 0)
		{
			do
			{
				findEnd = findEnd + 1;
			}
			while (*(short*)findEnd != 0);
		}
		// Aligns toFind with the tail of s. For example, "file.txt" with ".txt" starts comparing
		// at s+4, and success means the terminators are reached together. An empty toFind gives
		// true.
		int findLength = (int)(findEnd - toFind);
		char* end = s;
		if (*(short*)s != 0)
		{
			do
			{
				end = end + 1;
			}
			while (*(short*)end != 0);
		}
		int length = (int)(end - s);
		if (findLength > length)
		{
			return false;
		}
		char* q = toFind;
		char* p = s + (length - findLength);
		while (*p == *q)
		{
			if (*p == '\0')
			{
				return true;
			}
			q = q + 1;
			p = p + 1;
		}
		return false;
	}

	internal static unsafe void StringToUnicode(DString* a, char* dest, int maxLen)
	{
		// Passes the length plus one so that the terminator is decoded too.
		dtssUtf8Decode(dest, maxLen, (sbyte*)(*(int*)((byte*)a + 12L)), *(int*)((byte*)a + 4L) + 1, 0);
	}

	internal static unsafe char* StringToUnicode(DString* a)
	{
		uint count = (uint)(*(int*)((byte*)a + 4L) + 1);
		uint bytes;
		// Reserves two bytes per unit including the terminator. A count above int.MaxValue
		// requests uint.MaxValue bytes instead of letting the size wrap. The caller owns the
		// malloc buffer.
		if (count <= 2147483647u)
		{
			bytes = count << 1;
		}
		else
		{
			bytes = uint.MaxValue;
		}
		char* buffer = (char*)malloc(bytes);
		int length = *(int*)((byte*)a + 4L) + 1;
		dtssUtf8Decode(buffer, length, (sbyte*)(*(int*)((byte*)a + 12L)), length, 0);
		return buffer;
	}

	internal static unsafe DString* StringAssign(DString* a, DString* other)
	{
		// Comparing text pointers skips the copy when both strings share one buffer, which
		// includes assigning a string to itself.
		if (*(int*)((byte*)a + 12L) != *(int*)((byte*)other + 12L))
		{
			StringCopy(a, other);
		}
		return a;
	}

	internal static unsafe void StringToUpper(DString* a)
	{
		// The buffer size given to _strupr_s is the capacity at offset 8 plus the terminator byte.
		_strupr_s((sbyte*)(*(int*)((byte*)a + 12L)), (uint)(*(int*)((byte*)a + 8L) + 1));
	}

	internal static unsafe void StringToLower(DString* a)
	{
		// An empty string is left as it is; otherwise the size passed is the capacity plus one.
		if (*(int*)((byte*)a + 4L) > 0)
		{
			_strlwr_s((sbyte*)(*(int*)((byte*)a + 12L)), (uint)(*(int*)((byte*)a + 8L) + 1));
		}
	}

	internal static unsafe int StringFindNoCase(DString* a, sbyte* s, int offset)
	{
		if (s == null)
		{
			return -1;
		}
		sbyte* end = s;
		if (*s != 0)
		{
			do
			{
				end++;
			}
			while (*end != 0);
		}
		int length = (int)(end - s);
		if (length == 0)
		{
			return -1;
		}
		// Tries each start from offset up to the length minus the pattern length. For example,
		// "abcABC" with "abc" from offset 1 returns 3.
		for (int i = offset; i <= *(int*)((byte*)a + 4L) - length; i++)
		{
			if (_strnicmp(s, (sbyte*)(*(int*)((byte*)a + 12L)) + i, (uint)length) == 0)
			{
				return i;
			}
		}
		return -1;
	}

	internal static unsafe int StringFind(DString* a, sbyte c)
	{
		// A zero character is rejected because strchr would otherwise find the terminator.
		if (c == 0)
		{
			return -1;
		}
		sbyte* found = strchr((sbyte*)(*(int*)((byte*)a + 12L)), c);
		if (found != null)
		{
			return (int)(found - *(int*)((byte*)a + 12L));
		}
		return -1;
	}

	internal static unsafe int StringFind(DString* a, sbyte* s, int offset)
	{
		if (s == null)
		{
			return -1;
		}
		sbyte* end = s;
		if (*s != 0)
		{
			do
			{
				end++;
			}
			while (*end != 0);
		}
		int length = (int)(end - s);
		if (length == 0)
		{
			return -1;
		}
		// Uses the same scan as StringFindNoCase but compares case-sensitively with strncmp.
		for (int i = offset; i <= *(int*)((byte*)a + 4L) - length; i++)
		{
			if (strncmp(s, (sbyte*)(*(int*)((byte*)a + 12L)) + i, (uint)length) == 0)
			{
				return i;
			}
		}
		return -1;
	}

	internal static unsafe int StringFindLast(DString* a, sbyte* s)
	{
		// Converts strrstr's pointer into an index, or gives -1 when there is no match.
		sbyte* found = strrstr((sbyte*)(*(int*)((byte*)a + 12L)), s);
		if (found != null)
		{
			return (int)(found - *(int*)((byte*)a + 12L));
		}
		return -1;
	}

	internal static unsafe void StringTruncateAtText(DString* a, sbyte* s)
	{
		// Cuts the string at the first occurrence of s. For example, "name.tmp.bak" with ".tmp"
		// keeps "name".
		sbyte* found = strstr((sbyte*)(*(int*)((byte*)a + 12L)), s);
		if (found != null)
		{
			StringTruncate(a, (int)(found - *(int*)((byte*)a + 12L)));
		}
	}

	internal static unsafe void StringTruncateAtChar(DString* a, sbyte ch)
	{
		// Cuts the string at the first ch; a missing ch leaves it unchanged.
		sbyte* found = strchr((sbyte*)(*(int*)((byte*)a + 12L)), ch);
		if (found != null)
		{
			StringTruncate(a, (int)(found - *(int*)((byte*)a + 12L)));
		}
	}

	[return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
	internal static unsafe bool StartsWithNoBreakSpace(sbyte* s)
	{
		// The bytes 0xC2 0xA0 are the UTF-8 encoding of U+00A0, the no-break space; the second
		// byte is read only when the first one matches.
		return (byte)(*s) == 194 && (byte)(*(sbyte*)((byte*)s + 1L)) == 160;
	}
}
