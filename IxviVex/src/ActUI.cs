using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Resources;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Act.Framework;
using Act.Framework.MutableEntities;
using Act.UI;
using Act.UI.Core;
using Act.UI.Designer.Layout;
using Act.UI.Email;
using Act.UI.LayoutDesigner;

namespace IxviVex
{
    /// <summary>
    /// Helper methods for working with the Act! user interface.
    /// </summary>
    public class ActUI : ActLibrary
    {
        // Built-in URNs
        public static string URN_Menu = "act://prinolio/menu";
        public static string URN_HelpMenu = "act://prinolio/menu/help";
        public static string URN_GroupMenu = "act://prinolio/menu/groups";
        public static string URN_GroupLookupMenu = "act://prinolio/menu/groups/lookup";
        public static string URN_Lookup_ByExample_Groups =
            "act://prinolio/menu/groups/lookup/by_example";
        public static string URN_DuplicateGroup =
            "act://prinolio/menu/groups/duplicate_group";
        public static string URN_CompanyMenu = "act://prinolio/menu/companies";
        public static string URN_ContactFromCompany = "act://prinolio/menu/companies/contact_from_company";
        public static string URN_NewCompany = "act://prinolio/menu/companies/new";
        public static string URN_NewDivision = "act://prinolio/menu/companies/new_div";
        public static string URN_DuplicateCompany =
            "act://prinolio/menu/companies/duplicate_company";
        public static string URN_NewContact = "act://prinolio/menu/contacts/new";
        public static string URN_DuplicateContact =
            "act://prinolio/menu/contacts/duplicate_contact";
        public static string URN_OpportunityMenu = "act://prinolio/menu/opportunities";
        public static string URN_NewOpportunity =
            "act://prinolio/menu/opportunities/new_opportunity";
        public static string URN_OpportunityLookupMenu =
            "act://prinolio/menu/opportunities/lookup";
        public static string URN_OpportunityAddProduct =
            "act://prinolio/menu/opportunities/add_product";
        public static string URN_OpportunityProductList =
            "act://prinolio/menu/opportunities/product_list";
        public static string URN_DuplicateOpportunity =
            "act://prinolio/menu/opportunities/duplicate_opportunity";
        public static string URN_DeleteOpportunity =
            "act://prinolio/menu/opportunities/delete_opportunity";
        public static string URN_ReportsMenu = "act://prinolio/menu/reports";
        public static string URN_ScheduleMenu = "act://prinolio/menu/schedule";
        public static string URN_ToolsMenu = "act://prinolio/menu/tools";
        public static string URN_EditReplace = "act://prinolio/menu/edit/replace";
        public static string URN_EditSwap = "act://prinolio/menu/edit/swap";
        public static string URN_EditCopy = "act://prinolio/menu/edit/copy";
        public static string URN_WriteMenu = "act://prinolio/menu/write";
        public static string URN_WriteEmail = "act://prinolio/menu/write/email";
        public static string URN_LookupMenu = "act://prinolio/menu/lookup";
        public static string URN_Lookup_ByExample_Contact =
            "act://prinolio/menu/lookup/by_example";

        // Toolbar names
        public static string CompanyDetailToolbar = "CompanyDetailToolbar";
        public static string ContactDetailToolbar = "ContactDetailToolbar";
        public static string GroupDetailToolbar = "GroupDetailToolbar";
        public static string OpportunityDetailToolbar = "OpportunityDetailToolbar";
        public static string CompanyListToolbar = "CompanyListToolbar";
        public static string ContactListToolbar = "ContactListToolbar";
        public static string GroupListToolbar = "GroupListToolbar";
        public static string OpportunityListToolbar = "OpportunityListToolbar";

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private static ActUI _currentApplication = null;
        /// <summary>
        /// A single shared instance lives here, so code without a reference can still reach the
        /// current helper.
        /// </summary>
        public static ActUI CurrentApplication { [MethodImpl(MethodImplOptions.NoInlining)] get => _currentApplication; [MethodImpl(MethodImplOptions.NoInlining)] set => _currentApplication = value; }
        public ActApplication actapp;

        /// <summary>
        /// Works on the host application and the framework it has logged on.
        /// </summary>
        public ActUI(ActApplication _ActApplication) : base(_ActApplication.ActFramework)
        {
            actapp = _ActApplication;
        }

        /// <summary>
        /// Determines if the email has been configured, which includes connecting to a mailserver. Safe to call any time.
        /// </summary>
        /// <returns>True if email has been configured, false otherwise.</returns>
        public bool IsEmailConfigured() => (((ActApplication)this.actapp).UIEmailManager).IsSystemsSetup();


