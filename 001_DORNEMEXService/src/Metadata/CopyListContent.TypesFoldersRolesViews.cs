/*
 * Copies SharePoint structure from a source web to a destination web: a content type together with
 * its missing ancestors and their fields, the folder chain for a destination file path, and the
 * item-level permissions of a list item. ContentTypeCreate recurses up the parent chain and
 * collects names in the shared parentCtypes list. It then rebuilds from the oldest missing
 * ancestor down to the requested type. itemroleAssignments acts only when the permissions flag is
 * set; it copies missing role definitions before binding users and groups to the destination item.
 * Most per-field, per-role and per-member failures are logged and skipped, so the remaining work
 * continues.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Utilities;
using Microsoft.SharePoint.Taxonomy;
using Microsoft.SharePoint.WebPartPages;
using Microsoft.SharePoint.Meetings;
using System.Web.Services;
using System.ServiceModel;
using Microsoft.SharePoint.BusinessData.MetadataModel;
using DORNEMEX.Service.Logging;


namespace DORNEMEX.Service.Metadata
{
    public partial class CopyListContent
    {
        /// <summary>
        /// The field initializer obtains the service proxy each time an instance is constructed.
        /// </summary>
        private DORNEMEXServiceApplicationProxy proxy = DORNEMEXServiceClient.GetProxy();
        /// <summary>
        /// Shared by ContentTypeCreate and its recursive calls; it holds source content type names,
        /// child first and ancestors after. Nothing in this file clears it, so names from earlier
        /// calls on the same instance stay and are processed again.
        /// </summary>
        public List<string> parentCtypes = new List<string>();
        public int iterCount = 0;

        #region ContentTypeCreate
        /// <summary>
        /// Example: source type C has parent B, whose parent A exists on destweb. The call for C
        /// adds "C" and recurses for B, which adds "B", giving [C, B]. The loop then builds B
        /// before C.
        /// </summary>
        public void ContentTypeCreate(SPWeb srcweb, SPWeb destweb, SPContentType srcCtype, SPContentType destctype, SPFieldCollection fldColl)
        {
            // The parent is looked up by name in AvailableContentTypes, which includes types from
            // parent webs, so a same-named parent there stops the recursion.
            SPContentType ct4 = destweb.AvailableContentTypes[srcCtype.Parent.Name];
            if (ct4 == null)
            {
                // srcCtype's own name is added at this point; its parent's name is added by the
                // recursive call, down to the one whose parent already exists on destweb.
                parentCtypes.Add(srcCtype.Name);
                ContentTypeCreate(srcweb, destweb, srcCtype.Parent, destctype, srcCtype.Parent.Fields);
            }
            else
            {
                parentCtypes.Add(srcCtype.Name);
            }
            // Walking backwards handles the oldest ancestor first, so a parent exists before its
            // child. Each recursion level repeats this loop over the whole list; later passes find
            // existing types and links and add only what is missing.
            for (int j = parentCtypes.Count - 1; j >= 0; --j)
            {
                SPContentType sct = srcweb.AvailableContentTypes[parentCtypes[j]];
                foreach (SPFieldLink sfield in sct.FieldLinks)
                {
                    try
                    {

                        Guid id = sfield.Id;
                        string xmlString = sfield.SchemaXml;
                        // Fields are matched by display name here, and a missing one is copied
                        // from the source definition's schema XML.
                        if (!destweb.AvailableFields.ContainsField(sfield.DisplayName))
                        {
                            SPField fld = srcweb.AvailableFields[sfield.DisplayName];
                            destweb.Fields.AddFieldAsXml(fld.SchemaXml);
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failing field is logged, and the loop moves on to the next link.
                        LoggingService.LogError("SPIOServiceError", ex.Message);

                    }

                }
                // The destination type reuses the source ID, and content type IDs embed their
                // parent's ID, which is why ancestors must be created first.
                SPContentTypeId contentTypeID = new SPContentTypeId(sct.Id.ToString());
                // Existence is checked by name in destweb's own ContentTypes, not in
                // AvailableContentTypes as above.
                SPContentType ct2 = destweb.ContentTypes[sct.Name];

                if (ct2 == null)
                {
                    ct2 = new SPContentType(contentTypeID, destweb.ContentTypes, sct.Name);
                    destweb.ContentTypes.Add(ct2);
                }

                foreach (SPFieldLink fl in sct.FieldLinks)
                {
                    try
                    {
                        // The field is resolved by ID on destweb. If none matches, the indexer
                        // throws, and the link is logged and skipped.
                        SPField field = destweb.AvailableFields[fl.Id];
                        SPFieldLink link = new SPFieldLink(field);
                        if (ct2.FieldLinks[link.Id] == null)
                        {

                            ct2.FieldLinks.Add(link);
                        }

                        // The content type is updated after every link, whether or not one was
                        // added.
                        ct2.Update();
                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError("SPIOServiceError", ex.Message);

                    }
                }

                // Both webs are updated once per content type in the ordered list.
                destweb.Update();
                srcweb.Update();
            }


        }
        #endregion
        #region EnsureParentFolder

        /// <summary>
        /// Resolves destinUrl through GetFile and returns everything before its last slash,
        /// creating folders when that path does not exist. Example: "Docs/A/B/f.txt" returns
        /// "Docs/A/B". A URL with no slash returns an empty string and creates nothing.
        /// </summary>
        public string EnsureParentFolder(SPWeb parentSite, string destinUrl)
        {
            destinUrl = parentSite.GetFile(destinUrl).Url;
            int firstslashpos = destinUrl.LastIndexOf("/");
            string folderPath = string.Empty;
            if (firstslashpos > -1)
            {
                folderPath = destinUrl.Substring(0, firstslashpos);

                SPFolder folder = parentSite.GetFolder(folderPath);
                if (folder.Exists == false)
                {
                    // Creation starts at the web's root folder and passes every path segment in
                    // turn to SubFolders.Add. Each result becomes the parent of the next segment,
                    // including segments that already exist.
                    SPFolder pf = parentSite.RootFolder;
                    foreach (string s in folderPath.Split('/'))
                    {
                        pf = pf.SubFolders.Add(s);
                    }
                }
            }
            return folderPath;
        }

        #endregion

        #region CopyPermissions


        /// <summary>
        /// Does nothing unless the permissions field, set elsewhere in the class, is true.
        /// Otherwise it copies missing role definitions, gives destitem unique permissions and
        /// recreates each user and group assignment from srcitem.
        /// </summary>
        public void itemroleAssignments(SPListItem srcitem, SPListItem destitem, SPWeb srcweb, SPWeb destweb)
        {
            if (permissions == true)
            {
                SPRoleDefinitionCollection roleCollection = srcweb.RoleDefinitions;
                foreach (SPRoleDefinition role in roleCollection)
                {
                    try
                    {
                        // Role definitions are matched by exact name. A missing one is recreated
                        // with the same name, description, base permissions and order.
                        bool roleexists = RoleExists(destweb, role.Name);
                        if (roleexists == false)
                        {
                            SPRoleDefinition sprole = new SPRoleDefinition();
                            sprole.Name = role.Name;
                            sprole.Description = role.Description;
                            sprole.BasePermissions = role.BasePermissions;
                            sprole.Order = role.Order;
                            destweb.RoleDefinitions.Add(sprole);
                            destweb.Update();
                        }


                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError("SPIOServiceError", ex.Message);

                    }
                }
                // Passing true copies the assignments destitem currently inherits, so the
                // assignments below are added on top of them.
                destitem.BreakRoleInheritance(true);

                SPRoleAssignmentCollection rdBind = srcitem.RoleAssignments;
                foreach (SPRoleAssignment ra in rdBind)
                {
                    // Members are classified by full type name; a member that is neither a user
                    // nor a group gets no assignment.
                    if (ra.Member.GetType().ToString() == "Microsoft.SharePoint.SPUser")
                    {


                        try
                        {
                            // EnsureUser registers the login on destweb if needed, so users new to
                            // the destination can still be assigned.
                            SPRoleAssignment rolesassign = new SPRoleAssignment(destweb.EnsureUser(ra.Member.LoginName));
                            foreach (SPRoleDefinition rdbind in ra.RoleDefinitionBindings)
                            {
                                try
                                {
                                    // The bindings are the source web's definition objects; one
                                    // that cannot be added is logged, and the rest are still
                                    // bound.
                                    rolesassign.RoleDefinitionBindings.Add(rdbind);
                                }
                                catch (Exception ex)
                                {
                                    LoggingService.LogError("SPIOServiceError", ex.Message);
                                }

                            }
                            destitem.RoleAssignments.Add(rolesassign);
                            destitem.Update();

                        }
                        catch (Exception ex)
                        {
                            LoggingService.LogError("SPIOServiceError", ex.Message);
                        }
                    }

                    else if (ra.Member.GetType().ToString() == "Microsoft.SharePoint.SPGroup")
                    {
                        try
                        {


                            // This check compares group names against the member's LoginName,
                            // while the lookups below use Member.Name.
                            bool groupexists = usergroupexists(destweb, ra.Member.LoginName);
                            if (groupexists == false)
                            {

                                SPGroup sgrp = srcweb.SiteGroups[ra.Member.Name];

                                // The new group copies the source name, owner and description. Its
                                // default user comes from SPContext.Current, which is set only
                                // inside a SharePoint request.
                                destweb.SiteGroups.Add(sgrp.Name, sgrp.Owner, SPContext.Current.Web.CurrentUser, sgrp.Description);
                                SPGroup group = destweb.SiteGroups[ra.Member.Name];
                                foreach (SPUser user in sgrp.Users)
                                {
                                    try
                                    {
                                        // Users are copied one at a time; a user who cannot be
                                        // added is logged and skipped.
                                        group.Users.Add(user.LoginName, user.Email, user.Name, user.Notes);
                                    }
                                    catch (Exception ex)
                                    {
                                        LoggingService.LogError("SPIOServiceError", ex.Message);
                                    }
                                }


                            }

                            // The group is fetched by name whether it was just created or already
                            // existed, so an existing group's membership is left unchanged.
                            SPGroup grp = destweb.SiteGroups[ra.Member.Name];
                            SPRoleAssignment rolesassign = new SPRoleAssignment(grp);
                            foreach (SPRoleDefinition rdbind in ra.RoleDefinitionBindings)
                            {
                                try
                                {
                                    rolesassign.RoleDefinitionBindings.Add(rdbind);
                                }
                                catch (Exception ex)
                                {
                                    LoggingService.LogError("SPIOServiceError", ex.Message);
                                }
                            }
                            destitem.RoleAssignments.Add(rolesassign);
                            destitem.Update();

                        }
                        catch (Exception ex)
                        {
                            LoggingService.LogError("SPIOServiceError", ex.Message);

                        }
                    }
                }

            }
        }



        #endregion
        #region CustomFuncs
        /// <summary>
        /// Exact, case-sensitive name match over every role definition of the web; an empty
        /// collection gives false.
        /// </summary>
        private bool RoleExists(SPWeb web, string roleName)
        {
            SPRoleDefinitionCollection roleCollection = web.RoleDefinitions;
            return roleCollection.Cast<SPRoleDefinition>().Any(role => role.Name == roleName);

        }

        /// <summary>
        /// Searches the web's SiteGroups for an exact, case-sensitive name.
        /// </summary>
        private bool usergroupexists(SPWeb web, string groupname)
        {
            SPGroupCollection groupcollection = web.SiteGroups;
            return groupcollection.Cast<SPGroup>().Any(grup => grup.Name == groupname);
        }

        /// <summary>
        /// Matches a view by exact, case-sensitive title.
        /// </summary>
        private bool viewexists(SPList destlist, String desttitle)
        {
            SPViewCollection views = destlist.Views;
            return views.Cast<SPView>().Any(view => view.Title == desttitle);
        }


        /// <summary>
        /// Maps a view type name case-insensitively onto SPViewType and stores it in the listViews
        /// field before returning it. For example, "Calendar" becomes Calendar. Unrecognised names
        /// fall back to Html, and null input throws at ToLower.
        /// </summary>
        private SPViewCollection.SPViewType customlistView(string listviewType)
        {
            switch (listviewType.ToLower())
            {
                case "html":

                    listViews = SPViewCollection.SPViewType.Html;

                    break;
                case "grid":
                    listViews = SPViewCollection.SPViewType.Grid;
                    break;
                case "calendar":
                    listViews = SPViewCollection.SPViewType.Calendar;
                    break;
                case "recurrence":
                    listViews = SPViewCollection.SPViewType.Recurrence;
                    break;
                case "chart":
                    listViews = SPViewCollection.SPViewType.Chart;
                    break;
                case "gantt":
                    listViews = SPViewCollection.SPViewType.Gantt;
                    break;
                default:
                    listViews = SPViewCollection.SPViewType.Html;


                    break;
            }

            return listViews;


        }
        #endregion
    }



}
