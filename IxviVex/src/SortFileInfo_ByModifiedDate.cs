/*
 * Orders files by last write time in UTC, oldest first, with null entries sorting before any file
 * and two nulls counting as equal.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.IO;

namespace IxviVex {
	internal class SortFileInfo_ByModifiedDate : IComparer<FileInfo> {
		[MethodImpl(MethodImplOptions.NoInlining)]
		public int Compare(FileInfo x,FileInfo y) {
			int retVal=0;
			if (x == null && y == null)
				retVal=0;
			else if (x == null)
				retVal=-1;
			else if (y == null)
				retVal=1;
			else
				retVal=x.LastWriteTimeUtc.CompareTo(y.LastWriteTimeUtc);
			return retVal;
		} // End Compare
	}
}
