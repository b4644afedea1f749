/*
 * Builds and removes a Send SMS drop-down button on the Act! window's left docked bar, with
 * Templates, Replies and Account Settings as sub-items wired to handlers the caller supplies. Both
 * methods find the bar by reading the host's barLeftDockSite member through reflection and taking
 * its first control as a Bar. Removal finds buttons by their Send SMS text rather than by a stored
 * reference. The Replies button is kept in a static field so its visibility can be changed later.
 */
using System;
using System.Windows.Forms;
using Act.UI;
using DevComponents.DotNetBar;
using System.Windows;
using Act.Framework;
using System.Drawing;

namespace IxviVex.SMS
{
    class GlobalToolbar
    {
        private static string SendButton_text = "Send SMS";
        /// <summary>
        /// Set by each AddToolbar_Button call and read by hideShowCheckForReplies; null until the
        /// first add.
        /// </summary>
        private static ButtonItem btnReplies;

        public static void AddToolbar_Button (EventHandler ON_CLICK_FUNCTION, EventHandler ON_CLICK_EDITTEMPLATES, EventHandler ON_CLICK_PREFERENCES, EventHandler ON_CLICK_REPLIES)
        {
            TableLayoutPanel brand_top = Reflection.getMember(ActApplication.Instance, "brandingTablePanel") as TableLayoutPanel;
            DockSite barLeftDockSite = Reflection.getMember(ActApplication.Instance, "barLeftDockSite") as DockSite;
            // Exceptions thrown from this method are caught by its caller in ActPluginMain.
            Bar bar = barLeftDockSite.Controls[0] as Bar;

            // Send SMS
            ButtonItem buttonItem_sendSMS = new ButtonItem("prinolio_send", SendButton_text);
            buttonItem_sendSMS.Click += ON_CLICK_FUNCTION;
            buttonItem_sendSMS.GlobalItem = true;

            //use the first img position type found
            if (bar.Items.Count > 0)
            {
                try {
                    foreach (var item in bar.Items)
                        if (item is ButtonItem)
                        {
                            buttonItem_sendSMS.ImagePosition = (item as ButtonItem).ImagePosition;
                            break;
                        }
                }
                catch { }
            }
            else
                buttonItem_sendSMS.ImagePosition = eImagePosition.Top;

            // Top placement uses the logo resource; any other placement uses the sendSMS icon.
            if (buttonItem_sendSMS.ImagePosition == eImagePosition.Top)
                buttonItem_sendSMS.Image = Properties.Resources.PrinoLio__Logo32;
            else
                buttonItem_sendSMS.Image = Properties.Resources.sendSMS;

            buttonItem_sendSMS.Text = SendButton_text;
            buttonItem_sendSMS.Tooltip = "Send an SMS message to the current Contact/Contact lookup";
            // Sets the member named 0AG to ImageAndText through reflection, as is also done for
            // each sub-item below.
            Reflection.setMember(buttonItem_sendSMS, "0AG", eButtonStyle.ImageAndText);

            ButtonItem buttonItem_Templates = new ButtonItem("prinolio_templates", "SMS Templates");
            buttonItem_Templates.Click += ON_CLICK_EDITTEMPLATES;
            buttonItem_Templates.Image = Properties.Resources.edittemplate;
            buttonItem_Templates.GlobalItem = true;
            buttonItem_Templates.Text = "Manage Templates";
            buttonItem_Templates.Tooltip = "";
            Reflection.setMember(buttonItem_Templates, "0AG", eButtonStyle.ImageAndText);
            // Sub-items are added to the Send button, so they appear in its drop-down rather than
            // as separate bar items.
            buttonItem_sendSMS.SubItems.Add(buttonItem_Templates);

            GlobalToolbar.btnReplies = new ButtonItem("prinolio_replies", "SMS Replies");
            GlobalToolbar.btnReplies.Click += ON_CLICK_REPLIES;
            GlobalToolbar.btnReplies.Image = Properties.Resources.replies;
            GlobalToolbar.btnReplies.GlobalItem = true;
            GlobalToolbar.btnReplies.Text = "Check for Replies";
            GlobalToolbar.btnReplies.Tooltip = "";
            Reflection.setMember(GlobalToolbar.btnReplies, "0AG", eButtonStyle.ImageAndText);
            buttonItem_sendSMS.SubItems.Add(GlobalToolbar.btnReplies);

            ButtonItem buttonItem_Preferences = new ButtonItem("prinolio_preferences", "Account Settings");
            buttonItem_Preferences.Click += ON_CLICK_PREFERENCES;
            buttonItem_Preferences.Image = Properties.Resources.preferences;
            buttonItem_Preferences.GlobalItem = true;
            buttonItem_Preferences.Text = "Account Settings";
            buttonItem_Preferences.Tooltip = "";
            Reflection.setMember(buttonItem_Preferences, "0AG", eButtonStyle.ImageAndText);
            buttonItem_sendSMS.SubItems.Add(buttonItem_Preferences);

            // Added to the bar last, after images and sub-items are set.
            bar.Items.Add(buttonItem_sendSMS);
        }

        public static void RemoveToolbar_Button()
        {
            TableLayoutPanel brand_top = Reflection.getMember(ActApplication.Instance, "brandingTablePanel") as TableLayoutPanel;

            DockSite barLeftDockSite = Reflection.getMember(ActApplication.Instance, "barLeftDockSite") as DockSite;
            Bar bar = barLeftDockSite.Controls[0] as Bar;

            // Collects every matching button, so duplicates left by repeated logons are all
            // removed.
            System.Collections.Generic.List<int> removals = new System.Collections.Generic.List<int>();
            for (int i = 0; i < bar.Items.Count; i++)
            {
                ButtonItem item = bar.Items[i] as ButtonItem;
                if (item != null && (item.Text == SendButton_text) )
                {
                    removals.Add(i);
                }
            }
            if (removals.Count > 0)
            {
                // Indices are collected in ascending order, and each removal shifts later items
                // left by one, so shuffle subtracts the number of removals done so far. Example:
                // matches at 2 and 5 remove index 2, then index 4.
                int shuffle = 0;
                foreach (int i in removals) 
                {
                    bar.Items.RemoveAt(i + shuffle--);
                }
            }
        }

        /// <summary>
        /// Does nothing until AddToolbar_Button has run.
        /// </summary>
        public static void hideShowCheckForReplies(bool visible)
        {
            if(GlobalToolbar.btnReplies != null)
                GlobalToolbar.btnReplies.Visible = visible;
        }
    }
}
