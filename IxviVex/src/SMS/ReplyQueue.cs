/*
 * Keeps received replies, each paired with a received date, in a public list and writes them to a
 * text file. The constructor loads the list through readReplyQueue, which returns an empty list.
 * LockQueue and unLockQueue open and close a separate FileStream on the same path, apart from
 * writeQueue.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace IxviVex.SMS
{
    public class ReplyQueueItem
    {
        public PrinoLio_Reply reply;
        public DateTime? receivedDate;
        public ReplyQueueItem(DateTime? _RecDate, PrinoLio_Reply _Reply)
        {
            this.reply = _Reply;
            this.receivedDate = _RecDate;
        }
    }
    public class ReplyQueue
    {
        string filename = null;
        private FileStream Q = null;
        bool addHeader = false;
        public List<ReplyQueueItem> replyQ;

        public ReplyQueue(string _QFilename)
        {
            filename = _QFilename;
            replyQ = readReplyQueue();
        }

        public List<ReplyQueueItem> readReplyQueue()
        {
            return new List<ReplyQueueItem>();
        }
        public void writeQueue()
        {
            StreamWriter Q = new StreamWriter(filename, false);
            Q.WriteLine("");
            foreach (ReplyQueueItem replyItem in replyQ)
            {
                // Each row holds the short reply date, message id, quoted message text and phone
                // number; receivedDate is not written. Every reply must be non-null with a
                // ReplyDate set, or .Value throws.
                Q.WriteLine("{0},{1},\"{2}\",{3}", new object[]{replyItem.reply.ReplyDate.Value.ToShortDateString(), replyItem.reply.MessageID, replyItem.reply.MessageText, replyItem.reply.PhoneNumber});
            }
            Q.Flush();
            Q.Close();
        }

        public void LockQueue()
        {
            // addHeader becomes true only when the file does not yet exist.
            addHeader = !File.Exists(filename);
            // FileMode.Create empties an existing file. FileShare.ReadWrite lets other opens read
            // and write while this stream is held.
            Q = new FileStream(filename, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite);
        }

        public void unLockQueue()
        {
            // Skips closing when LockQueue was never called.
            if (Q != null)
            {
                Q.Close();
            }
        }
    }
}
