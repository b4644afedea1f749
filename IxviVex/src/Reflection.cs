/*
 * Reads and writes fields and properties, and calls methods, on an object by name through
 * Type.InvokeMember, reaching non-public as well as public instance members. Each operation comes
 * in two forms: one looks the member up on the object's runtime type, the other on its immediate
 * base type. The base form matters because private members declared on a base class are not
 * visible through a lookup on the derived type. Every method is stateless and static, and a name
 * that cannot be resolved makes InvokeMember throw rather than return null.
 */
using System;
using System.Reflection;
using System.Runtime.CompilerServices;
using Act.Framework;
using Act.Framework.Reports;
using System.Windows.Forms;

namespace IxviVex { 
	public class Reflection {

		/// <summary>
		/// Creates an instance through a constructor whose parameter types exactly match
		/// argumentTypes, passing argumentValues in the same order.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static object invokeConstructor(Type objectType, Type[] argumentTypes, object[] argumentValues) {
			ConstructorInfo constructorInfo=null;
			object retVal;
			// Only NonPublic is requested, so a public constructor with the same signature is not
			// matched and the method returns null.
			constructorInfo=objectType.GetConstructor(BindingFlags.NonPublic|BindingFlags.Instance,null,argumentTypes,null);
			if (constructorInfo != null)
				retVal=constructorInfo.Invoke(argumentValues);
			else {
				ConstructorInfo[] constructors = objectType.GetConstructors();
				retVal=null;
			}
			return retVal;
		}
		/// <summary>
		/// Searches only the immediate base type, so private fields declared two or more levels up
		/// are not found here.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static object getBaseMember(object instance,string MemberName) {
			return instance.GetType().BaseType.InvokeMember(MemberName,(BindingFlags.NonPublic |
				BindingFlags.Public | BindingFlags.Instance | BindingFlags.GetField),
				null,instance,new object[0]);
		}
		/// <summary>
		/// Same base-type lookup as getBaseMember, but reads a property through its getter instead
		/// of a field.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static object getBaseProperty(object instance,string MemberName) {
			return instance.GetType().BaseType.InvokeMember(MemberName,(BindingFlags.NonPublic |
				BindingFlags.Public | BindingFlags.Instance | BindingFlags.GetProperty),
				null,instance,new object[0]);
		}
		/// <summary>
		/// Reads a field starting from the runtime type; public and protected fields inherited from
		/// base classes are found too, but private ones declared on a base need getBaseMember.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static object getMember(object instance,string MemberName) {
			return instance.GetType().InvokeMember(MemberName,(BindingFlags.NonPublic |
				BindingFlags.Public | BindingFlags.Instance | BindingFlags.FlattenHierarchy | BindingFlags.GetField),null,instance,new object[0]);
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static object getProperty(object instance,string PropertyName) {
			return instance.GetType().InvokeMember(PropertyName,(BindingFlags.NonPublic |
				BindingFlags.Public | BindingFlags.Instance | BindingFlags.GetProperty),null,instance,new object[0]);
		}
		/// <summary>
		/// The arguments array both supplies the values and selects the overload by their runtime
		/// types; an empty array matches a parameterless method.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static object invokeBaseMethod(object instance,string MemberName,object[] arguments) {
			return instance.GetType().BaseType.InvokeMember(MemberName,(BindingFlags.NonPublic |
				BindingFlags.Public | BindingFlags.Instance | BindingFlags.InvokeMethod),null,instance,arguments);
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static object invokeMethod(object instance,string MemberName,object[] arguments) {
			return instance.GetType().InvokeMember(MemberName,(BindingFlags.NonPublic |
				BindingFlags.Public | BindingFlags.Instance | BindingFlags.FlattenHierarchy |
				BindingFlags.InvokeMethod),null,instance,arguments);
		}
		/// <summary>
		/// The value is wrapped in a one-element array because InvokeMember takes field and
		/// property values as its argument list.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static object setMember(object instance,string MemberName,object value) {
			return instance.GetType().InvokeMember(MemberName,BindingFlags.NonPublic |
				BindingFlags.Public | BindingFlags.Instance | BindingFlags.FlattenHierarchy | BindingFlags.SetField,null,instance,new object[]{value});
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static object setBaseMember(object instance,string MemberName,object value) {
			return instance.GetType().BaseType.InvokeMember(MemberName,BindingFlags.NonPublic |
				BindingFlags.Public | BindingFlags.Instance | BindingFlags.SetField,null,instance,new object[]{value});
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static object setProperty(object instance,string PropertyName,object value) {
			return instance.GetType().InvokeMember(PropertyName,(BindingFlags.NonPublic |
				BindingFlags.Public | BindingFlags.Instance | BindingFlags.SetProperty),null,instance,new object[]{value});
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static object setBaseProperty(object instance,string MemberName,object value) {
			return instance.GetType().BaseType.InvokeMember(MemberName,(BindingFlags.NonPublic |
				BindingFlags.Public | BindingFlags.Instance | BindingFlags.SetProperty),null,instance,new object[]{value});
		}
	}
}
