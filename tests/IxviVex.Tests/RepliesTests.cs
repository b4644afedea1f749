// Check for Replies and the automatic check below the WPF-bound methods. PrinoLioDesktop.CheckForReplies
// names WPF, so the tests run what it starts after its trial and credential checks: the worker BgwReplies_DoWork,
// then its completion handler, against the gateway stand-in. Replies are queued at the gateway for messages sent
// through SMSProvider.SendMessages (the plug-in's metadata) or, for other senders, through SinchSMS.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using Act.Framework.Contacts;
using Act.Framework.Histories;
using IxviVex;
using IxviVex.SMS;
using Newtonsoft.Json.Linq;
using SmsGateway;
using Xunit;

/// <summary>
/// Every test gets a new driver, gateway and port, because xUnit builds a new instance for each
/// test.
/// </summary>
public class RepliesTests : IDisposable
{
    /// <summary>
    /// Field initialisers run in order, so the driver and its desktop exist before the port is
    /// chosen and the gateway started.
    /// </summary>
    readonly FormDriver d = new FormDriver();
    readonly GatewayServer gateway = new GatewayServer();
    /// <summary>
    /// FreePort releases the port straight away, and the constructor then starts the gateway on it.
    /// </summary>
    readonly string url = "http://127.0.0.1:" + FormDriver.FreePort();
    PrinoLioDesktop Desktop => d.Desktop;

    /// <summary>An account activated in Account Settings against the gateway stand-in, with the opt-out and last-received fields; the log kept in memory.</summary>
    public RepliesTests()
    {
        // The gateway accepts only this key and secret; the same pair is then typed into Account
        // Settings, so activation succeeds.
        gateway.Start(new Uri(url).Port, "KEY1", "SECRET1");
        // ActivateAccount returns the first message shown, which here must be the activation
        // message.
        Assert.Equal(LanguageStrings.frmSMSConfig_SMSProgramActivated, d.ActivateAccount(url, "KEY1", "SECRET1"));
        // Both calls return true once the opt-out and last-received contact fields are in place;
        // the tests below read those fields.
        Assert.True(Desktop.enableOptOut());
        Assert.True(Desktop.enableLastReceived());
        // The true argument keeps the log in memory, so the tests can search Logging.CurrentLog.
        Logging.StartLogging(Path.Combine(d.Folder, "Logs", "replies.log"), true);
    }

    public void Dispose()
    {
        // The automatic check is stopped first, so no timer firing can run against the stopped
        // gateway or the deleted folder.
        Desktop.disableAutoCheck4Replies();
        Logging.EndLogging();
        gateway.Stop();
        d.Dispose();
    }


    /// <summary>
    /// Single throws if no contact, or more than one, has this full name.
    /// </summary>
    Contact ContactNamed(string name) => Desktop.al.actfwk.Contacts.GetContacts(null).Cast<Contact>().Single(c => c.FullName == name);

    /// <summary>
    /// Only histories of type "SMS Reply" are counted, so the sent histories on the same contact
    /// are left out.
    /// </summary>
    History[] ReplyHistories(Contact contact) => Desktop.al.actfwk.Histories.GetHistories(null, contact, null).Cast<History>().Where(h => h.HistoryType.Name == "SMS Reply").ToArray();

    /// <summary>
    /// The value is read through the field descriptor of the custom field created in the
    /// constructor.
    /// </summary>
    object LastReceived(Contact contact) => Desktop.al.Contacts.GetContactFieldDescriptor("SMS Last Received").GetValue(contact);

    /// <summary>Sent as Send SMS sends (SMSProvider.SendMessages): the message carries the plug-in's metadata.</summary>
    string Send(Contact contact, string phone)
    {
        // The contact ID in "d" form (hyphenated) travels in the message metadata, and a reply is
        // matched to its contact by it.
        sms message = new sms { contactId = contact.ID.ToString("d"), contactName = contact.FullName, contactCompany = contact.Company, phoneNumber = phone, message = "Can we meet on Monday?" };
        // One message goes in, so Single takes the one accepted Message; its id is what a reply
        // refers to.
        return Desktop.smsProvider.SendMessages(new List<sms> { message }, out int _).Single().MessageId.Value.ToString("d");
    }

