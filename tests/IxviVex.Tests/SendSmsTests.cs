// Send SMS and database initialisation below the WPF-bound methods. ActPluginMain.mnuSendSMS
// and PrinoLioDesktop.SendSMS(List<sms>, out ContactList) name WPF, so the tests take the send form's
// messages to the gateway stand-in through SMSProvider.SendMessages (what SendSMS calls) and record
// each accepted message as SendSMS then does (recordHistory, SetLastSent).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using Act.Framework.Companies;
using Act.Framework.Contacts;
using Act.Framework.Histories;
using Act.UI;
using IxviVex;
using IxviVex.SMS;
using MessageMedia.Messages.Exceptions;
using MessageMedia.Messages.Models;
using Newtonsoft.Json.Linq;
using SmsGateway;
using Xunit;

/// <summary>
/// Every test gets a new driver and gateway, because xUnit builds a new instance for each test.
/// </summary>
public class SendSmsTests : IDisposable
{
    /// <summary>
    /// The default driver already has the SMS activity type and its four history types.
    /// </summary>
    readonly FormDriver d = new FormDriver();
    readonly GatewayServer gateway = new GatewayServer();
    PrinoLioDesktop Desktop => d.Desktop;

    /// <summary>An account activated in Account Settings against the gateway stand-in, with the last-sent field and a default template.</summary>
    public SendSmsTests()
    {
        int port = FormDriver.FreePort();
        gateway.Start(port, "KEY1", "SECRET1");
        Assert.Equal(LanguageStrings.frmSMSConfig_SMSProgramActivated, d.ActivateAccount("http://127.0.0.1:" + port, "KEY1", "SECRET1"));
        // The template file sits in the test folder; [contact:First Name] is merged separately for
        // each recipient.
        Desktop.settings.DefaultTemplate = Path.Combine(d.Folder, "SMS_TEMPLATE.txt");
        File.WriteAllText(Desktop.settings.DefaultTemplate, "Hello [contact:First Name], your order is ready.");
        // Returns true once the last-sent field exists; LastSent reads that field.
        Assert.True(Desktop.enableLastSent());
    }

    public void Dispose()
    {
        gateway.Stop();
        d.Dispose();
    }

    Contact ContactNamed(string name) => Desktop.al.actfwk.Contacts.GetContacts(null).Cast<Contact>().Single(c => c.FullName == name);

    Company CompanyNamed(string name) => Desktop.al.actfwk.Companies.GetCompanies(null).Cast<Company>().Single(c => c.Name == name);

    /// <summary>
    /// Histories of every type are returned, so an unexpected extra entry would fail the Single
    /// checks.
    /// </summary>
    History[] Histories(Contact contact) => Desktop.al.actfwk.Histories.GetHistories(null, contact, null).Cast<History>().ToArray();

    object LastSent(Contact contact) => Desktop.al.Contacts.GetContactFieldDescriptor("SMS Last Sent").GetValue(contact);

    /// <summary>What SendSMS(List&lt;sms&gt;, out ContactList) does: the batch, then each accepted message recorded.</summary>
    List<Message> Send(List<sms> messages)
    {
        // The total sent count is discarded; only the accepted messages are recorded.
        List<Message> sent = Desktop.smsProvider.SendMessages(messages, out int _);
        foreach (Message m in sent)
        {
            // ExtractMetaData is private and may have overloads, so the one taking a Message is
            // chosen by its parameter types.
            MetaData metaData = (MetaData)typeof(PrinoLioDesktop).GetMethod("ExtractMetaData", BindingFlags.NonPublic | BindingFlags.Instance, null, new[] { typeof(Message) }, null).Invoke(Desktop, new object[] { m });
            Contact contact = Desktop.al.Contacts.GetContactBy_Id(metaData.contactId);
            // The sender is the logged-on user's contact, and the reply-to address comes from the
            // desktop.
            Desktop.recordHistory(contact, Desktop.al.actfwk.CurrentUser.Contact, m.DestinationNumber, m.Content, m.MessageId.ToString(), Desktop.getMyReplyToEmailAddress(), ActionType.Send);
            Desktop.SetLastSent(contact, DateTime.Now);
        }
        return sent;
    }

