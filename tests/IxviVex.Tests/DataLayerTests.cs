// The plug-in's data layer through ActLibrary over a logged-on framework (a fresh copy of the stand-in's data file):
// contact lookup, field writes read back after a save, histories, activity types, TextMerge's record placeholders, Logging's files.
// Covered elsewhere: field creation under a lock (SettingsFormTests), the SMS activity type via InitialiseDatabase and
// [contact:...] merging (SendSmsTests), the EncDec round trip via Settings' secret (StartTests).
using System;
using System.IO;
using System.Linq;
using Act.Framework;
using Act.Framework.Contacts;
using Act.Framework.Histories;
using IxviVex;
using Xunit;

/// <summary>
/// Every test gets its own instance: xUnit builds a new object for each test and calls Dispose
/// after it, so each test works on a separate copy of the database in its own folder.
/// </summary>
public class DataLayerTests : IDisposable
{
    /// <summary>
    /// Contact IDs kept as strings; the lookups below pass them as strings and also as Guid values.
    /// </summary>
    const string Jonathan = "6f1e2a10-0000-4000-8000-000000000011", Sarah = "6f1e2a10-0000-4000-8000-000000000012";
    /// <summary>
    /// A GUID in "N" form (32 hex digits, no hyphens) gives each instance its own folder under the
    /// temp path, so tests never share files.
    /// </summary>
    readonly string folder = Path.Combine(Path.GetTempPath(), "ixvivex-" + Guid.NewGuid().ToString("N"));
    readonly ActLibrary al;

    /// <summary>
    /// The data file is copied before it is opened, so writes made by a test reach only the copy,
    /// never the shared file.
    /// </summary>
    public DataLayerTests()
    {
        Directory.CreateDirectory(folder);
        string data = Path.Combine(folder, "ActData.xml");
        File.Copy(ActFramework.DataFile, data);
        al = new ActLibrary(ActFramework.Open(data, "Chris"));
    }

    /// <summary>
    /// Recursive delete also removes anything a test writes under the folder, such as the Logs
    /// subfolder.
    /// </summary>
    public void Dispose() => Directory.Delete(folder, true);

    [Fact]
    public void ContactLookupById_FindsTheContact_AnUnknownIdGivesNull()
    {
        Assert.Equal("Jonathan", al.Contacts.getField_String(al.Contacts.GetContactBy_Id(Jonathan), "First Name"));
        // A newly generated GUID matches no record, so the lookup returns null rather than
        // throwing.
        Assert.Null(al.Contacts.GetContactBy_Id(Guid.NewGuid()));
    }

    [Fact]
    public void TextDateAndYesNoFields_WrittenAndSaved_AreReadBackThroughAFreshLookup()
    {
        Contact sarah = al.Contacts.GetContactBy_Id(Sarah);
        // The 70-character value is longer than the field, so the read-back checks that it is
        // truncated, not refused.
        al.Contacts.setField(sarah, "Title", new string('x', 70));
        // The explicit format reads day first: "30/06/1975" parsed with dd/MM/yyyy gives 30 June
        // 1975.
        al.Contacts.setField(sarah, "Birth Date", "30/06/1975", "dd/MM/yyyy");
        // The string "Yes" goes into a yes/no field and is read back as the boolean true.
        al.Contacts.setField(sarah, "Newsletter", "Yes");
        // Update saves the record, so the lookup below reads the stored values and not this
        // in-memory object.
        sarah.Update();

        Contact again = al.Contacts.GetContactBy_Id(Sarah);
        Assert.Equal(new string('x', 64), al.Contacts.getField_String(again, "Title")); // cut to the field's size
        Assert.Equal(new DateTime(1975, 6, 30), al.Contacts.getField_DateTime(again, "Birth Date"));
        Assert.True(al.Contacts.getField_Bool(again, "Newsletter"));
    }

    [Fact]
    public void PhoneField_TakesTheCountryCodeOfTheRecordsCountry_AndSurvivesTheSave()
    {
        Contact sarah = al.Contacts.GetContactBy_Id(Sarah); // Sydney, Australia
        // The number has no country prefix; the field takes it from the record's country, so
        // Australia gives 61 and "+61 0412 345 678", with the leading zero kept.
        al.Contacts.setField(sarah, "Mobile Phone", "0412 345 678");
        sarah.Update();

        Act.Framework.Phones.PhoneNumber phone = al.Contacts.getField_Phone(al.Contacts.GetContactBy_Id(Sarah), "Mobile Phone");
        Assert.Equal(61, phone.CountryCode);
        Assert.Equal("+61 0412 345 678", phone.FormattedNumber);
    }

