/*
 * Lets the user pick existing site columns and content types in paired source and destination list
 * boxes, then adds the chosen columns to the chosen content types through the service proxy. The
 * first load fills the source lists and group dropdowns from the web's available fields and
 * content types, leaving out the hidden group. Changing a group refilters a source list, skipping
 * anything already in its destination list. The add and remove buttons move entries between the
 * boxes by text, and submit runs inside an SPLongOperation. When the page is opened as a dialog,
 * the ribbon is hidden and the dialog is closed after submit.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.SharePoint;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint.Utilities;
using System.Web.UI.HtmlControls;
using System.Web;
using DORNEMEX.Service;





namespace SPOrganizer.Layouts.sporganizer
{
    public partial class AddColumnToContentType : SPOLayoutPageBase
    {
        SPWeb objweb = SPContext.Current.Web;

        /// <summary>
        /// Only acts in dialog mode, and only when the page has a ribbon.
        /// </summary>
        private void HideRibbon()
        {
            if (IsPageForPopup())
            {
                SPRibbon ribbon = SPRibbon.GetCurrent(this.Page);
                if (ribbon != null)
                {
                    ribbon.CommandUIVisible = false;
                }
            }
        }

        /// <summary>
        /// Runs at prerender, so the ribbon is hidden on the first load and on postbacks alike.
        /// </summary>
        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            HideRibbon();
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            if (!Page.IsPostBack)
            {
                foreach (SPField item in objweb.AvailableFields)
                {
                    // Here the group is compared with the hidden group ignoring case.
                    if (item.Group.ToLower() != SPOrganizer.Common.Constants.HiddenGrp.ToLower())
                    {
                        lstSrcColumn.Items.Add(item.Title);
                    }
                }
                // The list starts with the AllGrp entry, then adds each distinct visible group
                // once, in first-seen order. For example, fields in groups A, B, A give [All, A,
                // B].
                List<string> columngrp = new List<string>();
                columngrp.Add(SPOrganizer.Common.Constants.AllGrp);
                foreach (SPField item in objweb.AvailableFields)
                {
                    if (!columngrp.Contains(item.Group) && item.Group.ToLower() != SPOrganizer.Common.Constants.HiddenGrp.ToLower() && item.Hidden == false)
                    {
                        columngrp.Add(item.Group);
                    }
                }
                drpColumnGroup.DataSource = columngrp;
                drpColumnGroup.DataBind();

                //bind content type

                foreach (SPContentType item in objweb.ContentTypes)
                {
                    // Content type groups are compared with exact case here.
                    if (item.Group != SPOrganizer.Common.Constants.HiddenGrp)
                    {
                        lstSrcCtype.Items.Add(item.Name);
                    }
                }
                List<string> ctypeGrp = new List<string>();
                ctypeGrp.Add(SPOrganizer.Common.Constants.AllGrp);
                foreach (SPContentType item in objweb.ContentTypes)
                {
                    if (!ctypeGrp.Contains(item.Group) && item.Group != SPOrganizer.Common.Constants.HiddenGrp)
                    {
                        ctypeGrp.Add(item.Group);
                    }
                }
                drpCtypeGrup.DataSource = ctypeGrp;
                drpCtypeGrup.DataBind();
            }
        }

        protected void btnAdd_Click(object sender, EventArgs e)
        {
            // Selected texts are collected first and removed in a second pass by text. Removing
            // inside the index loop would shift later indices: with items 1 and 3 selected,
            // removing item 1 first would move item 3 to index 2.
            int[] indexList = lstSrcColumn.GetSelectedIndices();
            List<string> lstname = new List<string>();

            foreach (int i in indexList)
            {
                lstDstColumn.Items.Add(lstSrcColumn.Items[i].Text);
                lstname.Add(lstSrcColumn.Items[i].Text);
            }
            foreach (string str in lstname)
            {
                lstSrcColumn.Items.Remove(str);
            }
        }

        protected void btnRemove_Click(object sender, EventArgs e)
        {

            int[] indexList = lstDstColumn.GetSelectedIndices();
            List<string> lstname = new List<string>();

            foreach (int i in indexList)
            {
                lstname.Add(lstDstColumn.Items[i].Text);
            }

            foreach (string str in lstname)
            {
                // A name goes back to the source list only if it isn't there already, so it never
                // appears twice. It is appended at the end whatever group is selected.
                ListItem item = lstSrcColumn.Items.FindByText(str);
                if (item == null)
                {
                    lstSrcColumn.Items.Add(str);
                }
                lstDstColumn.Items.Remove(str);
            }
        }

        /// <summary>
        /// Rebuilds the source list from scratch. Titles already in the destination list are
        /// skipped, so a column never shows in both boxes.
        /// </summary>
        protected void drpColumnGroup_OnSelectedIndexChanged(object sender, EventArgs e)
        {
            lstSrcColumn.Items.Clear();
            // SelectedItem is not null here, because the dropdown always holds at least the AllGrp
            // entry.
            if (drpColumnGroup.SelectedItem.Text == SPOrganizer.Common.Constants.AllGrp)
            {
                foreach (SPField item in objweb.AvailableFields)
                {
                    ListItem dstItems = lstDstColumn.Items.FindByText(item.Title);
                    if (item.Group != SPOrganizer.Common.Constants.HiddenGrp && item.Hidden == false && dstItems == null)
                    {
                        lstSrcColumn.Items.Add(item.Title);

                    }
                }
            }
            else
            {
                foreach (SPField item in objweb.AvailableFields)
                {
                    ListItem dstItems = lstDstColumn.Items.FindByText(item.Title);
                    if (item.Group == drpColumnGroup.SelectedItem.Text && item.Hidden == false && dstItems == null)
                    {
                        lstSrcColumn.Items.Add(item.Title);

                    }
                }
            }
        }

        protected void drpCtypeGrup_OnSelectedIndexChanged(object sender, EventArgs e)
        {
            // Same rebuild as for columns, applied to content types: the chosen group, or every
            // non-hidden group for AllGrp, minus names already in the destination list.
            lstSrcCtype.Items.Clear();
            if (drpCtypeGrup.SelectedItem.Text == SPOrganizer.Common.Constants.AllGrp)
            {
                foreach (SPContentType item in objweb.ContentTypes)
                {
                    ListItem dstItems = lstDstCtypes.Items.FindByText(item.Name);
                    if (item.Group != SPOrganizer.Common.Constants.HiddenGrp && dstItems == null)
                    {
                        lstSrcCtype.Items.Add(item.Name);
                    }
                }
            }
            else
            {
                foreach (SPContentType item in objweb.ContentTypes)
                {
                    ListItem dstItems = lstDstCtypes.Items.FindByText(item.Name);
                    if (item.Group == drpCtypeGrup.SelectedItem.Text && item.Group != SPOrganizer.Common.Constants.HiddenGrp && dstItems == null)
                    {
                        lstSrcCtype.Items.Add(item.Name);
                    }
                }
            }
        }

        protected void btnAddCtype_Click(object sender, EventArgs e)
        {
            // Same two-pass move as btnAdd_Click, so removing items by text does not shift the
            // selected indices.
            int[] indexList = lstSrcCtype.GetSelectedIndices();
            List<string> lstname = new List<string>();

            foreach (int i in indexList)
            {
                lstDstCtypes.Items.Add(lstSrcCtype.Items[i].Text);
                lstname.Add(lstSrcCtype.Items[i].Text);
            }
            foreach (string str in lstname)
            {
                lstSrcCtype.Items.Remove(str);
            }
        }

        protected void btnRemoveCtype_Click(object sender, EventArgs e)
        {

            int[] indexList = lstDstCtypes.GetSelectedIndices();
            List<string> lstname = new List<string>();

            foreach (int i in indexList)
            {
                lstname.Add(lstDstCtypes.Items[i].Text);
            }

            foreach (string str in lstname)
            {
                // As with columns, a name returns to the source list only if it isn't already
                // there.
                ListItem item = lstSrcCtype.Items.FindByText(str);
                if (item == null)
                {
                    lstSrcCtype.Items.Add(str);
                }
                lstDstCtypes.Items.Remove(str);
            }
        }

        protected void btnAddColumn_Click(object sender, EventArgs e)
        {
            // The delegate runs inside SPLongOperation and reads the destination boxes from the
            // posted form state.
            SPLongOperation.BeginOperation onPostBackFormSubmit = delegate(SPLongOperation longOperation)
              {
                  List<string> lstColumn = new List<string>();
                  List<string> lstCtype = new List<string>();
                  foreach (ListItem item in lstDstColumn.Items)
                  {
                      lstColumn.Add(item.Text);
                  }
                  foreach (ListItem item in lstDstCtypes.Items)
                  {
                      lstCtype.Add(item.Text);
                  }
                  bool inheritance = true;

                  // Only the NoneInheritance choice turns inheritance off; any other selection
                  // passes true.
                  if (rdbInheritance.SelectedItem.Text == SPOrganizer.Common.Constants.NoneInheritance)
                  {
                      inheritance = false;
                  }
                  else
                  {
                      inheritance = true;
                  }


               
                  DORNEMEXServiceApplicationProxy objServiceProxy = DORNEMEXServiceClient.GetProxy();
                                   // Columns and content types are passed by name, with the
                                   // current site and web IDs and the user's login.
                                   objServiceProxy.AddExistingColumns(SPContext.Current.Site.ID, SPContext.Current.Web.ID,
                                       SPContext.Current.Web.CurrentUser.LoginName, lstColumn, lstCtype, inheritance);
                  
                 
                                   Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "Caught", "NotifyAddColumn();", true);
                                   // A dialog is closed through CloseMe. Otherwise the long
                                   // operation ends with a redirect to the web URL, or to Source
                                   // when that is given.
                                   if (IsPageForPopup())
                  {
                      CloseMe();
                  }
                  else
                      longOperation.End(SPContext.Current.Web.Url, SPRedirectFlags.UseSource, Context, null);
              };
            SPLongOperation.Begin(onPostBackFormSubmit);
        }

        
        /// <summary>
        /// Writes a script that closes the hosting dialog with result 1, flushes it, then ends the
        /// response so nothing else is written after it.
        /// </summary>
        void CloseMe()
        {
            string script = @"<script language=JavaScript>window.frameElement.commonModalDialogClose(1, '');</script>";
            Context.Response.Write(script);
            Context.Response.Flush();
            Context.Response.End();
        }

        /// <summary>
        /// Any non-empty IsDlg value counts as dialog mode, including "0".
        /// </summary>
        private bool IsPageForPopup()
        {
            string query = Request.QueryString["IsDlg"];
            return !String.IsNullOrEmpty(query);
        }
       
    }
}