    [Fact]
    public void SendSms_ToTheCurrentContact_ReachesTheGatewayMerged_AndRecordsItsHistoryAndLastSent()
    {
        Contact jonathan = ContactNamed("Jonathan Sanchez");
        // SMSform with no arguments addresses the application's current contact, which is set
        // here.
        d.App.ApplicationState.CurrentContact = jonathan;
        SMSform form = new SMSform();

        // The template is already merged when the form is built.
        Assert.Equal("Hello Jonathan, your order is ready.", form.txtMessage.Text);
        Send(form.getMessages());

        JObject received = gateway.Messages.Single();
        Assert.Equal("+447700900011", (string)received["destination_number"]);
        Assert.Equal("Hello Jonathan, your order is ready.", (string)received["content"]);
        // ToString() uses the default "D" form, which is the same hyphenated text as "d".
        Assert.Equal(jonathan.ID.ToString(), (string)received["metadata"]["contactId"]);
        History history = Histories(jonathan).Single();
        Assert.Equal("SMS Sent", history.HistoryType.Name);
        Assert.Equal("Hello Jonathan, your order is ready.", history.Details);
        Assert.Equal(DateTime.Today, ((DateTime)LastSent(jonathan)).Date);
    }

    [Fact]
    public void SendSms_ToTheCurrentCompany_SendsEachContactItsOwnText_AndRecordsBothHistories()
    {
        // The company constructor addresses each contact of the company.
        SMSform form = new SMSform(CompanyNamed("Brandee's Bakery"));

        List<Message> sent = Send(form.getMessages());

        Assert.Equal(2, sent.Count);
        // Sorting makes the check independent of the order in which the messages were sent.
        Assert.Equal(new[] { "+33612345603 Hello Juliette, your order is ready.", "+447700900011 Hello Jonathan, your order is ready." },
            gateway.Messages.Select(m => m["destination_number"] + " " + m["content"]).OrderBy(s => s));
        foreach (string name in new[] { "Juliette Rosseux", "Jonathan Sanchez" })
        {
            History history = Histories(ContactNamed(name)).Single();
            Assert.Equal("SMS Sent", history.HistoryType.Name);
            // The expected first name is the first word of the full name.
            Assert.Equal("Hello " + name.Split(' ')[0] + ", your order is ready.", history.Details);
            Assert.NotNull(LastSent(ContactNamed(name)));
        }
    }

    [Fact]
    public void Recipients_WithoutAMobileNumberOrOptedOut_AreNotSentTo()
    {
        Assert.True(Desktop.enableOptOut());
        Contact allison = ContactNamed("Allison Mikola");
        // The opt-out flag is saved before the form is built, so the form's recipient filter sees
        // it.
        Desktop.al.Contacts.setField(allison, "SMS Opt Out", true);
        allison.Save();

        // Circle Pictures: Chris and Allison have mobiles, Sarah only a telephone.
        List<sms> messages = new SMSform(CompanyNamed("Circle Pictures")).getMessages();

        // Of the company's three contacts, one is opted out and one has no mobile number, so one
        // recipient is left.
        Assert.Equal(new[] { "Chris Huffman" }, messages.Select(m => m.contactName));
    }

    [Fact]
    public void ALookupOverThePerSendLimit_CanBeSentOnlyWithTheOverride()
    {
        // With a limit of 1 and two contacts at the company, the lookup is over the limit.
        Desktop.settings.maxMessagesPerSend = 1;
        SMSform form = new SMSform(CompanyNamed("Brandee's Bakery"));

        Assert.False(form.btnSend.Enabled);
        form.chkOverrideLimit.Checked = true;
        Assert.True(form.btnSend.Enabled);
    }

    [Fact]
    public void GatewayRefusingTheCredentials_SendsNothing_RecordsNoHistory_AndIsLogged()
    {
        Contact jonathan = ContactNamed("Jonathan Sanchez");
        d.App.ApplicationState.CurrentContact = jonathan;
        List<sms> messages = new SMSform().getMessages();
        // The wrong secret makes the gateway answer 401, so nothing is accepted.
        Desktop.settings.SetSecret("WRONG");
        Logging.storeCurrentLog = true;
        // A fresh in-memory log, so the checks below see only this send.
        Logging.CurrentLog = new StringBuilder();

        // ThrowsAny also accepts exception types derived from APIException.
        APIException refused = Assert.ThrowsAny<APIException>(() => Send(messages));

        Assert.Equal(401, refused.ResponseCode);
        Assert.Contains("401", Logging.CurrentLog.ToString());
        Assert.Empty(gateway.Messages);
        Assert.Empty(Histories(jonathan));
        // The field stays null because SetLastSent is never reached.
        Assert.Null(LastSent(jonathan));
    }

