/*
 * Reads fields of a MutableEntity and turns them into a Guid, an int, a phone number, display or
 * HTML strings, pick-list text, case-changed strings or multi-select lists. Most accessors that
 * take a field name resolve it to a descriptor and pass it to the descriptor overload, where the
 * actual work happens. The string forms start in getField_StringN, which formats dates and
 * decimals by field type and an optional format string. getField_String then replaces a null or
 * empty result with a caller-chosen default, and the HTML, pick-list, case and multi-select
 * variants build on that result. Integer and phone reads skip this path and read straight from the
 * descriptor.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using Act.Framework.ComponentModel;
using Act.Framework.Database;
using Act.Framework.MutableEntities;
using Act.Framework.Phones;
using Act.Framework.PickLists;

namespace IxviVex
{
    public partial class MutableEntities
    {
        /// <summary>
        /// Returns Guid.Empty both when the field has no value and when its text is not in a form
        /// the Guid constructor accepts, so callers cannot tell the two apart. The parsed text is
        /// the output of getField_StringN, so passing a format string changes what gets parsed.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public Guid getField_Guid(MutableEntity entity, MutableEntityFieldDescriptor fd, string stringFormat = null)
        {
            string s = getField_StringN(entity, fd, stringFormat);
            if (s == null)
            {
                return Guid.Empty;
            }

            Guid g;
            try
            {
                g = new Guid(s);
            }
            catch
            {
                g = Guid.Empty;
            }

            return g;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public int getField_Int(MutableEntity entity, string fieldName)
        {
            return getField_Int(entity, getFieldDescriptor(fieldName));
        }

        /// <summary>
        /// A missing or unconvertible value comes back as 0, so a stored zero and an empty field
        /// look the same; use getField_IntN to tell them apart.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public int getField_Int(MutableEntity entity, MutableEntityFieldDescriptor fd)
        {
            int? v = getField_IntN(entity, fd);
            if (v != null)
                return v.Value;
            else
                return 0;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public int? getField_IntN(MutableEntity entity, string fieldName)
        {
            return getField_IntN(entity, getFieldDescriptor(fieldName));
        }

        /// <summary>
        /// Reads the raw value through fd.GetValue rather than getField and accepts only int,
        /// decimal and string values. Any other stored type, unparsable text, or a null entity or
        /// descriptor gives null.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public int? getField_IntN(MutableEntity entity, MutableEntityFieldDescriptor fd)
        {
            if (fd != null && entity != null)
            {
                object v = fd.GetValue(entity);
                if (v != null)
                {
                    // Convert.ToInt32 rounds a decimal to the nearest integer with ties going to
                    // the even number, so 2.5 gives 2 and 3.5 gives 4.
                    if (v is int)
                        return (int)v;
                    else if (v is decimal)
                        return Convert.ToInt32((decimal)v);
                    else if (v is string)
                    {
                        int i;
                        // int.TryParse uses the integer number style of the current culture:
                        // surrounding spaces and a sign are accepted, but text such as "12.0" or
                        // "1,000" fails and the method falls through to null.
                        if (int.TryParse((string)v, out i))
                        {
                            return i;
                        }
                    }
                }
            }

            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public PhoneNumber getField_Phone(MutableEntity entity, string fieldName)
        {
            return getField_Phone(entity, getFieldDescriptor(fieldName));
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public PhoneNumber getField_Phone(MutableEntity entity, MutableEntityFieldDescriptor fd)
        {
            if (fd == null || entity == null)
                return null;

            // A read happens only when getPhoneNumberFieldDescriptor returns a descriptor for fd;
            // otherwise the result is null, the same as for a missing entity or descriptor.
            PhoneNumberFieldDescriptor phoneType = getPhoneNumberFieldDescriptor(fd);
            if(phoneType != null)
            {
                PhoneNumber phoneNumber = (PhoneNumber)phoneType.GetValue(entity);

                return phoneNumber;
            }

            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public String getField_String(MutableEntity entity, string fieldName, string stringFormat = null, string emptyValue = "")
        {
            string s;
            Guid g;
            // OwnerId, matched case-insensitively under the current culture, skips descriptor
            // lookup. Its Guid comes from the one-argument getField_Guid overload and is formatted
            // with "B", which gives 32 hex digits in hyphenated groups inside braces. stringFormat
            // and emptyValue are not applied to it. Every other name is resolved with the
            // getFieldDescriptor overload that also takes the entity.
            if (fieldName.Equals("OwnerId", StringComparison.CurrentCultureIgnoreCase)) {
                g = getField_Guid(entity);
                s = g.ToString("B");
            }
            else
                s = getField_String(entity, getFieldDescriptor(entity, fieldName), stringFormat, emptyValue);
            return s;
        }


        [MethodImpl(MethodImplOptions.NoInlining)]
        public String getField_String(MutableEntity entity, MutableEntityFieldDescriptor fd, string stringFormat = null, string emptyValue = "")
        {
            String s;

            s = getField_StringN(entity, fd, stringFormat);
            // Null and empty both become emptyValue, but text made only of spaces is returned as
            // it is. Because getField_StringN renders DateTime.MinValue as an empty string, an
            // unset date also yields emptyValue.
            if (string.IsNullOrEmpty(s)) // s empty
            {
                s = emptyValue;
            }
            return s;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string getField_StringN(MutableEntity entity, string fieldName, string stringFormat = null)
        {
            return getField_StringN(entity, getFieldDescriptor(fieldName), stringFormat);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public String getField_StringN(MutableEntity entity, MutableEntityFieldDescriptor fd, string stringFormat = null)
        {
            string s;
            bool f;
            object o;

            // This is computed before the null checks; a format string made only of whitespace
            // counts as no format at all.
            f = !string.IsNullOrWhiteSpace(stringFormat);

            if (fd == null || entity == null)
                return null;

            o = getField(entity, fd);
            if (o == null)
                return null;

            if (o is string)
            {
                s = (string)o;
            }
            else if (o is DateTime)
            {
                DateTime d = (DateTime)o;
                // DateTime.MinValue counts as an unset date and is rendered empty. Otherwise an
                // explicit format wins over the field type: DateTime fields use "g" (short date
                // plus short time), Time fields use the short time and every other field the short
                // date, all in the current culture.
                if (d == DateTime.MinValue)
                    s = string.Empty;
                else if (f)
                    s = d.ToString(stringFormat);
                else if (fd.ACTFieldType == FieldDataType.DateTime)
                    s = d.ToString("g");
                else if (fd.ACTFieldType == FieldDataType.Time)
                    s = d.ToShortTimeString();
                else
                    s = d.ToShortDateString();
            }
            else if (o is decimal)
            {
                decimal d = (decimal)o;
                // For decimals the precedence is reversed: Currency fields always use the grouped
                // two-decimal pattern and ignore stringFormat. For example, 1234.5 gives 1,234.50
                // and 0.5 gives 0.50 in a culture with comma groups and a point decimal.
                if (fd.ACTFieldType == FieldDataType.Currency)
                    s = d.ToString("#,###,###,###,##0.00");
                else if (f)
                    s = d.ToString(stringFormat);
                else
                    s = o.ToString();
            }
            else
            {
                // Every other type, int and bool included, is rendered with its own ToString, and
                // stringFormat is ignored.
                s = o.ToString();
            }

            return s;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public String getField_StringHTML(MutableEntity entity, string fieldName, string stringFormat = null)
        {
            return getField_StringHTML(entity, getFieldDescriptor(fieldName), stringFormat);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public String getField_StringHTML(MutableEntity entity, MutableEntityFieldDescriptor fd, string stringFormat = null)
        {
            String s;
            bool b;

            s = getField_StringN(entity, fd, stringFormat);
            // Null stays null. When the text contains Environment.NewLine pairs, only those pairs
            // are replaced, so "a\r\nb" gives "a<br>b" and any lone carriage return in the same
            // text remains. Lone carriage returns are replaced only when no pair is present. Where
            // NewLine is CR LF, as on Windows, text broken only by line feeds is returned
            // unchanged.
            if (!string.IsNullOrEmpty(s))
            {
                // if multiline replace all line breaks with <br> element
                if (s.Contains(Environment.NewLine))
                {
                    s = s.Replace(Environment.NewLine, "<br>");
                }
                else
                {
                    b = s.Contains("\r");
                    if (b)
                    {
                        // find line endings and replace with break
                        s = s.Replace("\r", "<br>");
                    }
                }
            }

            return s;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string getField_String(MutableEntity entity, string fieldName, bool returnListDescription)
        {
            return getField_String(entity, getFieldDescriptor(fieldName), returnListDescription);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string getField_String(MutableEntity entity, MutableEntityFieldDescriptor fd, bool returnListDescription)
        {
            string s;
            bool b;
            PickList pl;

            s = getField_String(entity, fd);
            // getField_String is called with its default empty value, so s is never null here; the
            // pick list is consulted only for non-empty values when returnListDescription is true.
            b = !string.IsNullOrEmpty(s) & returnListDescription;
            if (b)
            {
                pl = actfwk.PickLists.GetPickList(fd);
                if (pl != null)
                {
                    // The item Text replaces the stored value only when a matching item exists and
                    // its Text is not blank; otherwise the stored value is returned unchanged.
                    PickListItem pli = pl.Items.FindByStringValue(s, true);
                    if (pli != null && !string.IsNullOrWhiteSpace(pli.Text))
                    {
                        return pli.Text;
                    }
                }
            }
            return s;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public String getField_String_ToUpper(MutableEntity entity, string fieldName)
        {
            return getField_String_ToUpper(entity, getFieldDescriptor(fieldName));
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public String getField_String_ToUpper(MutableEntity entity, MutableEntityFieldDescriptor fd)
        {
            String s;
            bool b;

            // A missing value already arrives as an empty string from getField_String.
            // Upper-casing follows the current culture, which can differ from invariant casing; in
            // Turkish, for example, "i" becomes a dotted capital İ.
            s = getField_String(entity, fd);
            b = !string.IsNullOrEmpty(s);
            if (b)
            {
                s = s.ToUpper();
            }
            else
            {
                s = string.Empty;
            }

            return s;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public String getField_String_ToLower(MutableEntity entity, string fieldName)
        {
            return getField_String_ToLower(entity, getFieldDescriptor(fieldName));
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public String getField_String_ToLower(MutableEntity entity, MutableEntityFieldDescriptor fd)
        {
            String s;
            bool b;

            // Lower-casing likewise follows the current culture, and an empty or missing value
            // gives an empty string.
            s = getField_String(entity, fd);
            b = !string.IsNullOrEmpty(s);
            if (b)
            {
                s = s.ToLower();
            }
            else
            {
                s = string.Empty;
            }

            return s;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public String getField_String_ToInitialCaps(MutableEntity entity, string fieldName)
        {
            return getField_String_ToInitialCaps(entity, getFieldDescriptor(fieldName));
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public String getField_String_ToInitialCaps(MutableEntity entity, MutableEntityFieldDescriptor fd)
        {
            String s;
            bool b;

            s = getField_String(entity, fd);
            b = !string.IsNullOrEmpty(s);
            if (b)
            {
                // ToTitleCase capitalises the first letter of each word and lowers the rest, but
                // leaves words that are entirely upper case as they are, so "john SMITH" becomes
                // "John SMITH".
                s = CultureInfo.CurrentCulture.TextInfo.ToTitleCase(s);
            }
            else
            {
                s = string.Empty;
            }

            return s;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public List<string> getField_MultiSelect(MutableEntity entity, string fieldName)
        {
            return getField_MultiSelect(entity, getFieldDescriptor(fieldName));
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public List<string> getField_MultiSelect(MutableEntity entity, MutableEntityFieldDescriptor fd)
        {
            // Semicolon combined multiselect objects and finally returned as a list
            string multiSelects = getField_String(entity, fd);
            List<string> msList;
            // Null, empty or whitespace-only field text gives an empty list rather than null.
            if (!string.IsNullOrWhiteSpace(multiSelects))
            {
                // Empty entries are dropped before trimming, so "a; b;;c" gives a, b and c. An
                // entry made only of spaces, such as the middle one in "a; ;b", is kept and
                // becomes an empty string after Trim.
                msList = new List<string>(multiSelects.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries));
                if (msList.Count > 0)
                {
                    for (int i = 0; i < msList.Count; i++)
                        msList[i] = msList[i].Trim();
                }
            }
            else
                msList = new List<string>();

            return msList;
        }
    }
}
