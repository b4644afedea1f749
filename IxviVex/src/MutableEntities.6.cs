/*
 * Finds user accessors for Act contacts, checks an entity's primary fields for missing values, and
 * turns generic mutable-entity lists into typed contact, company, group or opportunity lists. The
 * field-based accessor lookup reads a user name from the entity, resolves the user, and then
 * matches that user against the contact accessors. A missing descriptor, a blank value or an
 * exception during the user lookup yields Accessor.Empty rather than an error. Each of the four
 * conversions gathers the entity IDs and reloads the typed records through the framework by ID.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using Act.Framework;
using Act.Framework.Companies;
using Act.Framework.Contacts;
using Act.Framework.Database;
using Act.Framework.Groups;
using Act.Framework.MutableEntities;
using Act.Framework.Opportunities;
using Act.Shared.Collections;

namespace IxviVex
{
	public partial class MutableEntities
	{
		public Accessor getAccessor_ForUser(string userName)
		{
			Accessor[]					acs;
			string						key;
			int							i;
			AccessorType				at;
			string						s;
			Accessor					r;

			// FIRST, build the key that identifies this user.
			key = "<user-accessor-prefix>" + userName;

			// THEN, look for the contact accessor with a matching key.
			r = Accessor.Empty;
			// Each accessor is rendered as its type text, the separator and its name, then
			// compared with the key using case-sensitive string equality; the first match ends the
			// loop.
			acs = this.actfwk.Contacts.GetAccessors();
			for (i = 0; i < acs.Length; i++)
			{
				at = acs[i].AccessorType;
				s = at.ToString() + "<accessor-separator>" + acs[i].Name;
				if (s == key)
				{
					r = acs[i];
					break;
				}
			}

			// If we didn't find an accessor, the empty structure is returned.
			return (r);
		}

		public Accessor getAccessor_ForUser_FromField(MutableEntity entity, string fieldName)
		{
			// Resolves the descriptor by name and delegates, so a null descriptor yields
			// Accessor.Empty.
			return (this.getAccessorForUser_FromField(entity, this.getFieldDescriptor(fieldName)));
		}

		public Accessor getAccessorForUser_FromField(MutableEntity entity, MutableEntityFieldDescriptor fd)
		{
			Accessor					r;
			string						usr;
			Act.Framework.Users.User	u;

			r = Accessor.Empty;
			if (fd != null)
			{
				// The field is read as a string with an empty default, so a blank field skips the
				// user lookup entirely.
				usr = this.getField_String(entity, fd, null, string.Empty);
				if (usr != string.Empty)
				{
					// Any exception from the user lookup or the accessor match is swallowed,
					// leaving r as Accessor.Empty.
					try
					{
						u = this.ac.Users.getUser(usr, null, true);
						if (u != null)
							r = this.getAccessor_ForUser(u);
					}
					catch {}
				}
			}

			return(r);
		}

		public bool check_AllPrimaryFieldsHaveValues(MutableEntity entity, out List<string> emptyFields)
		{
			bool						ck;
			object						o;
			MutableEntityFieldDescriptor[]	fds;
			int							i;
			MutableEntityFieldDescriptor	fd;

			emptyFields = new List<string>();
			fds = this.GetPrimaryFieldDescriptors();
			for (i = 0; i < fds.Length; i++)
			{
				fd = fds[i];
				// Only null counts as empty, so an empty string or zero passes as a value; with no
				// primary fields the method returns true and an empty list.
				o = ((PropertyDescriptor)fd).GetValue(entity);
				if (o == null)
					emptyFields.Add(fd.DisplayName);
			}

			ck = (emptyFields.Count == 0);
			return (ck);
		}

		public ContactList ConvertToContactList(MutableEntityList meList)
		{
			List<Guid>					l;
			IEnumerator					e;
			MutableEntity				me;

			// IDs are collected in enumeration order and fetched in one call; the company, group
			// and opportunity conversions below repeat this pattern.
			l = new List<Guid>();
			e = meList.GetEnumerator();
			while (e.MoveNext())
			{
				me = (MutableEntity)e.Current;
				l.Add(me.ID);
			}

			return (this.actfwk.Contacts.GetContactsByID(null, l.ToArray()));
		}

		public CompanyList ConvertToCompanyList(MutableEntityList meList)
		{
			List<Guid>					l;
			IEnumerator					e;
			MutableEntity				me;

			l = new List<Guid>();
			e = (IEnumerator)meList.GetEnumerator();
			while (e.MoveNext())
			{
				me = (MutableEntity)e.Current;
				l.Add(me.ID);
			}

			return (this.actfwk.Companies.GetCompaniesByID(null, l.ToArray()));
		}

		public GroupList ConvertToGroupList(MutableEntityList meList)
		{
			List<Guid>					l;
			IEnumerator					e;
			MutableEntity				me;

			l = new List<Guid>();
			e = (IEnumerator)meList.GetEnumerator();
			while (e.MoveNext())
			{
				me = (MutableEntity)e.Current;
				l.Add(me.ID);
			}

			return (this.actfwk.Groups.GetGroupsByID(null, l.ToArray()));
		}

		public OpportunityList ConvertToOpportunityList(MutableEntityList meList)
		{
			List<Guid>					l;
			IEnumerator					e;
			MutableEntity				me;

			l = new List<Guid>();
			e = (IEnumerator)meList.GetEnumerator();
			while (e.MoveNext())
			{
				me = (MutableEntity)e.Current;
				l.Add(me.ID);
			}

			return (this.actfwk.Opportunities.GetOpportunitiesByID(null, l.ToArray()));
		}
	}
}
