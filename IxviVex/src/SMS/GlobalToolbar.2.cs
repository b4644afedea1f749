/*
 * Builds a Send SMS button with three sub-items (Edit Templates, Check For Replies and
 * Preferences) on the first bar of the host application's top dock site. It can also remove that
 * button and show or hide the replies item. The caller supplies every click handler. The replies
 * item is kept in a static field so that hideShowCheckForReplies can reach it after
 * AddToolbar_Button has run. Removal finds the base buttons by their text, not by a stored
 * reference.
 */
using DevComponents.DotNetBar;
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using System.Drawing;

namespace IxviVex.SMS
{
    internal class GlobalToolbar
    {
        /// <summary>
        /// Removal matches buttons against this text, so any ButtonItem on the bar with this
        /// caption is removed, whoever added it.
        /// </summary>
        private static String SendButton_text = "Send SMS";
        
        /// <summary>
        /// Holds the replies item from the most recent AddToolbar_Button call. It stays null until
        /// then, and a second call replaces it, so only the newest replies item is toggled.
        /// </summary>
        private static ButtonItem btnReplies;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void AddToolbar_Button(EventHandler ON_CLICK_FUNCTION, EventHandler ON_CLICK_EDITTEMPLATES, EventHandler ON_CLICK_PREFERENCES, EventHandler ON_CLICK_REPLIES)
        {
            DockSite dockSite = Reflection.getMember(Act.UI.ActApplication.Instance, "TopDockSite") as DevComponents.DotNetBar.DockSite;
            // The first control inside the top dock site is taken as the bar that receives the new
            // button.
            DevComponents.DotNetBar.Bar NotesbarItem = dockSite.Controls[0] as DevComponents.DotNetBar.Bar;

            DevComponents.DotNetBar.ButtonItem base_button = new DevComponents.DotNetBar.ButtonItem("PrinoLio_TOOLBAR", SendButton_text);
            base_button.Click += ON_CLICK_FUNCTION;
            base_button.GlobalItem = true;

            // An empty bar has no button to copy a layout from, so the new button falls back to
            // the image-above-text layout.
            bool hasItems = NotesbarItem.Items.Count > 0;
            if (hasItems)
            {
                try
                {
                    // use the same image position as the first existing toolbar button
                    foreach (var item in NotesbarItem.Items)
                    {
                        bool isButtonItem = item is DevComponents.DotNetBar.ButtonItem;
                        if (isButtonItem)
                        {
                            base_button.ImagePosition = ((ButtonItem)item).ImagePosition;
                            break;
                        }
                    }
                } catch
                {

                }
            }
            else
            {
                base_button.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            }

            // The layout decides the icon: with the image on top the logo resource is used, and
            // with any other position the sendSMS image is used.
            bool isIconTop = base_button.ImagePosition == DevComponents.DotNetBar.eImagePosition.Top;

            if (isIconTop)
                base_button.Image = IxviVex.Properties.Resources.PrinoLio__Logo32;
            else
                base_button.Image = IxviVex.Properties.Resources.sendSMS;

            base_button.Text = SendButton_text;
            base_button.Tooltip = "PrinoLio Templates";
            base_button.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;

            ButtonItem btnEdit = new DevComponents.DotNetBar.ButtonItem("PrinoLio_TOOLBAR_EDIT_TEMPLATES", "");
            btnEdit.Click += ON_CLICK_EDITTEMPLATES;
            btnEdit.Image = IxviVex.Properties.Resources.edittemplate;
            btnEdit.GlobalItem = true;
            btnEdit.Text = "Edit Templates";
            btnEdit.Tooltip = "";
            btnEdit.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            // The sub-items are added under the base button in this order: edit, replies,
            // preferences.
            base_button.SubItems.Add(btnEdit);

            // Unlike the other sub-items, this one is stored in the static field so its visibility
            // can be changed later.
            btnReplies = new ButtonItem("PrinoLio_TOOLBAR_REPLIES", "");
            btnReplies.Click += ON_CLICK_REPLIES;
            btnReplies.Image = IxviVex.Properties.Resources.replies;
            btnReplies.GlobalItem = true;
            btnReplies.Text = "Check For Replies";
            btnReplies.Tooltip = "";
            btnReplies.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            base_button.SubItems.Add(btnReplies);

            ButtonItem btnPreferences = new ButtonItem("PrinoLio_TOOLBAR_PREFERENCES", "");
            btnPreferences.Click += ON_CLICK_PREFERENCES;
            btnPreferences.Image = IxviVex.Properties.Resources.preferences;
            btnPreferences.GlobalItem = true;
            btnPreferences.Text = "Preferences";
            btnPreferences.Tooltip = "";
            btnPreferences.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            base_button.SubItems.Add(btnPreferences);

            // The base button goes after the bar's existing items.
            NotesbarItem.Items.Add(base_button);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void RemoveToolbar_Button()
        {
            DockSite dockSite = Reflection.getMember(Act.UI.ActApplication.Instance, "TopDockSite") as DevComponents.DotNetBar.DockSite;
            DevComponents.DotNetBar.Bar NotesbarItem = dockSite.Controls[0] as DevComponents.DotNetBar.Bar;

            // find all indexes of the base button we created
            List<int> indexList = new List<int>();

            for (int i = 0; i < NotesbarItem.Items.Count; i++)
            {
                // Items that are not a ButtonItem become null and are skipped.
                ButtonItem btn = NotesbarItem.Items[i] as ButtonItem;
                if (btn != null && btn.Text == SendButton_text)
                {
                    indexList.Add(i);
                }
            }

            // remove base buttons, adjusting for items already removed
            int offset = 0;
            // Each removal shifts the later items left by one, so each stored index is reduced by
            // the number already removed. For indexes 2 and 5 this calls RemoveAt(2) and then
            // RemoveAt(4), which is the item first found at 5.
            foreach (var item in indexList)
            {
                NotesbarItem.Items.RemoveAt(item + offset--);
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void hideShowCheckForReplies(Boolean visible)
        {
            // if the toolbar button was never added, the replies item doesn't exist
            if (btnReplies != null)
            {
                btnReplies.Visible = visible;
            }
        }
    }
}
