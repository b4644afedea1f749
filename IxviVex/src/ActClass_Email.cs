/*
 * Sends one email through the Act email connector singleton. It initializes the connector, creates
 * a draft, fills in the recipient, subject and body, then either sends the draft at once or opens
 * it for the user to finish.
 */
using System.Windows.Forms;


namespace IxviVex
{
    class ActClass_Email
    {
        ActLibrary ac;


        public void sendEmail(string toAddress, string toName, string subject, string body, bool html, bool sendnow)
        {
            // Stays -1 until NewDraft returns a draft number; every later connector call addresses
            // the same draft through it.
            int draftNo = -1;
            Act.UI.Email.EmailConnector emailConnector = Act.UI.Email.EmailConnector.Instance;

            Act.UI.Email.EmailConnector.Instance.Initialize(true, false);
            emailConnector.Initialize(true, false);

            //NEW DRAFT
            draftNo = emailConnector.NewDraft(-1);

            /////ADD TO DRAFT//////////
            emailConnector.ToAdd(draftNo, toAddress, toName, null, "");
            emailConnector.SetSubject(draftNo, subject);

            //SET BODY TEXT
            emailConnector.SetBody(draftNo, false, html == true ? Act.UI.Email.MimeType.TextHTML : Act.UI.Email.MimeType.Text, body);

            // When sendnow is true the mail goes out with no window; when it is false, sending is
            // left to the user in the draft window.
            if (sendnow)
            {
                //SEND EMAIL
                emailConnector.Send(draftNo);
            }
            else
            {
                //Open DRAFT Window
                emailConnector.OpenDraftWindow(draftNo);
            }
        }
    }
}
