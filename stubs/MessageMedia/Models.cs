// Stand-in for the MessageMedia SDK's models: the messages, replies and requests the plug-in
// (de)serialises; the [JsonProperty] names are the REST API's wire names.
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace MessageMedia.Messages.Models
{
    /// <summary>
    /// Only SMS is listed here, while the API also has other formats such as MMS. An answer
    /// carrying another format makes StringEnumConverter throw on reading.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum FormatEnum
    {
        [EnumMember(Value = "SMS")] SMS
    }

    /// <summary>
    /// Only five statuses are listed here, while the API reports more, such as failed or rejected.
    /// Reading an unlisted status makes StringEnumConverter throw.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum StatusEnum
    {
        [EnumMember(Value = "queued")] QUEUED,
        [EnumMember(Value = "processed")] PROCESSED,
        [EnumMember(Value = "scheduled")] SCHEDULED,
        [EnumMember(Value = "submitted")] SUBMITTED,
        [EnumMember(Value = "delivered")] DELIVERED
    }

    public class Message
    {
        [JsonProperty("content")] public string Content { get; set; }
        [JsonProperty("destination_number")] public string DestinationNumber { get; set; }
        [JsonProperty("delivery_report")] public bool? DeliveryReport { get; set; }
        [JsonProperty("format")] public FormatEnum? Format { get; set; }
        [JsonProperty("metadata")] public object Metadata { get; set; }
        [JsonProperty("message_id")] public Guid? MessageId { get; set; }
        [JsonProperty("status")] public StatusEnum? Status { get; set; }
    }

    public class SendMessagesRequest
    {
        [JsonProperty("messages")] public List<Message> Messages { get; set; }
    }

    public class SendMessagesResponse
    {
        [JsonProperty("messages")] public List<Message> Messages { get; set; }
    }

    public class Reply
    {
        [JsonProperty("reply_id")] public Guid? ReplyId { get; set; }
        [JsonProperty("message_id")] public Guid? MessageId { get; set; }
        [JsonProperty("date_received")] public DateTime? DateReceived { get; set; }
        [JsonProperty("source_number")] public string SourceNumber { get; set; }
        [JsonProperty("content")] public string Content { get; set; }
        [JsonProperty("metadata")] public object Metadata { get; set; }
    }

    public class CheckRepliesResponse
    {
        [JsonProperty("replies")] public List<Reply> Replies { get; set; }
    }

    public class ConfirmRepliesAsReceivedRequest
    {
        [JsonProperty("reply_ids")] public List<string> ReplyIds { get; set; }
    }

    public class CheckDeliveryReportsResponse
    {
        [JsonProperty("delivery_reports")] public List<object> DeliveryReports { get; set; }
    }
}
