/*
 * Declares RuntimeGuard, whose constructor passes each new instance to InitializeInstance;
 * NoInlining keeps Initialize, the constructor and the static constructor from being inlined into
 * callers.
 */
using System.Diagnostics.CodeAnalysis;
#region using [...] for code under test
using System.Runtime.CompilerServices;
#endregion

namespace RuntimeSupport
{
	internal partial class RuntimeGuard
	{
		private static bool tampered;
		
		[MethodImpl(MethodImplOptions.NoInlining)]
		internal static void Initialize()
		{
		}	
		
		[MethodImpl(MethodImplOptions.NoInlining)]
		public RuntimeGuard () { InitializeInstance (this); }

		[MethodImpl(MethodImplOptions.NoInlining)]
		static RuntimeGuard ()
		{
		}
	}
}
