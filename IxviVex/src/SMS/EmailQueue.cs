/*
 * Holds outgoing reply emails in a public list and saves them to a comma-separated text file. The
 * constructor stores the path and fills the list from readReplyQueue, which returns a new empty
 * list, so each queue starts empty. writeQueue overwrites the file with a blank first line, then
 * one row per item.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace IxviVex.SMS
{
    public class ReplyEmailItem
    {
        public string SendTo { get; set; }
        public string EmailSubject { get; set; }
        public string EmailBody { get; set; }
        public DateTime? LastAttempt { get; set; }
        public string Error { get; set; }
    }

    public class EmailQueue
    {
        string filename = null;
        private FileStream Q = null;
        bool addHeader = false;
        public List<ReplyEmailItem> emailQ;
        
        public EmailQueue(string _QFilename)
        { 
            filename = _QFilename;
            emailQ = readReplyQueue();
        }

        public List<ReplyEmailItem> readReplyQueue()
        {
            return new List<ReplyEmailItem>();
        }
        public void writeQueue()
        {
            // Passing false opens the file for overwrite, not append, so each save replaces the
            // whole file with the current list.
            StreamWriter Q = new StreamWriter(filename, false);
            Q.WriteLine("");
            foreach (ReplyEmailItem replyItem in emailQ)
            {
                // Columns are last attempt, recipient, subject, body and error, each quoted with a
                // comma as separator. Null strings become empty, and a null LastAttempt converts
                // to an empty string.
                Q.WriteLine("{0},{1},{2},{3},{4}",
                    ParseTextData.QuoteField(Convert.ToString(replyItem.LastAttempt), ','),
                    ParseTextData.QuoteField(replyItem.SendTo ?? "", ','),
                    ParseTextData.QuoteField(replyItem.EmailSubject ?? "", ','),
                    ParseTextData.QuoteField(replyItem.EmailBody ?? "", ','),
                    ParseTextData.QuoteField(replyItem.Error ?? "", ','));
            }
            Q.Flush();
            Q.Close();
        }
    }
}