    /// <summary>Sent by another sender through SinchSMS, with the given metadata or none.</summary>
    string SendFromElsewhere(string phone, JObject metadata)
    {
        // Raw gateway JSON is used here, so these messages carry no metadata unless some is given.
        JObject message = new JObject { ["content"] = "Hello", ["destination_number"] = phone, ["format"] = "SMS" };
        // A null argument leaves the metadata key out entirely, which is the case of the
        // reply-without-metadata test.
        if (metadata != null) message["metadata"] = metadata;
        // Credentials and base URL are set before every send, so these calls reach the local
        // gateway with the account that was activated.
        ActTest.SinchSMS.SetCredentials("KEY1", "SECRET1", url);
        // .Result blocks until the asynchronous send has finished and the response text is back.
        string answer = ActTest.SinchSMS.SendMessagesAsync(new JObject { ["messages"] = new JArray(message) }.ToString(Newtonsoft.Json.Formatting.None)).Result;
        return (string)JObject.Parse(answer)["messages"][0]["message_id"];
    }

    /// <summary>The phone answers a sent message (the gateway's own test request).</summary>
    void Answer(string messageId, string phone, string content)
    {
        // Posting to /test/replies queues a reply at the gateway for the given message id, as if
        // the phone had answered.
        using (WebClient web = new WebClient())
            web.UploadString(url + "/test/replies", new JObject { ["message_id"] = messageId, ["source_number"] = phone, ["content"] = content }.ToString());
    }

    /// <summary>
    /// What CheckForReplies starts: the worker with its argument on a pool thread (as a BackgroundWorker runs it),
    /// then the completion handler with its outcome.
    /// </summary>
    (string result, Exception error) Check(bool showSummary = true)
    {
        // The showSummary flag is the worker's argument, just as RunWorkerAsync would pass it.
        DoWorkEventArgs work = new DoWorkEventArgs(showSummary);
        Exception error = null;
        // Task.Wait wraps an exception in AggregateException; its inner exception is the worker's
        // own, since Call already removes the reflection wrapper.
        try { Task.Run(() => FormDriver.Call(Desktop, "BgwReplies_DoWork", null, work)).Wait(); }
        catch (AggregateException e) { error = e.InnerException; }
        // On error no result is passed, just as BackgroundWorker reports a failed worker.
        FormDriver.Call(Desktop, "BgwReplies_RunWorkerCompleted", null, new RunWorkerCompletedEventArgs(error == null ? work.Result : null, error, false));
        // The result is null when the worker threw or set no string.
        return (work.Result as string, error);
    }

    [Fact]
    public void CheckForReplies_RecordsEachReplyOnItsContact_SetsLastReceived_AndConfirmsIt()
    {
        Contact jonathan = ContactNamed("Jonathan Sanchez"), allison = ContactNamed("Allison Mikola");
        Answer(Send(jonathan, "+447700900011"), "+447700900011", "Yes, Monday suits me");
        Answer(Send(allison, "+15550100002"), "+15550100002", "Tuesday please");

        (string result, Exception error) = Check();

        Assert.Null(error);
        // The summary counts the replies handled: two queued replies give "2 message replies
        // processed."
        Assert.Equal("2 message replies processed.", result);
        History reply = Assert.Single(ReplyHistories(jonathan));
        Assert.Equal("Yes, Monday suits me", reply.Details);
        Assert.Contains("+447700900011", reply.Regarding);
        Assert.Equal("Tuesday please", Assert.Single(ReplyHistories(allison)).Details);
        Assert.IsType<DateTime>(LastReceived(jonathan));
        Assert.IsType<DateTime>(LastReceived(allison));
        // Each handled reply is confirmed at the gateway, which removes it from the queue; a
        // second check therefore finds nothing and adds no duplicate history.
        Assert.Empty(gateway.Replies);
        Assert.Equal("No message replies were found.", Check().result);
        Assert.Single(ReplyHistories(jonathan));
    }