    [Fact]
    public void NewHistory_IsStoredWithItsType_ForTheGivenContact()
    {
        HistoryType type = al.Histories.GetHistoryType("Call Completed");
        ContactList contacts = al.actfwk.Contacts.GetContactsByID(null, new[] { new Guid(Jonathan) });
        // A fixed start makes the expected end exact: 10:00 plus 90 minutes is 11:30.
        DateTime start = new DateTime(2026, 3, 2, 10, 0, 0);

        al.Histories.NewHistory(type, start, _DurationMinutes: 90, _Regarding: "Follow-up", _Contacts: contacts);

        // Single also shows that the fresh copy holds no earlier history for this contact.
        History h = al.actfwk.Histories.GetHistories(null, contacts[0], null).Cast<History>().Single();
        Assert.Equal("Call Completed", h.HistoryType.Name);
        Assert.Equal("Follow-up", h.Regarding);
        Assert.Equal(start.AddMinutes(90), h.EndTime);
        // No manager is passed, so the history's record manager is the logged-on user.
        Assert.Equal(al.actfwk.CurrentUser.ID, h.ManageUserID);
    }

    [Fact]
    public void NewHistory_WithAMissingAttachment_ThrowsBeforeAnyHistoryIsStored()
    {
        ContactList contacts = al.actfwk.Contacts.GetContactsByID(null, new[] { new Guid(Jonathan) });

        // The attachment path points into the test folder, where no such file exists.
        Assert.Throws<FileNotFoundException>(() => al.Histories.NewHistory(al.Histories.GetHistoryType("Note"), null, 0,
            _AttachmentFilename: Path.Combine(folder, "missing.txt"), _Contacts: contacts));

        // Nothing is stored, so the failure happens before any partial history is written.
        Assert.Empty(al.actfwk.Histories.GetHistories(null, contacts[0], null).Cast<History>());
    }

    [Fact]
    public void NewCustomActivityType_MakesItsHistoryTypesFindableByName_AndUnderTheType()
    {
        var sms = al.Activities.newCustomActivityType("SMS", new[] { "SMS Sent", "SMS Reply", "SMS Alert", "SMS Error" });

        Assert.Equal("SMS", sms.Name);
        Assert.Equal("SMS Reply", al.Histories.GetHistoryType("SMS Reply").Name); // the replies check looks it up by name
        // The lookup scoped to an activity type ignores case: "sms error" finds "SMS Error".
        Assert.Equal("SMS Error", al.Histories.GetHistoryType(sms, "sms error").Name);
        // A history type that belongs to a different activity type is not found under SMS.
        Assert.Null(al.Histories.GetHistoryType(sms, "Call Completed"));
    }

    [Fact]
    public void TextMerge_FillsMyRecordAndRecordManagerPlaceholders_AndAppliesTheCaseSuffix()
    {
        TextMerge merge = new TextMerge(al);

        // Chris is logged on; Sarah's record manager is Allison.
        string text = merge.MergeText("Hi [c:First Name:upper], [my:First Name] for [rm:Last Name][unknown:x].", al.Contacts.GetContactBy_Id(Sarah));

        // The :upper suffix capitalises the contact's first name, my: reads the logged-on user,
        // rm: reads the record manager's last name, and the unknown prefix is replaced by nothing.
        Assert.Equal("Hi SARAH, Chris for Mikola.", text);
    }

    [Fact]
    public void Logging_WritesLinesToItsFile_AndErrorsToTheErrorFile()
    {
        // Logging is static, so this test changes state that other tests in the same process read.
        Logging.StartLogging(Path.Combine(folder, "Logs", "ixvivex.log"), true);
        try
        {
            Logging.WriteLine("Checked 3 replies", false);
            // The error line is written to both files: it appears in the main log and in the error
            // log.
            Logging.WriteLine("Gateway refused", false, isError: true);
        }
        finally { Logging.EndLogging(); }
        // An error after the log has ended goes to the same error file, after the earlier one.
        Logging.WriteError("Reply check failed", false);
        Logging.EndLogging();

        // The actual file name is the given base name followed by an underscore and more
        // characters, so the name is checked by its prefix.
        Assert.StartsWith(Path.Combine(folder, "Logs", "ixvivex_"), Logging.Filename);
        Assert.Equal(new[] { "Checked 3 replies", "Gateway refused" }, File.ReadAllLines(Logging.Filename));
        // The error file name is derived from the log name: ".../ixvivex_X.log" becomes
        // ".../ixvivex_X_Error.log".
        Assert.Equal(new[] { "Gateway refused", "Reply check failed" }, File.ReadAllLines(Path.ChangeExtension(Logging.Filename, null) + "_Error.log"));
    }

    [Fact]
    public void NewContactField_WhoseSaveFails_LeavesTheDatabaseUnlocked_AndIsNotMadeWhileAnotherUserIsOn()
    {
        DBFields fields = new DBFields(al.actfwk);

        // Creating a field named Email fails its save; isDBLocked being false afterwards shows
        // that the lock taken for the change was released on that failure.
        Assert.Throws<InvalidOperationException>(() => fields.newContactField("Email", Act.Framework.Database.FieldDataType.Character, false, false, false));
        Assert.False(al.actDB.isDBLocked);

        // A second user opened on the same file makes newContactField return null instead of
        // creating the field.
        ActFramework.Open(Path.Combine(folder, "ActData.xml"), "Allison");
        Assert.Null(fields.newContactField("SMS Opt Out", Act.Framework.Database.FieldDataType.YesNo, false, false, false));
    }
}
