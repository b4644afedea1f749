/*
 * Looks up a contact's relationships (associations) in the framework held by the library passed to
 * the constructor, and filters them by the association's Role field. Every method asks for an
 * association manager for the contact paired with itself and then lists that contact's
 * associations. The methods differ only in how a role matches: exact text, substring, or the name
 * as one part of a list joined with '+' or with '|'. Role comparisons are ordinal and
 * case-sensitive throughout.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using Act.Framework;
using Act.Framework.Associations;
using Act.Framework.Contacts;

namespace IxviVex {
	public class Relationships {
		#region fields
		private readonly ActLibrary al;
		#endregion fields

		#region ctor
		[MethodImpl(MethodImplOptions.NoInlining)]
		public Relationships(ActLibrary actLibrary) {
			this.al=actLibrary;
		}
		#endregion ctor

		#region methods
		/// <summary>
		/// Returns true as soon as one association's role equals _Role exactly, for example
		/// "Manager" does not match "manager".
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public bool relationshipExists(Act.Framework.Contacts.Contact _Contact,string _Role) {
			AssociationManager am;
			Association[] associations;
			bool relationshipFound;

			relationshipFound=false;
			am=al.actfwk.Associations.GetAssociationManager(_Contact,_Contact);
			associations=am.GetAssociations(_Contact);
			foreach (Association association in associations) {
				// The as cast turns a non-string role into null, which matches only when _Role is
				// also null.
				string myRole=association.Fields[StandardField.Role] as string;
				// The assignment inside the condition stores each comparison result, so the flag
				// is false after a full loop with no match.
				if (relationshipFound=((_Role == myRole))) {
					relationshipFound=true;
					break;
				}
			}
			return relationshipFound;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		public Association[] getRelatedContacts(Act.Framework.Contacts.Contact _Contact) {
			AssociationManager am;
			Association[] associations;

			am=al.actfwk.Associations.GetAssociationManager(_Contact,_Contact);
			associations=am.GetAssociations(_Contact);
			return associations;
		}
		/// <summary>
		/// Returns the other side of the first association whose role contains _Role2 as a
		/// substring, or null if none does.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public Act.Framework.Contacts.Contact getRelatedContact(Act.Framework.Contacts.Contact _Contact,string _Role2) {
			AssociationManager am;
			Association[] associations;
			Act.Framework.Contacts.Contact otherContact;

			otherContact=null;
			am=al.actfwk.Associations.GetAssociationManager(_Contact,_Contact);
			associations=am.GetAssociations(_Contact);
			for (int index=0,loopTo=associations.Length-1; index <= loopTo; index++) {
				var association=associations[index];
				try {
					// Substring matching means "Sales" also matches "Sales Lead"; an exception
					// while reading one association skips it and the loop continues.
					if (association.Fields[StandardField.Role]!=null && (association.Fields[StandardField.Role]).ToString().Contains(_Role2)) {
						// The as cast yields null when the other side is not a contact.
						otherContact=association.EntityTwo as Act.Framework.Contacts.Contact;
						break;
					}
				} catch {
				}
			}
			return otherContact;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		public List<Act.Framework.Contacts.Contact> getRelatedContacts(Act.Framework.Contacts.Contact _Contact,string _Role2) {
			var contactsWithRole=new List<Act.Framework.Contacts.Contact>();
			AssociationManager am=al.actfwk.Associations.GetAssociationManager(_Contact,_Contact);
			Association[] associations=am.GetAssociations(_Contact);
			foreach (Association association in associations) {
				// Matches the exact role or the name next to a '+' separator; "Buyer+Seller"
				// matches both "Buyer" (via "Buyer+") and "Seller" (via "+Seller").
				if (association.Fields[StandardField.Role]!=null && ((association.Fields[StandardField.Role]).ToString()==_Role2||((association.Fields[StandardField.Role]).ToString().Contains("+"+_Role2)||((association.Fields[StandardField.Role]).ToString().Contains(_Role2+"+")))))
					contactsWithRole.Add(association.EntityTwo as Act.Framework.Contacts.Contact);
			}
			return contactsWithRole;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		public List<Association> getRelationships(Act.Framework.Contacts.Contact _Contact,string _Role2) {
			var contactsWithRole=new List<Association>();
			AssociationManager am=al.actfwk.Associations.GetAssociationManager(_Contact,_Contact);
			Association[] associations=am.GetAssociations(_Contact);
			foreach (Association association in associations) {
				// Same rule as the list of contacts above but with '|' as the separator, and it
				// keeps the whole association rather than only its other side.
				if (association.Fields[StandardField.Role]!=null && ((association.Fields[StandardField.Role]).ToString()==_Role2||((association.Fields[StandardField.Role]).ToString().Contains("|"+_Role2)||((association.Fields[StandardField.Role]).ToString().Contains(_Role2+"|")))))
					contactsWithRole.Add(association);
			}
			return contactsWithRole;
		}
		#endregion methods
	}
}
