/*
 * Compares characters for equality after lowering both with the current culture's rules, so 'A'
 * equals 'a'; any exception is swallowed and reported as unequal.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace IxviVex {
	internal class CaseInsensitiveComparer : IEqualityComparer<char> {
		[MethodImpl(MethodImplOptions.NoInlining)]
		public bool Equals(char x,char y) {
			try {
				return Char.ToLower(x) == Char.ToLower(y);
			} catch {
			}
			return false;
		} // End Equals

		[MethodImpl(MethodImplOptions.NoInlining)]
		public int GetHashCode(char obj) {
			return this.GetHashCode();
		}
	}
}