    [Fact]
    public void GatewayRefusingTheMessage_400_RecordsNoHistory_AndIsLogged_ButTheEarlierPagesOfABatchAreKept()
    {
        Contact jonathan = ContactNamed("Jonathan Sanchez");
        d.App.ApplicationState.CurrentContact = jonathan;
        // An empty template gives a message with empty content, which the gateway refuses with 400
        // "content: required".
        File.WriteAllText(Desktop.settings.DefaultTemplate, "");
        List<sms> messages = new SMSform().getMessages();
        Logging.storeCurrentLog = true;
        Logging.CurrentLog = new StringBuilder();

        Exception refused = Assert.ThrowsAny<Exception>(() => Send(messages));

        Assert.Contains("content: required", refused.Message);
        Assert.Contains("Error : Invalid message", Logging.CurrentLog.ToString());
        Assert.Empty(gateway.Messages);
        Assert.Empty(Histories(jonathan));

        // A page of 100 goes out first; the refused message then fails the last page, or a later full page.
        sms valid = new sms { contactId = jonathan.ID.ToString("d"), contactName = jonathan.FullName, phoneNumber = "+447700900011", message = "Hello" };
        // 100 valid messages plus the refused one form a page of 100, which is accepted, and then
        // a page of 1, which is refused; the 100 already accepted are returned.
        Assert.Equal(100, Send(Enumerable.Repeat(valid, 100).Concat(messages).ToList()).Count);
        // 100 valid, the refused one and 99 valid make 200: the first page is accepted and the
        // second, which holds the refused message, fails; 100 are returned and totalSent is also
        // 100.
        Assert.Equal(100, Desktop.smsProvider.SendMessages(Enumerable.Repeat(valid, 100).Concat(messages).Concat(Enumerable.Repeat(valid, 99)).ToList(), out int totalSent).Count);
        Assert.Equal(100, totalSent);
        // The 100 histories come from the earlier Send; SendMessages called directly records none.
        Assert.Equal(100, Histories(jonathan).Length);
    }

    [Fact]
    public void MessageCount_SplitsTheTextIntoCredits_PerRecipientOfTheLookup()
    {
        SMSform form = new SMSform();
        form.txtMessage.Text = new string('a', 160);
        // 160 plain characters take one credit.
        Assert.EndsWith("(1 Message)", form.lblCount.Text);
        form.txtMessage.Text = new string('a', 161);
        // 161 take two.
        Assert.EndsWith("(2 Messages)", form.lblCount.Text);
        form.txtMessage.Text = new string('é', 71);
        // The code counts é as Unicode: 71 such characters take two credits, while 160 of 'a' take
        // one.
        Assert.EndsWith("(2 Messages) Unicode", form.lblCount.Text);

        // Brandee's Bakery has two contacts: each gets its own copy.
        form = new SMSform(CompanyNamed("Brandee's Bakery"));
        form.txtMessage.Text = new string('a', 161);
        // Two contacts times two credits each gives 4.
        Assert.EndsWith("(4 Messages)", form.lblCount.Text);
    }
}

/// <summary>
/// The driver is built without the SMS activity type, so the database starts uninitialised.
/// </summary>
public class DatabaseInitialisationTests : IDisposable
{
    readonly FormDriver d = new FormDriver(smsActivityType: false);

    public void Dispose() => d.Dispose();

    [Fact]
    public void InitialiseDatabase_AddsTheSmsActivityTypeAndItsFourResults_ASecondRunChangesNothing()
    {
        Act.Framework.ActFramework fw = d.Desktop.al.actfwk;
        Assert.False(d.Desktop.isDatabaseInitialised(out string _, true));

        // The three out values are discarded; only the returned result is checked.
        Assert.True(d.Desktop.InitialiseDatabase(out string _, out string _, out bool _));

        var sms = fw.Activities.GetActivityType("SMS");
        // The names are sorted, so the check does not depend on the order in which the history
        // types are listed.
        Assert.Equal(new[] { "SMS Alert", "SMS Error", "SMS Reply", "SMS Sent" }, fw.Histories.GetHistoryTypes(sms, false, true).Select(h => h.Name).OrderBy(n => n));
        // The error text is the assertion's message if the check fails.
        Assert.True(d.Desktop.isDatabaseInitialised(out string errors), errors);
        // The activity types are counted before the second run, to compare afterwards.
        int activityTypes = fw.Activities.GetActivityTypes().Length;

        Assert.True(d.Desktop.InitialiseDatabase(out string _, out string _, out bool _));

        // A second run adds no activity type and no history type, so initialisation can safely be
        // repeated.
        Assert.Equal(activityTypes, fw.Activities.GetActivityTypes().Length);
        Assert.Equal(4, fw.Histories.GetHistoryTypes(sms, false, true).Length);
    }

    [Fact]
    public void DatabaseInitialisation_NeedsAnAdministratorOrManager()
    {
        // Juliette is a Standard user of the same database.
        ActUI juliette = new ActUI(new ActApplication(Act.Framework.ActFramework.Open(d.DataFile, "Juliette")));
        PrinoLioDesktop desktop = new PrinoLioDesktop(juliette, new SMSProvider());

        Assert.False(desktop.isDatabaseInitialised(out string errors, true));
        // The refusal is reported through the errors text, which must match exactly.
        Assert.Equal("Insufficient access rights", errors);
    }
}
