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
            StreamWriter Q = new StreamWriter(filename, false);
            Q.WriteLine("");
            foreach (ReplyEmailItem replyItem in emailQ)
            {
                Q.WriteLine("{0},{1},{2},{3},{4}",
                    CsvField(replyItem.LastAttempt),
                    CsvField(replyItem.SendTo),
                    CsvField(replyItem.EmailSubject),
                    CsvField(replyItem.EmailBody),
                    CsvField(replyItem.Error));
            }
            Q.Flush();
            Q.Close();
        }

        private static string CsvField(object value)
        {
            string s = value == null ? "" : value.ToString();
            if (s.IndexOfAny(new[] { ',', '"', '\r', '\n' }) < 0) return s;
            return "\"" + s.Replace("\"", "\"\"") + "\"";
        }
    }
}
