/*
 * Orders field descriptors by display name with the culture-sensitive string.CompareTo; a null
 * first descriptor or display name throws.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using Act.Framework.MutableEntities;
using Act.Shared;

namespace IxviVex {
	internal class SortFieldDescriptors : IComparer<MutableEntityFieldDescriptor> {
		[MethodImpl(MethodImplOptions.NoInlining)]
		public int Compare(MutableEntityFieldDescriptor x,MutableEntityFieldDescriptor y) {
			return x.DisplayName.CompareTo(y.DisplayName);
		}
	}
}
