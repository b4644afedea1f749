/*
 * Fills placeholders in template text with values from ACT contact, company, opportunity,
 * activity, history and user records, reached through an ActLibrary, or with the current date.
 * MergeText walks the template one character at a time, collecting text between OpenBracket and
 * CloseBracket. At each close it splits the collected text on FieldSeparator into an entity name
 * and a field. ExtractFormatting then peels a case or format suffix off the field before the
 * matching record's getField_String is called. ReadTemplate and MergeFromFile load the template
 * from disk, and the Opportunity overload gathers the related records before delegating.
 */
using System;
using System.IO;
using System.Text;
using Act.Framework;
using Act.Framework.Activities;
using Act.Framework.Companies;
using Act.Framework.Contacts;
using Act.Framework.Groups;
using Act.Framework.Histories;
using Act.Framework.Opportunities;

namespace IxviVex
{ 
    public class TextMerge
    {
        /// <summary>
        /// Shared library used for every record and user lookup; it is set once in the constructor
        /// and never replaced.
        /// </summary>
        private ActLibrary ac;

        /// <summary>
        /// Only used to split the entity name from the field name; suffix splitting in
        /// ExtractFormatting always uses ':' regardless of this value.
        /// </summary>
        public char FieldSeparator { get; set; }
        public char OpenBracket { get; set; }
        public char CloseBracket { get; set; }

        /// <summary>
        /// Defaults give placeholders such as [c:FirstName]; the bracket and separator properties
        /// can be changed between calls and affect the next merge.
        /// </summary>
        public TextMerge( ActLibrary actLibrary )
        {
            FieldSeparator = ':';
            OpenBracket = '[';
            CloseBracket = ']';
            ac = actLibrary;
        }

        /// <summary>
        /// Placeholders then look like {c:FirstName}; square brackets in the template become plain
        /// text.
        /// </summary>
        public void UseCurlyBrackets()
        {
            OpenBracket = '{';
            CloseBracket = '}';
        }

        public void UseSquareBrackets()
        {
            OpenBracket = '[';
            CloseBracket = ']';
        }

        /// <summary>
        /// Splits "Field:suffix" on ':' and returns the part before it. A known upper or lower word
        /// sets the matching flag; any other suffix is returned as a format string for
        /// getField_String. With no ':' the input comes back unchanged, with null formatting and
        /// both flags false.
        /// </summary>
        private String ExtractFormatting( String fieldNameAndFormatting, out String formatting, out Boolean toUpper, out Boolean toLower )
        {
            String fieldName;

            fieldName = fieldNameAndFormatting;
            formatting = null;
            toUpper = false;
            toLower = false;

            if ( !String.IsNullOrEmpty( fieldNameAndFormatting ) && fieldNameAndFormatting.Contains( ":" ) )
            {
                String[] splitFormatting;
                String tmp;

                // Only the first two pieces are used, so "Name:upper:x" keeps "upper" and ignores
                // "x".
                splitFormatting = fieldNameAndFormatting.Split( ':' );
                fieldName = splitFormatting[0];
                tmp = splitFormatting[1];

                switch ( tmp )
                {
                    case "l":
                    case "L":
                    case "lower":
                    case "Lower":
                    case "LOWER":
                    case "lowercase":
                    case "Lowercase":
                    case "LOWERCASE":
                    {
                        toLower = true;
                        break;
                    }
                    case "u":
                    case "U":
                    case "upper":
                    case "Upper":
                    case "UPPER":
                    case "uppercase":
                    case "Uppercase":
                    case "UPPERCASE":
                    {
                        toUpper = true;
                        break;
                    }
                    default:
                    {
                        formatting = tmp;
                        break;
                    }
                }
            }

            return fieldName;
        }

        /// <summary>
        /// A file that does not exist yields an empty string instead of an exception, so merging it
        /// produces empty output.
        /// </summary>
        public string ReadTemplate( string filename )
        {
            String retVal;

            retVal = String.Empty;

            if ( File.Exists( filename ) )
            {
                retVal = File.ReadAllText( filename );
            }

            return retVal;
        }

        /// <summary>
        /// Passes the Activity on to MergeText's IActivity parameter; rmContact and myTimezone are
        /// left null, so MergeText derives them.
        /// </summary>
        public String MergeFromFile( String filename, Contact contact = null, Company company = null, Group group = null, Opportunity opportunity = null, Activity activity = null, History history = null, Contact myRecord = null )
        {
            return MergeText( ReadTemplate( filename ), contact, company, group, opportunity, activity, history, myRecord );
        }