    [Fact]
    public void ReplyForAnotherDatabase_IsSkipped_AndLeftUnconfirmed()
    {
        Contact jonathan = ContactNamed("Jonathan Sanchez");
        // The dbName differs from the open database, so the reply belongs elsewhere even though
        // the contact ID exists here.
        JObject metadata = new JObject { ["dbName"] = "Another Database", ["contactId"] = jonathan.ID.ToString("d") };
        Answer(SendFromElsewhere("+447700900011", metadata), "+447700900011", "Yes");

        (string result, Exception error) = Check();

        Assert.Null(error);
        Assert.Equal("No message replies were found.", result);
        Assert.Empty(ReplyHistories(jonathan));
        // The skipped reply is not confirmed, so it stays queued at the gateway.
        Assert.Single(gateway.Replies);
    }

    [Fact]
    public void ReplyWithoutMetadata_IsSkipped_AndTheRepliesAfterItAreStillHandled()
    {
        Contact allison = ContactNamed("Allison Mikola");
        // This reply has no metadata and is queued before the matched one, which shows that a
        // skipped reply does not end the loop.
        Answer(SendFromElsewhere("+447700900099", null), "+447700900099", "Who is this?");
        Answer(Send(allison, "+15550100002"), "+15550100002", "Yes");

        (string result, Exception error) = Check();

        Assert.Null(error);
        Assert.Equal("1 message replies processed.", result);
        Assert.Single(ReplyHistories(allison));
        // Only the skipped reply is left at the gateway.
        Assert.Equal("Who is this?", (string)Assert.Single(gateway.Replies)["content"]);
    }

    [Fact]
    public void OptOutReply_SetsTheContactsOptOutField_OnlyForTheWholeWord()
    {
        Contact allison = ContactNamed("Allison Mikola"), jonathan = ContactNamed("Jonathan Sanchez");
        // A reply of just "stop" counts as opting out, but the same word at the start of a longer
        // sentence does not.
        Answer(Send(allison, "+15550100002"), "+15550100002", "stop");
        Answer(Send(jonathan, "+447700900011"), "+447700900011", "stop calling on Mondays");

        Check();

        // The contacts are looked up again, so the saved field values are what gets read.
        Assert.True(Desktop.hasOptedOut(ContactNamed("Allison Mikola")));
        Assert.False(Desktop.hasOptedOut(ContactNamed("Jonathan Sanchez")));
        // An opt-out reply is still recorded as a reply history.
        Assert.Single(ReplyHistories(allison));
    }

    [Fact]
    public void Reply_IsForwardedOnlyWhenTheSettingsAskForIt_AndAFailedForwardIsLogged_NotFatal()
    {
        // The forward posts to the mail service's fixed address (api.example), which no test may call:
        // with no account id it fails before posting.
        Assert.Null(Desktop.settings.accountId);
        Contact jonathan = ContactNamed("Jonathan Sanchez");
        string sent = Send(jonathan, "+447700900011");
        // With EmailReplies off, no forward is tried, so the log holds no forward entry.
        Desktop.settings.EmailReplies = false;
        Answer(sent, "+447700900011", "First");

        Check();
        // CurrentLog builds up across both checks, so this check must come before the second one.
        Assert.DoesNotContain("Reply forward", Logging.CurrentLog.ToString());

        Desktop.settings.EmailReplies = true;
        Answer(sent, "+447700900011", "Second");
        (string result, Exception error) = Check();

        Assert.Null(error);
        // The failed forward is only logged: both replies are still recorded and confirmed at the
        // gateway.
        Assert.Contains("Reply forward failed.", Logging.CurrentLog.ToString());
        Assert.Equal(2, ReplyHistories(jonathan).Length);
        Assert.Empty(gateway.Replies);
    }

