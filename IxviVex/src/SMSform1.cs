/*
 * Static helpers that each do one member access, call or operator on behalf of the rest of the
 * SMSform partial class. Most take plain object arguments and cast them to the expected type
 * first, so a wrong type throws InvalidCastException at the cast rather than at the caller. They
 * cover Windows Forms controls, the Act framework's contacts, activities and phone fields, the
 * desktop object's settings, a BackgroundWorker's lifecycle, and string, date and encoding
 * operations. None of them keeps state of its own; any shared state lives in the objects passed in
 * or in static instances they read.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Net.Mail;
using System.Text;
using System.Windows.Forms;
using Act.Framework;
using Act.Framework.Activities;
using Act.Framework.Companies;
using Act.Framework.Contacts;
using Act.Framework.Entities;
using Act.Framework.Groups;
using Act.Framework.Phones;
using Act.Shared.Collections;
using Act.Shared.Windows.Forms;
using Act.UI;
using PrinoLio;
using static System.String;
using static System.Guid;
using static System.DateTime;
using static System.Environment;
using static System.Text.Encoding;
using static System.Windows.Forms.DialogResult;
using static System.Windows.Forms.MessageBox;
using static System.Math;
using IxviVex.SMS;

namespace IxviVex
{
    internal partial class SMSform
    {
internal static void SetVisible(object a,bool c)=>((Control)a).Visible = c;
/// <summary>
/// Casting null to string succeeds, so a null argument returns true; a non-string argument throws
/// instead of returning false.
/// </summary>
internal static bool IsNullOrEmptyString(object a)
{
    return IsNullOrEmpty((string) a);
}
internal static object GetDesktopInstance()
{
    // Returns the desktop's static instance; GetSettings, GetActLibrary, GetMailMerge,
    // SaveReplyEmailAddress and SetLastSent all expect this object as their first argument.
    return PrinoLioDesktop.instance;
}
internal static object GetSettings(object a)=>((PrinoLioDesktop)a).settings;
/// <summary>
/// Read with this before calling CloseReader on the same reader, because reading a closed
/// TextReader throws ObjectDisposedException.
/// </summary>
internal static object ReadToEnd(object a)=>((TextReader)a).ReadToEnd();
internal static void CloseReader(object a)=>((TextReader)a).Close();
internal static bool ReturnTrue()=>true;
internal static bool ReturnFalse()=>false;
internal static void SetToolStripItemText(object a,object c)=>((ToolStripItem)a).Text = (string)c;
internal static object GetTrialAccount(object a)=>((Settings)a).trialAccount;
/// <summary>
/// Handlers must be attached with this and AddRunWorkerCompleted before RunWorkerAsync, or the
/// worker runs without doing or reporting anything; RunWorkerAsync throws InvalidOperationException
/// if the worker is still busy.
/// </summary>
internal static void AddDoWork(object a,object c)=>((BackgroundWorker)a).DoWork += (DoWorkEventHandler)c;
internal static void AddRunWorkerCompleted(object a,object c)=>((BackgroundWorker)a).RunWorkerCompleted += (RunWorkerCompletedEventHandler)c;
internal static void RunWorkerAsync(object a)=>((BackgroundWorker)a).RunWorkerAsync();
internal static void SetEnabled(object a,bool c)=>((Control)a).Enabled = c;
internal static object GetActLibrary(object a)=>((PrinoLioDesktop)a).al;
internal static object GetSortByContactName(object a)=>((Contacts)a).SortBy_ContactName;
internal static object GetGroupName(object a)=>((Group)a).Name;
internal static void SetText(object a,object c)=>((Control)a).Text = (string)c;
internal static Point GetLocation(object a)=>((Control)a).Location;
internal static void SetLocation(object a,Point c)=>((Control)a).Location = c;
internal static int GetWidth(object a)=>((Control)a).Width;
internal static void SetWidth(object a,int c)=>((Control)a).Width = c;
internal static object GetDefaultTemplate(object a)=>((Settings)a).DefaultTemplate;
internal static bool FileExists(object a)
{
    return File.Exists((string) a);
}
internal static object GetCompanyContacts(object a,object c)=>((Company)a).GetContacts((SortCriteria[])c);
/// <summary>
/// String concatenation treats null as empty, so ConcatTwo(null, "x") yields "x" rather than
/// throwing.
/// </summary>
internal static object ConcatTwo(object a,object c)
{
    return (string) a + (string) c;
}
internal static object GetActApplication()
{
    return ActApplication.Instance;
}
internal static object GetApplicationState(object a)=>((ActApplication)a).ApplicationState;
internal static object GetCurrentContactList(object a)=>((ActApplicationState)a).CurrentContactList;
/// <summary>
/// Reading Result rethrows, wrapped in TargetInvocationException, if the DoWork handler threw, so
/// callers should check the Error property first.
/// </summary>
internal static object GetWorkerResult(object a)=>((RunWorkerCompletedEventArgs)a).Result;
internal static object GetNewLine()
{
    return NewLine;
}
internal static object GetUpdateNotes(object a)=>((PrinoLio.Models.SoftwareUpdate)a).notes;
internal static object ConcatFour(object a,object c,object e,object o)
{
    return (string) a + (string) c + (string) e + (string) o;
}
internal static DialogResult ShowMessage(object a,object c,MessageBoxButtons e,MessageBoxIcon o)
{
    return MessageBox.Show((string) a, (string) c, e, o);
}
internal static object GetLocationSetting(object a)=>((Settings)a).location;
internal static DateTime GetToday()
{
    return Today;
}
/// <summary>
/// Strict comparison: equal times make both IsLater and IsEarlier return false, so a caller testing
/// "not earlier" must handle equality separately.
/// </summary>
internal static bool IsLater(DateTime a,DateTime c)
{
    return (DateTime) a > (DateTime) c;
}
internal static object FormatThree(object a,object c,object e,object o)
{
    // Composite formatting: placeholders {0} to {2} take c, e and o, so FormatThree("{0}-{1}-{2}",
    // 1, 2, 3) gives "1-2-3"; a placeholder beyond the supplied arguments throws FormatException.
    return Format((string) a, c, e, o);
}
internal static object FormatOne(object a,object c)
{
    return Format((string) a, c);
}
internal static bool IsEarlier(DateTime a,DateTime c)
{
    return (DateTime) a < (DateTime) c;
}
internal static object GetText(object a)=>((Control)a).Text;
internal static object GetActivityManager(object a)=>((ActFramework)a).Activities;
internal static object GetActivityContacts(object a,object c,object e)=>((ActivityManager)a).ActivityContactsAsContactList((IActivity)c, (SortCriteria[])e);
/// <summary>
/// The argument must be a DataList&lt;IData&gt; exactly as typed here; a list of another element
/// type fails the cast.
/// </summary>
internal static int GetDataListCount(object a)=>((DataList<IData>)a).Count;
internal static object GetContactAt(object a,int c)=>((ContactList)a)[c];
internal static void SetSize(object a,Size c)=>((Control)a).Size = c;
/// <summary>
/// Returns the index of the new item, and e sets its initial checked state.
/// </summary>
internal static int AddCheckedItem(object a,object c,bool e)=>((CheckedListBox.ObjectCollection)a).Add(c, e);
/// <summary>
/// MoveNext must return true before GetCurrent is read, and the enumerator from
/// GetCheckedItemsEnumerator should be released with DisposeObject when it implements IDisposable.
/// </summary>
internal static bool MoveNext(object a)=>((IEnumerator)a).MoveNext();
internal static void DisposeObject(object a)=>((IDisposable)a).Dispose();
internal static object GetControls(object a)=>((Control)a).Controls;
internal static object GetActivityType(object a)=>((IActivity)a).Type;
internal static object GetDefaultActivityTemplate(object a)=>((Settings)a).DefaultActivityTemplate;
internal static void SetChecked(object a,bool c)=>((RadioButton)a).Checked = c;
internal static void AddComboBoxClosed(object a,object c)=>((CheckedComboBox)a).ComboBoxClosed += (EventHandler)c;
internal static object GetCheckedItems(object a)=>((CheckedComboBox)a).CheckedItems;
internal static int GetCheckedItemsCount(object a)=>((CheckedListBox.CheckedItemCollection)a).Count;
internal static object GetCheckedItemsEnumerator(object a)=>((CheckedListBox.CheckedItemCollection)a).GetEnumerator();
internal static object GetCurrent(object a)=>((IEnumerator)a).Current;
internal static Guid GetEntityId(object a)=>((Entity)a).ID;
internal static object GetContactManager(object a)=>((ActFramework)a).Contacts;
/// <summary>
/// Produces an array copy, which GetContactsById takes as its Guid[] argument; later changes to the
/// list do not reach the array.
/// </summary>
internal static object GuidListToArray(object a)=>((List<Guid>)a).ToArray();
internal static object GetContactsById(object a,object c,object e)=>((ContactManager)a).GetContactsByID((SortCriteria[])c, (Guid[])e);
internal static object GetAssemblyVersion(object a)=>((Assembly)a).Version;
internal static object GetPhoneNumberFieldDescriptor(object a,object c)=>((PhoneManager)a).GetPhoneNumberFieldDescriptor((string)c);
internal static void AddCheckedChanged(object a,object c)=>((RadioButton)a).CheckedChanged += (EventHandler)c;
internal static object GetFullName(object a)=>((Contact)a).FullName;
internal static object GetContactCompany(object a)=>((Contact)a).Company;
internal static void AddTextChanged(object a,object c)=>((Control)a).TextChanged += (EventHandler)c;
internal static object GetSelectedItem(object a)=>((ComboBox)a).SelectedItem;
internal static object GetListItemValue(object a)=>((ListItem)a).Value;
internal static object GetContactFieldDescriptors(object a,object c)=>((ContactManager)a).GetContactFieldDescriptors((Act.Framework.Database.FieldDataType[])c);
internal static object GetComboBoxItems(object a)=>((ComboBox)a).Items;
internal static object GetPhoneManager(object a)=>((ActFramework)a).PhoneManager;
internal static object GetTableName(object a)=>((Act.Framework.ComponentModel.DBFieldDescriptor)a).TableName;
internal static object GetColumnName(object a)=>((Act.Framework.ComponentModel.DBFieldDescriptor)a).ColumnName;
internal static bool IsChecked(object a)=>((RadioButton)a).Checked;
/// <summary>
/// Reads the described property from component c through the descriptor, so a descriptor from
/// GetContactFieldDescriptors can read a contact's field value.
/// </summary>
internal static object GetPropertyValue(object a,object c)=>((System.ComponentModel.PropertyDescriptor)a).GetValue(c);
internal static object GetDisplayName(object a)=>((System.ComponentModel.MemberDescriptor)a).DisplayName;
internal static int GetCountryCode(object a)=>((PhoneNumber)a).CountryCode;
internal static object GetFormattedNumber(object a)=>((PhoneNumber)a).FormattedNumber;
internal static int AddComboBoxItem(object a,object c)=>((ComboBox.ObjectCollection)a).Add(c);
internal static bool StringEquals(object a,object c)
{
    // Uses string value equality: two nulls compare equal, and a null never equals an empty
    // string.
    return (string) a == (string) c;
}
/// <summary>
/// Setting -1 clears the selection, and any index at or beyond the item count throws
/// ArgumentOutOfRangeException.
/// </summary>
internal static void SetSelectedIndex(object a,int c)=>((ListControl)a).SelectedIndex = c;
internal static void SaveReplyEmailAddress(object a,object c)=>((PrinoLioDesktop)a).saveReplyEmailAddress((string)c);
internal static void SetDialogResult(object a,DialogResult c)=>((Form)a).DialogResult = c;
internal static void CloseForm(object a)=>((Form)a).Close();
internal static object GetExceptionMessage(object a)=>((Exception)a).Message;
internal static object GetInnerException(object a)=>((Exception)a).InnerException;
internal static object FormatTwo(object a,object c,object e)
{
    return Format((string) a, c, e);
}
internal static object GetStackTrace(object a)=>((Exception)a).StackTrace;
/// <summary>
/// String.Concat skips null elements as empty text, but a null array throws ArgumentNullException.
/// </summary>
internal static object ConcatAll(object a)
{
    return Concat((string[]) a);
}
internal static bool IsNullOrWhiteSpaceString(object a)
{
    return IsNullOrWhiteSpace((string) a);
}
internal static object GetSendStatus(object a)=>((sms)a).sendStatus;
/// <summary>
/// The match is ordinal and case-sensitive, so "Sent" does not contain "sent".
/// </summary>
internal static bool StringContains(object a,object c)=>((string)a).Contains((string)c);
internal static object GetPhoneNumber(object a)=>((sms)a).phoneNumber;
internal static void SetLastSent(object a,object c,DateTime lastSend)=>((PrinoLioDesktop)a).SetLastSent((Contact)c, lastSend);
internal static int GetSmsCount(object a)=>((List<sms>)a).Count;
internal static object GetContactId(object a)=>((sms)a).contactId;
internal static DateTime GetNow()
{
    return Now;
}
internal static object GetWorkerArgument(object a)=>((DoWorkEventArgs)a).Argument;
internal static void SetSendStatus(object a,object c)=>((sms)a).sendStatus = (string)c;
/// <summary>
/// Set inside the DoWork handler; the value reaches the RunWorkerCompleted handler through
/// GetWorkerResult.
/// </summary>
internal static void SetWorkerResult(object a,object c)=>((DoWorkEventArgs)a).Result = c;
/// <summary>
/// ASCII encoding replaces each character outside 0 to 127 with '?', so passing "café" through
/// GetBytes and then GetString yields "caf?"; this round trip detects or strips such characters.
/// </summary>
internal static object GetAsciiEncoding()
{
    return ASCII;
}
internal static object GetBytes(object a,object c)=>((Encoding)a).GetBytes((string)c);
internal static object GetString(object a,object c)=>((Encoding)a).GetString((byte[])c);
internal static bool StringNotEquals(object a,object c)
{
    return (string) a != (string) c;
}
/// <summary>
/// A null string throws NullReferenceException here rather than reporting zero.
/// </summary>
internal static int GetLength(object a)=>((string)a).Length;
/// <summary>
/// Rounds toward positive infinity: 2.1 becomes 3 and -2.1 becomes -2, and whole numbers come back
/// unchanged.
/// </summary>
internal static double RoundUp(double a)
{
    return Ceiling((double) a);
}
internal static object AppendText(object a,object c)=>((System.Text.StringBuilder)a).Append((string)c);
/// <summary>
/// Removal matches by delegate equality, so the handler must be the same method on the same target
/// that AddTextChanged attached; removing a handler that was never attached does nothing.
/// </summary>
internal static void RemoveTextChanged(object a,object c)=>((Control)a).TextChanged -= (EventHandler)c;
internal static bool IsVisible(object a)=>((Control)a).Visible;
internal static object GetMailMerge(object a)=>((PrinoLioDesktop)a).mailMerge;
internal static object GetTemplatePath(object a)=>((ActLibrary) a).templatepath;
internal static void SetInitialDirectory(object a,object c)=>((FileDialog)a).InitialDirectory = (string)c;
/// <summary>
/// The filter must be pairs of description and pattern separated by '|', such as "Text|*.txt"; a
/// malformed string throws ArgumentException.
/// </summary>
internal static void SetFilter(object a,object c)=>((FileDialog)a).Filter = (string)c;
/// <summary>
/// Returns OK or Cancel; FileName from GetFileName is only meaningful after an OK result.
/// </summary>
internal static DialogResult ShowFileDialog(object a)=>((CommonDialog)a).ShowDialog();
internal static object GetFileName(object a)=>((FileDialog)a).FileName;
    }
}