        /// <summary>
        /// Placeholders whose record argument is null merge to nothing. Fields of unknown entities
        /// and unknown keywords are left in the output with their brackets, so templates can hold
        /// text that is not meant to be merged.
        /// </summary>
        public string MergeText( String templateText, Contact contact = null, Company company = null, Group group = null, Opportunity opportunity = null, IActivity activity = null, History history = null, Contact myRecord = null, Contact rmContact = null, TimeZoneInfo myTimezone = null )
        {
            StringBuilder sb;
            StringBuilder fieldContents;
            Boolean inField;
            String templateText2;
            int index;

            sb = new StringBuilder();
            inField = false;
            fieldContents = new StringBuilder();

            // Fetched once per merge so every "my" placeholder reads the same record.
            if ( myRecord == null )
            {
                myRecord = ac.Users.GetMyRecord( null );
            }

            // The record manager comes from the first non-null of contact, company, group,
            // opportunity and activity, in that order; history is never consulted, and for an
            // activity the organizer's user id is used.
            if ( rmContact == null )
            {
                if ( contact != null )
                {
                    rmContact = ac.Users.GetMyRecord( ac.Users.getUser( contact.RecordManagerID ) );
                }
                else if ( company != null )
                {
                    rmContact = ac.Users.GetMyRecord( ac.Users.getUser( company.RecordManagerID ) );
                }
                else if ( group != null )
                {
                    rmContact = ac.Users.GetMyRecord( ac.Users.getUser( group.RecordManagerID ) );
                }
                else if ( opportunity != null )
                {
                    rmContact = ac.Users.GetMyRecord( ac.Users.getUser( opportunity.RecordManagerID ) );
                }
                else if ( activity != null )
                {
                    rmContact = ac.Users.GetMyRecord( ac.Users.getUser( activity.OrganizeUserId ) );
                }
            }

            // templateText must not be null, since its Length is read directly.
            templateText2 = templateText;
            index = 0;

            while ( index < templateText2.Length )
            {
                char ch;
                String replaceString;

                ch = templateText2[index];
                replaceString = null;

                // A second open bracket does not clear text already collected, so "[a[b]" is
                // handled as the field "ab".
                if ( ch == OpenBracket )
                {
                    inField = true;
                }
                else if ( ch == CloseBracket )
                {
                    // A close bracket with nothing collected, including one outside any field, is
                    // dropped from the output.
                    if ( fieldContents.Length > 0 )
                    {
                        String[] fieldNameAndFormatting;
                        Boolean toUpper;
                        Boolean toLower;

                        // Splitting with a count of 2 keeps any further separators in the second
                        // part, so "c:Name:upper" gives "c" and "Name:upper" for
                        // ExtractFormatting.
                        fieldNameAndFormatting = fieldContents.ToString().Split( new char[] { FieldSeparator }, 2 );
                        toUpper = false;
                        toLower = false;

                        // Both sides must be non-blank to be treated as an entity field; text such
                        // as "month" or "c:" falls through to the keyword switch.
                        if ( fieldNameAndFormatting != null && fieldNameAndFormatting.Length == 2 && !String.IsNullOrWhiteSpace( fieldNameAndFormatting[0] ) && !String.IsNullOrWhiteSpace( fieldNameAndFormatting[1] ) )
                        {
                            String entityName;
                            String fieldName;
                            String formatting;

                            // Entity names are matched case-insensitively, while field names keep
                            // their case.
                            entityName = fieldNameAndFormatting[0].ToLower();
                            fieldName = ExtractFormatting( fieldNameAndFormatting[1], out formatting, out toUpper, out toLower );

                            // A trailing '#' forces the "N" format even when a suffix gave another
                            // format; "o:Amount#" becomes field "Amount" with format "N".
                            if ( fieldName.EndsWith( "#" ) )
                            {
                                formatting = "N";
                                fieldName = fieldName.TrimEnd( '#' );
                            }

                            // A failing lookup aborts the whole merge with a new exception naming
                            // the raw placeholder text and the original message.
                            try
                            {
                                switch ( entityName )
                                {
                                    case "c":
                                    case "contact":
                                    {
                                        if ( contact != null )
                                        {
                                            replaceString = ac.Contacts.getField_String( contact, fieldName, formatting, "" );
                                        }

                                        break;
                                    }
                                    case "co":
                                    case "company":
                                    {
                                        if ( company != null )
                                        {
                                            replaceString = ac.Companies.getField_String( company, fieldName, formatting, "" );
                                        }

                                        break;
                                    }
                                    case "m":
                                    case "my":
                                    {
                                        if ( myRecord != null )
                                        {
                                            replaceString = ac.Contacts.getField_String( myRecord, fieldName, formatting, "" );
                                        }

                                        break;
                                    }
                                    case "rm":
                                    case "recordmanager":
                                    {
                                        if ( rmContact != null )
                                        {
                                            replaceString = ac.Contacts.getField_String( rmContact, fieldName, formatting, "" );
                                        }

                                        break;
                                    }
                                    case "o":
                                    case "opportunity":
                                    {
                                        if ( opportunity != null )
                                        {
                                            replaceString = ac.Opportunities.getField_String( opportunity, fieldName, formatting, "" );
                                        }

                                        break;
                                    }
                                    case "a":
                                    case "activity":
                                    {
                                        // Only activities take a time zone; myTimezone may be null
                                        // when the caller gives none.
                                        if ( activity != null )
                                        {
                                            replaceString = ac.Activities.GetField_String( activity, fieldName, myTimezone );
                                        }

                                        break;
                                    }
                                    case "h":
                                    case "history":
                                    {
                                        if ( history != null )
                                        {
                                            replaceString = ac.Histories.GetField_String( history, fieldName );
                                        }

                                        break;
                                    }
                                }
                            }
                            catch ( Exception ex )
                            {
                                throw new Exception( String.Format( "Cannot merge field {0}: {1}", fieldContents, ex.Message ) );
                            }
                        }
                        else
                        {
                            // Keywords are matched exactly, so "mONTH" is not recognised and is
                            // echoed back with its brackets. Date keywords append directly and
                            // skip the case flags, which are false on this path anyway.
                            switch ( fieldContents.ToString() )
                            {
                                case "month":
                                {
                                    // "MMMM" gives the full month name in the current culture,
                                    // here lowercased; "Month" and "MONTH" give it as formatted
                                    // and uppercased.
                                    sb.Append( DateTime.Now.ToString( "MMMM" ).ToLower() );
                                    break;
                                }
                                case "Month":
                                {
                                    sb.Append( DateTime.Now.ToString( "MMMM" ) );
                                    break;
                                }
                                case "MONTH":
                                {
                                    sb.Append( DateTime.Now.ToString( "MMMM" ).ToUpper() );
                                    break;
                                }
                                case "year":
                                case "Year":
                                case "YEAR":
                                {
                                    sb.Append( DateTime.Now.ToString( "yyyy" ) );
                                    break;
                                }
                                case "day":
                                case "Day":
                                case "DAY":
                                {
                                    sb.Append( DateTime.Now.ToString( "dd" ) );
                                    break;
                                }
                                case "timestamp":
                                case "Timestamp":
                                {
                                    // Twelve digits: four for the year, then two each for month,
                                    // day, 24-hour hour and minute.
                                    sb.Append( DateTime.Now.ToString( "yyyyMMddHHmm" ) );
                                    break;
                                }
                                default:
                                {
                                    // Rebuilt with the brackets current at merge time, so the
                                    // unknown placeholder reappears exactly as it was written.
                                    replaceString = String.Format( "{0}{1}{2}", OpenBracket, fieldContents, CloseBracket );
                                    break;
                                }
                            }
                        }

                        // A null or whitespace-only value appends nothing, so a placeholder for a
                        // missing record or an empty field disappears entirely.
                        if ( !String.IsNullOrWhiteSpace( replaceString ) )
                        {
                            // Upper takes precedence if both flags were somehow set, though
                            // ExtractFormatting sets at most one.
                            if ( toUpper )
                            {
                                replaceString = replaceString.ToUpper();
                            }
                            else if ( toLower )
                            {
                                replaceString = replaceString.ToLower();
                            }

                            sb.Append( replaceString );
                        }
                    }

                    // Reset after every close bracket so the next placeholder starts empty; text
                    // still collected when the template ends is never appended.
                    fieldContents = new StringBuilder();
                    inField = false;
                }
                else if ( inField )
                {
                    fieldContents.Append( ch );
                }
                else
                {
                    // Characters outside a field are copied as they are, including the field
                    // separator.
                    sb.Append( ch );
                }

                index++;
            }

            return sb.ToString();
        }

        /// <summary>
        /// Uses the first linked contact, company and group of the opportunity; empty or null lists
        /// pass null, so those placeholders merge to nothing. opportunity itself must not be null,
        /// since its methods are called directly.
        /// </summary>
        public String MergeText( String templateText, Opportunity opportunity )
        {
            var contacts = opportunity.GetContacts( null );
            var companies = opportunity.GetCompanies( null );
            var groups = opportunity.GetGroups( null );
            String retVal;

            // The record manager is derived inside MergeText from whichever of these comes first
            // as non-null, which is the contact when the opportunity has one.
            retVal = MergeText( templateText, ( contacts != null && contacts.Count > 0 ) ? contacts[0] : null, ( companies != null && companies.Count > 0 ) ? companies[0] : null, ( groups != null && groups.Count > 0 ) ? groups[0] : null, opportunity );

            return retVal;
        }
    }
}
