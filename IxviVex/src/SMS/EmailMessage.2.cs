/*
 * Holds the fields of a message and its reply, with names, dates, a phone number, an error message
 * and a history flag.
 */
namespace IxviVex.SMS
{
  public class EmailMessage
  {
    public string to { get; set; }
    public string originalMessage { get; set; }
    public string replyMessage { get; set; }
    public string originalDate { get; set; }
    public string replyDate { get; set; }
    public string replyPhoneNumber { get; set; }

    /// <summary>
    /// Unlike most of the other values here, this cannot be null and starts as false.
    /// </summary>
    public bool historyRecorded { get; set; }

    public string replierName { get; set; }
    public string senderName { get; set; }
    public string errorMessage { get; set; }
  }
}