        #region UI Menu methods
        /// <summary>
        /// Verifies that the system has been configured to send email messages, and attempts to
        /// configure it if not.
        /// </summary>
        /// <returns>True if SMTP settings have been properly configured, false otherwise.</returns>
        public bool EnsureEmailConfigured()
        {
            // This may prompt the user to configure email, so it is not a passive check like
            // IsEmailConfigured.
            return ((UIEmailManager)this.actapp.UIEmailManager).ConfigurationVerification();
        }


        /// <summary>
        /// Enabled or disabled an available menu item.
        /// </summary>
        /// <param name="urn">The URN of the menu to act on.</param>
        /// <param name="enabled">Whether the menu item should be enabled.</param>
        /// <returns>No return value.</returns>
        public void EnableMenuItem(string urn, bool enabled = true)
        {
            // gets the menu's Control object
            if (this.actapp.Explorer.CommandBarCollection["TopMenu"].ControlCollection[urn] != null)
                this.actapp.Explorer.CommandBarCollection["TopMenu"].ControlCollection[urn].Enabled = enabled;
        }


        /// <summary>
        /// Hides or shows an available menu item.
        /// </summary>
        /// <param name="urn">The URN of the menu to act on.</param>
        /// <param name="visible">Whether the menu item should be visible.</param>
        /// <returns>No return value.</returns>
        public void HideMenuItem(string urn, bool visible = false)
        {
            // gets the menu's Control object
            if (this.actapp.Explorer.CommandBarCollection["TopMenu"].ControlCollection[urn] != null)
                this.actapp.Explorer.CommandBarCollection["TopMenu"].ControlCollection[urn].IsVisible = visible;
        }


        /// <summary>
        /// Ticks or unticks an available menu item if it is a button type.
        /// </summary>
        /// <param name="urn">The URN of the menu to act on.</param>
        /// <param name="isChecked">Whether the menu item should be ticked or unticked.</param>
        /// <returns>No return value.</returns>
        public void TickMenuItem(string urn, bool isChecked = true)
        {

            if (this.actapp.Explorer.CommandBarCollection["TopMenu"].ControlCollection[urn] == null)
                return;
            ((CommandBarButton)this.actapp.Explorer.CommandBarCollection["TopMenu"].ControlCollection[urn]).Checked = isChecked;
        }


        /// <summary>
        /// Retrieves the URN name preceding the last segment after '/'.
        /// </summary>
        /// <param name="urn">URN to process</param>
        /// <returns></returns>
        public string GetParentURN(string urn)
        {
            return urn.Substring(0, urn.LastIndexOf("/"));
        }

        /// <summary>
        /// Determines whether or not a menu item with the specified URN exists within the application.
        /// </summary>
        /// <param name="urn">The URN to check for.</param>
        /// <returns>True if the menu item exists, false otherwise.</returns>
        public bool ExistsMenuItem(string urn)
        {
            try
            {
                // Any exception from the lookup, such as a missing "TopMenu" bar, counts as "does
                // not exist".
                return (this.actapp.Explorer.CommandBarCollection["TopMenu"].ControlCollection[urn] != null);
            }
            catch
            {
                return false;
            }
        }