    [Fact]
    public void Reply_IsMatchedToTheRepliersOwnLastSentMessage_NotAnotherContactsNewerOne()
    {
        Contact jonathan = ContactNamed("Jonathan Sanchez"), allison = ContactNamed("Allison Mikola");
        // The pause gives the second sent history a later time, so the newest sent message overall
        // belongs to the other contact.
        Desktop.recordHistory(jonathan, null, "+447700900011", "For Jonathan", "1", null, ActionType.Send);
        Thread.Sleep(20);
        Desktop.recordHistory(allison, null, "+15550100002", "For Allison", "2", null, ActionType.Send);
        MessageMedia.Messages.Models.Reply reply = new MessageMedia.Messages.Models.Reply { Content = "Yes", SourceNumber = "+447700900011" };

        // The metadata's contact ID picks the replier, so the originating message is that
        // contact's latest sent message, not the newest one overall.
        Assert.True(Desktop.recordReplyHistory(reply, DateTime.Now, new MetaData { contactId = jonathan.ID.ToString("d") }, out Contact _, out History originatingMessage, out string _));

        Assert.Equal("For Jonathan", originatingMessage.Details);
    }

    [Fact]
    public void GatewayUnreachable_EndsTheCheckInItsError_WhichTheCompletionHandlerTakes()
    {
        // With the gateway stopped, the worker's request fails and the worker throws.
        gateway.Stop();

        (string result, Exception error) = Check();

        Assert.NotNull(error);
        Assert.Null(result);
        // The log header is written before the request, so it appears even when the request fails.
        Assert.Contains("STARTING REVIEW OF MESSAGE REPLIES", Logging.CurrentLog.ToString());
    }

    [Fact]
    public void AutomaticCheck_FiresACheckAndReArms_UntilDisabled_AndLogoffStopsIt()
    {
        // The argument is in minutes: 1 gives an interval of 60000 ms.
        Desktop.enableAutoCheck4Replies(1);
        System.Timers.Timer timer = (System.Timers.Timer)typeof(PrinoLioDesktop).GetProperty("autoreplies_timer", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(Desktop);
        Assert.Equal(60000, timer.Interval);
        // AutoReset false means the timer fires once unless its handler starts it again.
        Assert.False(timer.AutoReset);
        Assert.True(timer.Enabled);

        // Handlers run in turn, so this one runs after the plug-in's handler has re-armed the timer.
        int fired = 0;
        ManualResetEventSlim twice = new ManualResetEventSlim();
        // Elapsed runs on pool threads, so the count uses Interlocked; the second firing turns the
        // check off.
        timer.Elapsed += (s, e) => { if (Interlocked.Increment(ref fired) == 2) { Desktop.disableAutoCheck4Replies(); twice.Set(); } };
        // A 50 ms interval avoids waiting a minute for each firing.
        timer.Interval = 50;

        Assert.True(twice.Wait(10000));
        // The pause leaves room for a third firing, which must not happen once the check is
        // disabled.
        Thread.Sleep(500);
        Assert.Equal(2, fired);
        Assert.False(timer.Enabled);
        // Each firing ran CheckForReplies; under Mono it stops on entry (it names WPF) and the failure is logged.
        Assert.Equal(2, Regex.Matches(Logging.CurrentLog.ToString(), "Automatic check for replies failed").Count);

        Desktop.enableAutoCheck4Replies(1);
        ActPluginMain plugin = new ActPluginMain();
        // The logoff handler works through the private field al, so it is set by reflection to a
        // UI over the same application.
        typeof(ActPluginMain).GetField("al", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(plugin, new ActUI(d.App));
        // Logging off stops the timer that was armed just before.
        FormDriver.Call(plugin, "actapp_BeforeLogoff", null, EventArgs.Empty);
        Assert.False(timer.Enabled);
    }
}