        /// <summary>
        /// Creates, registers and adds a new menu command (with no menu options) between the last currently visible menu item and the Help item.
        /// </summary>
        /// <param name="urn">The command's URN.</param>
        /// <param name="menuText">The text the menu is to display</param>
        /// <param name="onClick">The function to call when the command is activated. This may be null to do nothing.</param>
        /// <param name="includeSeparator">Whether there is to be a separator before this menu item</param>
        /// <param name="icon">The image to appear next to the menu item</param>
        /// <param name="menuCategory">The category of the menu. (Always "Contact" in PrinoLio)</param>
        /// <param name="beforeHelp">Whether the menu is to appear before the help menu item</param>
        /// <returns>No return value.</returns>
        public void CreateMenu(string urn, string menuText, CommandHandler onClick = null,
            bool includeSeparator = false, Image icon = null, string menuCategory = "Contact", bool? beforeHelp = null)
        {

            // Any existing item with this URN is removed first, so a repeated call replaces the
            // item instead of adding a second copy.
            if (ExistsMenuItem(urn))
                this.RemoveMenuItem(urn); // this here is CRUCIAL to prevent errors on show
            
            // Lets us add our new menu items.
            CommandBar cmdBar =
                this.actapp.Explorer.CommandBarCollection["TopMenu"];

            // Create a menu item
            CommandBarButton cmdBtn = new CommandBarButton(menuText, menuText,
                (EventHandler)null, urn, icon, icon, menuCategory);
            cmdBtn.DisplayStyle = CommandBarButton.ItemDisplayStyle.TextAndIcon;
            // The control type is set to Button explicitly rather than left at the constructor's
            // value.
            cmdBtn.ControlType = CommandBarControl.CommandType.Button; // this CRUCIAL
            cmdBtn.Checked = false;
            
            // Register the command on the object
            if (onClick != null) this.actapp.RegisterCommand(urn, new CommandHandler(onClick));

            try
            {
                // Adds the menu command to the top menu. The RemoveMenuItem function
                // removes the command again.
                if (beforeHelp.HasValue && beforeHelp.Value == true)
                {
                    CommandBarControl control = GetMenuItem(URN_HelpMenu);

                    // get help URN, remove it, add the new menu item, then put help URN back
                    // can only add to the end of a menu or it will always sit at the end
                    if (control != null)
                    {
                        // Help is taken out first because items can only be appended; re-adding it
                        // after the new button keeps Help as the last entry.
                        cmdBar.ControlCollection.Remove(control);
                    }
                    // When Help is not found, the new button is simply appended at the end.
                    cmdBar.ControlCollection.Add(cmdBtn);
                    if (control != null)
                    {
                        cmdBar.ControlCollection.Add(control);
                    }
                }
                else
                    cmdBar.ControlCollection.Add(cmdBtn);
            }
            catch (Exception ex)
            {
                // Failures are reported to the user instead of thrown, so the caller cannot tell
                // from the return whether the button was added.
                MessageBox.Show("Unable to create button for URN '" + urn + Environment.NewLine + Environment.NewLine + ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }


        /// <summary>
        /// Creates a menu item below the parent menu given by the URN, replacing any existing one.
        /// </summary>
        /// <param name="urn">The URN of the menu item to create.</param>
        /// <param name="text">The text the menu item displays.</param>
        /// <param name="tooltipText">The tooltip text of the menu item.</param>
        /// <param name="onClick">The function to call when the command is activated. This may be null to do nothing.</param>
        /// <param name="hasSeparatorAbove">Whether there is a separator above the menu item.</param>
        /// <param name="icon">The image to appear next to the menu item.</param>
        /// <param name="isEnabled">Whether the menu item is enabled.</param>
        /// <param name="position">The position to insert the menu item at, or -1 to append it.</param>
        /// <returns>True if the menu item was created, false otherwise.</returns>
        public bool CreateMenuItem(string urn, string text, string tooltipText = "",
            CommandHandler onClick = null, bool hasSeparatorAbove = false, Image icon = null,
            bool isEnabled = true, int position = -1)
        {
            // Delete existing menu
            if (ExistsMenuItem(urn))
                this.RemoveMenuItem(urn);

            CommandBarControl.ItemDisplayStyle dStyle
                = CommandBarControl.ItemDisplayStyle.DefaultStyle;
            // With an icon the item shows text and icon; without one it uses the default style.
            if (icon != null)
            {
                dStyle = CommandBarControl.ItemDisplayStyle.TextAndIcon;
            }
            else
            {
                dStyle = CommandBarControl.ItemDisplayStyle.DefaultStyle;
            }

            // Get the parent menu item from the explorer
            CommandBarControl item
                = this.actapp.Explorer.CommandBarCollection["TopMenu"].ControlCollection[GetParentURN(urn)];
            
            // Try to add the new command, displaying a messagebox if the addition is unsuccessful.
            try
            {
                // Create the new command
                CommandBarButton cmd = new CommandBarButton(text, tooltipText, (EventHandler)null, urn, icon, icon, dStyle, hasSeparatorAbove);

                // Assign a handler
                if (onClick != null)
                    this.actapp.RegisterCommand(urn, new CommandHandler(onClick));

                // Change position of new command
                bool insertAfter = position > -1;

                // Create new subcommand
                if (insertAfter)
                {
                    // A position of 0 or more inserts at that index among the parent's sub-items;
                    // -1 or lower appends.
                    item.AddSubItem(cmd, position);
                }
                else
                {
                    item.AddSubItem(cmd);
                }

                // Change STATE on new command
                if (!isEnabled)
                {
                    // Disabling happens after the item is added, because EnableMenuItem finds the
                    // control by its URN in the menu collection.
                    EnableMenuItem(urn, isEnabled);
                }
            }
            catch (Exception ex)
            {
                // Errors are shown to the user and reported as false rather than rethrown.
                MessageBox.Show(ex.Message, ex.GetType().ToString());
                return false;
            }

            return true;
        }


        /// <summary>
        /// Removes a menu item from the main menu.
        /// </summary>
        /// <param name="urn">The URN of the menu item to remove.</param>
        /// <param name="toolbarName">The toolbar to remove the item from as well, if any.</param>
        /// <returns>No return value.</returns>
        public void RemoveMenuItem(string urn, string toolbarName = null)
        {
            // Tests to see if the menu items that are being added are not already
            // present.  If they are present, they are removed so they won't be
            // duplicated on the toolbar.
            if (ExistsMenuItem(urn))
            {
                // The command is revoked before the control is removed, so the URN no longer
                // dispatches even if removal fails.
                this.actapp.RevokeCommand(urn);

                CommandBarControl item
                    = this.actapp.Explorer.CommandBarCollection["TopMenu"].ControlCollection[urn];

                // Try to remove this command from its parent menu, otherwise from the menu bar
                try
                {
                    // Sub-items are removed through their parent, looked up by the URN minus its
                    // last segment.
                    this.actapp.Explorer.CommandBarCollection["TopMenu"].ControlCollection[GetParentURN(urn)].RemoveSubItem(item);
                }
                catch
                {
                    // If the parent lookup or the removal throws, the item is treated as a
                    // top-level entry and removed from the menu bar itself.
                    this.actapp.Explorer.CommandBarCollection["TopMenu"].ControlCollection.Remove(item);
                }

                // Check whether to remove toolbar item too
                if (!string.IsNullOrWhiteSpace(toolbarName))
                {
                    // The toolbar copy is removed only when a toolbar name is given, and only if
                    // the menu item existed.
                    RemoveToolbarItem(urn, toolbarName);
                }
            }
        }


        /// <summary>
        /// Retrieves the underlying CommandBarControl object for a control.
        /// </summary>
        /// <param name="urn">The URN to retrieve the raw control matching its URN, or null if none is found.</param>
        /// <returns>Null if no such command bar control URN was found, otherwise the object.</returns>
        public CommandBarControl GetMenuItemObject(string urn)
        {
            CommandBarControls cbControls
                = this.actapp.Explorer.CommandBarCollection["TopMenu"].ControlCollection;

            // loops through the menu items
            foreach (CommandBarControl commandBarControl in cbControls)
            {
                // Items are compared by their Command, which holds the URN passed when the button
                // was created.
                if (commandBarControl.Command == urn)
                    return commandBarControl;
                else if (commandBarControl.SubItems == null || commandBarControl.SubItems.Length == 0)
                    continue;
                else
                {
                    CommandBarControl found = GetMenuItemObject(urn, commandBarControl.SubItems);
                    if (found != null)
                        return found;
                }
            }

            return null;
        }


        /// <summary>
        /// Finds and returns a single control for a given URN based on a particular list.
        /// </summary>
        /// <param name="urn">The URN of the item to return.</param>
        /// <param name="items">The menu items to search.</param>
        /// <returns>The Control specified by the URN given in the first parameter, or null if no match was found.</returns>
        private CommandBarControl GetMenuItemObject(string urn, CommandBarControl[] items)
        {
            CommandBarControl result = null;

            // loops through the array of toolbar items that was passed into the function
            if (items != null)
            {
                CommandBarControl[] array = items as CommandBarControl[];
                for (int i = 0; i < array.Length; i++)
                {
                    CommandBarControl control = array[i];

                    // if the command of the control matches the URN we are looking
                    // for, return the control
                    if (control.Command == urn.TrimEnd(new char[] { '/' }))
                    {
                        result = control;
                        break;
                    }
                    else
                    {
                        if (control.SubItems != null && control.SubItems.Length > 0)
                        {   // if the control has sub items, search the subitems
                            result = GetMenuItemObject(urn, control.SubItems);
                            if (result != null)
                                break;
                        }
                        else
                        {
                            continue;
                        }
                    }
                }
            }
            else  // if no menu items were passed into the function
            {
                result = null;
            }

            return result;
        }

        public virtual CommandBarControl GetMenuItem(string urn)
        {
            // Check for the lowest level
            if (this.actapp.Explorer.CommandBarCollection["TopMenu"].ControlCollection[urn] != null)
                return this.actapp.Explorer.CommandBarCollection["TopMenu"].ControlCollection[urn] as CommandBarControl;
            else
                return null;
        }


        /// <summary>
        /// This overload searches the given item array and its sub-items, unlike the single-URN
        /// overload, which only looks in the top menu collection.
        /// </summary>
        public CommandBarControl GetMenuItem(string URN, CommandBarControl[] items)
        {
            CommandBarControl result = null;

            // If there are items to check
            if (items != null)
            {
                // Assign to an array
                CommandBarControl[] array = items as CommandBarControl[];

                // Loop through each item
                for (int i = 0; i < array.Length; i++)
                {
                    CommandBarControl control = array[i];

                    // Check for the correct URN
                    if (control.Command == URN.TrimEnd(new char[] { '/' }))
                    {
                        result = control;
                        break;
                    }
                    else
                    {
                        // Check whether it has subitems to search
                        if (control.SubItems != null && control.SubItems.Length > 0)
                        {
                            result = GetMenuItem(URN, control.SubItems);
                            if (result != null)
                                break;
                        }
                        else
                        {
                            continue;
                        }
                    }
                }
            }
            else
            {
                result = null;
            }

            return result;
        }


        /// <summary>
        /// Renames a menu item, retaining its URN.
        /// </summary>
        /// <param name="urn">The URN of the menu item to rename.</param>
        /// <param name="newText">The new text to apply to the menu item.</param>
        /// <returns>No return value.</returns>
        public void RenameMenuItem(string urn, string newText)
        {
            // renames the menu item
            if (this.actapp.Explorer.CommandBarCollection["TopMenu"].ControlCollection[urn] != null)
                this.actapp.Explorer.CommandBarCollection["TopMenu"].ControlCollection[urn].Text = newText;
        }
        #endregion

        #region UI Toolbar methods
        /// <summary>
        /// Tests if a given toolbar URN exists in the application.
        /// </summary>
        /// <param name="urn">The toolbar URN to check.</param>
        /// <returns>True if it exists, false otherwise.</returns>
        public bool ExistsToolbarItem(string urn, string toolbarName)
        {
            try
            {
                return (this.actapp.Explorer.CommandBarCollection[toolbarName].ControlCollection[urn] != null);
            }
            catch
            {
                return false;
            }
        }


        /// <summary>
        /// Enables or disables a button on a toolbar.
        /// </summary>
        /// <param name="urn">The URN of the object whose button we are acting on.</param>
        /// <param name="isEnabled">Whether or not the button should be enabled or disabled.</param>
        /// <returns>No return value.</returns>
        public void EnableToolBarButton(string urn, string toolbarName, bool isEnabled = true)
        {
            // An unknown toolbar name fails here before the item check; this method does not catch
            // it.
            if (this.actapp.Explorer.CommandBarCollection[toolbarName].ControlCollection[urn] != null)
                this.actapp.Explorer.CommandBarCollection[toolbarName].ControlCollection[urn].Enabled = isEnabled;
        }


        /// <summary>
        /// Renames the button text of a toolbar item.
        /// </summary>
        /// <param name="urn">The URN of the object whose button we are acting on.</param>
        /// <param name="newText">The new text to assign to the toolbar button.</param>
        /// <returns>No return value.</returns>
        public void RenameToolBarButton(string urn, string toolbarName, string newText)
        {
            try
            {
                // Errors while renaming are swallowed, so the call never throws.
                if (ExistsToolbarItem(urn, toolbarName))
                    // renames the button
                    this.actapp.Explorer.CommandBarCollection[toolbarName].ControlCollection[urn].Text
                        = newText;
            }
            catch { }
        }


        /// <summary>
        /// Hides or shows a button on a toolbar.
        /// </summary>
        /// <param name="urn">The URN of the object whose button we are acting on.</param>
        /// <param name="isVisible">Whether or not the button should be visible.</param>
        /// <returns>No return value.</returns>
        public void HideToolBarButton(string urn, string toolbarName, bool isVisible = false)
        {
            // hides or shows the button
            if (this.actapp.Explorer.CommandBarCollection[toolbarName].ControlCollection[urn] != null)
                this.actapp.Explorer.CommandBarCollection[toolbarName].ControlCollection[urn].IsVisible
                    = isVisible;
        }

        public virtual void RenameToolbarItem(string urn, string toolbarName, string newText)
        {
            // Check if exists already
            if (this.actapp.Explorer.CommandBarCollection[toolbarName].ControlCollection[urn] != null)
            {
                // Suspend layout before changing
                this.actapp.Explorer.CommandBarCollection[toolbarName].SuspendLayout();

                // Change text and tooltip
                this.actapp.Explorer.CommandBarCollection[toolbarName].ControlCollection[urn].Text = newText;
                // The tooltip is set to the same text as the label.
                this.actapp.Explorer.CommandBarCollection[toolbarName].ControlCollection[urn].ToolTip = newText;

                // Refresh
                this.actapp.Explorer.CommandBarCollection[toolbarName].ResumeLayout();
            }
        }

        /// <summary>
        /// Creates a new toolbar button control with the given parameters.
        /// </summary>
        /// <param name="urn">URN of the control to create</param>
        /// <param name="text">Text to create the new button with</param>
        /// <param name="tooltipText">Tooltip text for the new button</param>
        /// <param name="iconFilename">Icon for the new button</param>
        /// <param name="displayStyle">Display style for the new button</param>
        /// <returns></returns>
        public bool CreateToolBarButton(string urn, string toolbarName, string text, string tooltipText,
            bool hasSeparatorOnLeft, string iconFilename,
            CommandBarControl.ItemDisplayStyle displayStyle)
        {
            bool result = false;

            // If the icon file is missing, the button is still created, but without an icon and
            // with the default style; the displayStyle argument is ignored.
            if (File.Exists(iconFilename))
            {
                // Add button with icon
                result = CreateToolBarButton(urn, toolbarName, text, tooltipText, hasSeparatorOnLeft,
                    Image.FromFile(iconFilename), displayStyle);
            }
            else
            {
                // Add button without icon
                result = CreateToolBarButton(urn, toolbarName, text, tooltipText, hasSeparatorOnLeft,
                    (Image)null, CommandBarButton.ItemDisplayStyle.DefaultStyle);
            }

            return result;
        }


        /// <summary>
        /// Creates a new toolbar button control with the given parameters.
        /// </summary>
        /// <param name="urn">URN of the control to create</param>
        /// <param name="text">Text to create the new button with</param>
        /// <param name="tooltipText">Tooltip text for the new button</param>
        /// <param name="icon">Icon for the new button</param>
        /// <param name="displayStyle">Display style for the new button</param>
        /// <returns>True if the button was added, false if the toolbar does not exist.</returns>
        public bool CreateToolBarButton(string urn, string toolbarName, string text, string tooltipText,
            bool hasSeparatorOnLeft = false, Image icon = null,
            CommandBarControl.ItemDisplayStyle displayStyle
            = CommandBarControl.ItemDisplayStyle.DefaultStyle)
        {
            CommandBarControl.ItemDisplayStyle dStyle = displayStyle;

            // Create new button and add to Toolbar
            CommandBarButton res;
            CommandBar cb
                = this.actapp.Explorer.CommandBarCollection[toolbarName];

            // Only add the button if the toolbar exists
            if (cb != null)
            {
                // Create button
                res = new CommandBarButton(text, tooltipText, (EventHandler)null, urn, icon, icon, dStyle, hasSeparatorOnLeft);

                // Add toolbar button to toolbar
                cb.ControlCollection.Add(res);
            }
            else
            {
                // Exit without action
                return false;
            }

            return true;
        }


        /// <summary>
        /// Removes a button from a toolbar.
        /// </summary>
        /// <param name="urn">The URN of the object whose button we are acting on.</param>
        /// <param name="revokeCommand">Whether or not the command in the command table should be revoked. DO NOT REVOKE NEW SEARCHES!!!</param>
        /// <returns>No return value.</returns>
        public void RemoveToolbarItem(string urn, string toolbarName, bool revokeCommand = false)
        {
            try
            {
                // Any exception during removal is swallowed. The command is revoked only when the
                // caller asks for it, because the same URN may still be needed elsewhere.
                if (ExistsToolbarItem(urn, toolbarName))
                {
                    // executes the RevokeCommand method on the app so the menu item can't be called
                    if (revokeCommand)
                        this.actapp.RevokeCommand(urn);
                    
                    // gets a Control object for the menu item
                    CommandBarControl menuItem
                        = this.actapp.Explorer.CommandBarCollection[toolbarName].ControlCollection[urn];
                    
                    // removes the specified item from the toolbar
                    this.actapp.Explorer.CommandBarCollection[toolbarName].ControlCollection.Remove(menuItem);
                }
            }
            catch { }
        }
        #endregion

        #region UI View Methods
        /// <summary>
        /// Checks whether the current view's interface name matches the supplied interface's view name
        /// </summary>
        /// <param name="ViewName">The interface name to compare on</param>
        /// <returns>Whether the interface name matches</returns>
        public bool IsCurrentView(string ViewName)
        {
            // A missing current view counts as "not this view".
            return ((this.actapp.CurrentView != null) && (this.actapp.CurrentView.InterfaceDisplayName() == ViewName));
        }
        #endregion

        #region UI Tab Methods
        /// <summary>
        /// Adds a TabPage to the TabControl of the current view.
        /// </summary>
        /// <param name="_TabPage">TabPage to be added to the view.</param>
        /// <param name="position">The position that the new page will be inserted to.</param>
        public void AddTabTo_CurrentView(TabPage _TabPage, int position = -1, bool setPageActive = false)
        {
            AddTabTo_View(this.actapp.CurrentView, _TabPage, position, setPageActive: setPageActive);
        }

        /// <summary>
        /// Adds a TabPage to the TabControl of the specified view.
        /// </summary>
        /// <param name="view">The Interface to add the tab page to.</param>
        /// <param name="newTabPage">TabPage to be added to the view.</param>
        /// <param name="position">The position that the new page will be inserted to.</param>
        public void AddTabTo_View(IView view, TabPage newTabPage,
            int position = -1, string afterTabNamed = null, bool setPageActive = false)
        {
            if (view != null)
            {
                // Get the TabControl from the form
                TabControl tabs = GetTabControl(view);
                if (tabs != null)
                {
                    // Check if this is a page-name-based add
                    if (!string.IsNullOrWhiteSpace(afterTabNamed) && tabs.TabPages.Count > 0)
                    {
                        // Loop through all tabs
                        for (int i = 0; i < tabs.TabPages.Count; i++)
                        {
                            // Check if the tab title matches
                            if (tabs.TabPages[i].Text == afterTabNamed)
                            {
                                // Insert right behind
                                tabs.TabPages.Insert(i + 1, newTabPage);
                                if (setPageActive)
                                {
                                    tabs.SelectedTab = newTabPage;
                                }
                                return;
                            }
                        }
                    }

                    // Check if this is a position-based add
                    if (position > -1)
                    {
                        // Put it in right at that position
                        tabs.TabPages.Insert(position, newTabPage);
                    }
                    else
                    {
                        // A position of -1 or lower appends the page at the end.
                        tabs.TabPages.Add(newTabPage);
                    }

                    if (setPageActive)
                    {
                        tabs.SelectedTab = newTabPage;
                    }
                }
            }
        }


        /// <summary>
        /// Removes a TabPage from the TabControl of the supplied view.
        /// </summary>
        /// <param name="view">The interface to remove the tab from</param>
        /// <param name="tabPage">The tab to remove from the interface</param>
        public void RemoveTabFrom_View(IView view, TabPage tabPage)
        {
            if (view != null)
            {
                TabControl tabs = GetTabControl(view);
                if (tabs != null)
                {
                    // Removing a page that is not in the control leaves the tabs unchanged.
                    tabs.TabPages.Remove(tabPage);
                }
            }
        }


        /// <summary>
        /// Sets the active tab for the supplied view.
        /// </summary>
        public void SetActiveTab(string tabName, IView view)
        {
            // No view null check is made here; a null view fails inside GetTabControl.
            TabControl tabs = GetTabControl(view);
            if (tabs != null)
            {
                foreach (TabPage current in tabs.TabPages)
                {
                    // Tabs are matched by their displayed title, not their control name; the first
                    // match wins.
                    if ((string)current.Text == tabName)
                    {
                        tabs.SelectedTab = current;
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Gets the name of the currently active tab from the supplied view.
        /// </summary>
        public string GetActiveTabName(IView view)
        {
            TabControl tabControl = GetTabControl(view);
            if (tabControl != null)
            {
                // This assumes a tab is selected; with no pages, SelectedTab is null.
                return (string)tabControl.SelectedTab.Text;
            }
            else
            {
                return null;
            }
        }


        /// <summary>
        /// Retrieves the TabControl from the supplied view.
        /// </summary>
        public TabControl GetTabControl(IView view)
        {
            Type type = ((object)view).GetType();
            // The tab control is read through reflection from the view's non-public instance field
            // "tabControl_Interfaces". If the field holds something other than a TabControl, the
            // result is null. If the field does not exist, InvokeMember throws.
            TabControl tabControl = type.InvokeMember("tabControl_Interfaces",
                BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.GetField, null, view, new object[0]) as TabControl;
            return tabControl;
        }


        /// <summary>
        /// Retrieves the TabPage from the supplied view that has the name of tabName.
        /// </summary>
        public TabPage GetTabPage(IView view, string tabName)
        {
            if (view != null)
            {
                var tabControl = GetTabControl(view);
                if (tabControl != null)
                {
                    foreach (TabPage tabPage in tabControl.TabPages)
                    {
                        if (tabPage.Text == tabName)
                        {
                            return tabPage;
                        }
                    }
                }
            }
            return null;
        }


        /// <summary>
        /// Retrieves the TabPage from the supplied view that has the name of tabName.
        /// </summary>
        public TabPage GetTabPageAndIndex(IView view, string tabName, out int pageIndex)
        {
            // Find the TabControl on the window
            var tabControl = view.GetType().InvokeMember("tabControl_Interfaces",
                BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.GetField,
                null, view, new object[0]) as TabControl;

            if (tabControl != null)
            {
                // Look for a tab with a matching name
                for (int i = 0; i < tabControl.TabPages.Count; i++)
                {
                    if (tabControl.TabPages[i].Text == tabName)
                    {
                        // pageIndex is the zero-based index of the first page with a matching
                        // title; it is -1 when nothing matches or the tab control is missing.
                        pageIndex = i;
                        var tabPage = tabControl.TabPages[i];
                        return tabPage;
                    }
                }
            }

            pageIndex = -1;
            return null;
        }
        #endregion

        #region Layouts
        /// <summary>
        /// Finds the layout of the given type that has the given name
        /// </summary>
        /// <param name="layoutType"></param>
        /// <param name="layoutName"></param>
        /// <returns>LayoutFileInfo</returns>
        public LayoutFileInfo GetLayoutInfo(LayoutType layoutType, string layoutName)
        {
            LayoutFileInfo[] availableLayouts
                = actapp.UILayoutDesignerManager.GetAvailableLayouts(layoutType);
            for (int i = 0; i < availableLayouts.Length; i++)
            {
                if (availableLayouts[i].layoutName == layoutName)
                    return availableLayouts[i];
            }
            // When no layout matches, an empty LayoutFileInfo is returned instead of null, so
            // callers must compare its name rather than test for null.
            return (new LayoutFileInfo());
        }


        /// <summary>
        /// Checks the current view and changes the current layout to match the given layoutName
        /// </summary>
        /// <param name="newLayoutName">The friendly name of the layout as it was stored</param>
        public void ChangeLayout(string newLayoutName)
        {
            LayoutType newLayoutType = default(LayoutType);

            // Get old layout name for view
            string oldLayoutName = ((IView)actapp.CurrentView).InterfaceDisplayName();

            // A view with no display name leaves the layout unchanged.
            if (string.IsNullOrEmpty(oldLayoutName)) return;

            //Identify the layout type for the Layout Designer:
            if ((oldLayoutName == "Group Detail"))
            {
                newLayoutType = LayoutType.Group;
            }
            else if ((oldLayoutName == "Company Detail"))
            {
                newLayoutType = LayoutType.Company;
            }
            else if ((oldLayoutName == "Group List"))
            {
                newLayoutType = LayoutType.Group;
            }
            else if ((oldLayoutName == "Company List"))
            {
                newLayoutType = LayoutType.Company;
            }

            // Views not listed above keep the default LayoutType, and nothing is changed for them.
            if ((newLayoutType != default(LayoutType)))
            {
                LayoutFileInfo[] layouts
                    = actapp.UILayoutDesignerManager.GetAvailableLayouts(newLayoutType);
                for (int i = 0; i < layouts.Length; i++)
                {
                    LayoutFileInfo layout = (LayoutFileInfo)layouts[i];
                    // Layouts are matched by the stored friendly name, exactly and
                    // case-sensitively.
                    bool isItem = layout.layoutName == newLayoutName;
                    if (isItem)
                    {
                        LayoutFileInfo currentLayout = this.actapp.UILayoutDesignerManager.GetCurrentLayout(newLayoutType);
                        // The layout is set only when it differs from the current one, which
                        // avoids reapplying the active layout.
                        if (currentLayout.layoutName != layout.layoutName)
                            this.actapp.UILayoutDesignerManager.SetCurrentLayout(layout);
                        // The method stops at the first layout whose name matches.
                        return;
                    }
                }
            }
        }
        #endregion

        #region Utilties
        /// <summary>
        /// Gets the name of the field that has the focus on the active view.
        /// </summary>
        public String GetActiveFieldName()
        {
            // A current view that is not a Form yields null, as does a form with no focused
            // control.
            var activeForm = this.actapp.CurrentView as Form;
            var activeControl = (activeForm != null) ? activeForm.ActiveControl : null;
            var descriptor = (activeControl != null) ? GetFieldDescriptorFromControl(activeControl) : null;
            if (descriptor != null)
            {
                return descriptor.DisplayName;
            }
            else
            {
                return null;
            }
        }


        /// <summary>
        /// Gets the MutableEntityFieldDescriptor from the supplied control.
        /// </summary>
        public Act.Framework.MutableEntities.MutableEntityFieldDescriptor GetFieldDescriptorFromControl(Control control)
        {
            if (control == null)
            {
                return null;
            }
            else if (control.GetType().Name == "MutableObjectInterfaceField")
            {
                // For field controls, the Tag property carries the field descriptor.
                return Reflection.getProperty(control, "Tag") as MutableEntityFieldDescriptor;
            }
            else
            {
                // Otherwise the parent chain is walked upward until a field control is found or
                // Parent becomes null.
                return GetFieldDescriptorFromControl(control.Parent);
            }
        }


        /// <summary>
        /// Converts SortOrder to ListSortDirection.
        /// </summary>
        /// <param name="_SortOrder">SortOrder value to convert</param>
        /// <returns>Converts the given SortOrder to ListDirection</returns>
        public ListSortDirection SortOrder_to_ListSortDirection(SortOrder _SortOrder)
        {
            // new ListSortDirection() is Ascending, so SortOrder.None and any other unmatched
            // value convert to Ascending.
            ListSortDirection tmpResult = new ListSortDirection();

            switch (_SortOrder)
            {
                case SortOrder.Ascending:
                    tmpResult = ListSortDirection.Ascending;
                    break;
                case SortOrder.Descending:
                    tmpResult = ListSortDirection.Descending;
                    break;
            }

            return tmpResult;
        }
        #endregion
    }
}
