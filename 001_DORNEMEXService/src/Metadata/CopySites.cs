/*
 * Copies chosen webs of one SharePoint site collection into a web of another, along with their
 * content types, fields, permissions and lists. copysiteContent walks the source web ids in order.
 * For each web that passes the optional web filter, it first copies missing content types into the
 * destination web, then finds or creates the matching child web. It then rebuilds role
 * definitions, role assignments and groups, and finally creates or reuses each eligible list and
 * hands its items to CopyListContent.MergingLists. The existingWebCount and siteName fields are
 * scratch state shared by copysiteContent and siterelativeUrl and are overwritten for every web.
 * Each processed web and, after a run that does not throw, the whole run are recorded through the
 * service proxy, and the opened SPSite objects are disposed in a finally block.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Utilities;
using DORNEMEX.Service.DataContext;
using Error = DORNEMEX.Service.Logging.LoggingService;


namespace DORNEMEX.Service.Metadata
{
    /// <summary>
    /// Both fields are rewritten while a copy runs, so concurrent calls on one instance would share
    /// them.
    /// </summary>
    public class CopySites
    {
        /// <summary>
        /// Number of destination child webs whose Name equals the source web's Name, or its Title
        /// when Name is empty; zero means the web has to be created.
        /// </summary>
        private int existingWebCount;
        /// <summary>
        /// Working path for hierarchy mode: seeded with the source web's Name and then prefixed by
        /// siterelativeUrl with ancestor names, for example "/dept/team".
        /// </summary>
        private string siteName;
        public int webexistscount { get => existingWebCount; set => existingWebCount = value; }
        public string siteUrl { get => siteName; set => siteName = value; }

        /// <summary>
        /// Copies each source web in srcwebids, in list order, under the web destwebId of site
        /// collection createdsiteId. A null webfilterQueries or listfilterQueries means no
        /// filtering. permissionsMigrate turns on permission copying, and siteHierarchy chooses
        /// between nested and flat placement. currentUser, versioningIndex, permissionsMigrate,
        /// viewsMigrate and queryValues are passed on to MergingLists for every list.
        /// </summary>
        public void copysiteContent(Guid createdsiteId, Guid destwebId, Guid srcsiteid, List<Guid> srcwebids, string currentUser, SPUserToken userToken, int versioningIndex, bool permissionsMigrate, bool viewsMigrate, string queryValues, ListFilterQueryDetails listfilterQueries, WebFilterQueryDetails webfilterQueries, bool siteHierarchy)
        {
            // The three sites start as null so the finally block disposes only those that were
            // actually opened.
            SPSite srcsite = null;
            SPSite srcsiteclone = null;
            SPSite destsite = null;
            try
            {
            srcsite = new SPSite(srcsiteid);
            string srcsiteUsername = srcsite.RootWeb.CurrentUser.LoginName;
            // Source webs are opened from this second SPSite instance; srcsite is read once for
            // the current user's login and then disposed at the end.
            srcsiteclone = new SPSite(srcsiteid);
            destsite = new SPSite(createdsiteId);
            // Validates the form digest of the current request before any writes, so this method
            // expects to run inside a SharePoint request.
            SPUtility.ValidateFormDigest();
            DORNEMEXServiceApplicationProxy proxySite = DORNEMEXServiceClient.GetProxy();

            // Declared outside the loop and assigned in every branch of the web step, so it always
            // refers to the web created or reused for the current source web.
            SPWeb webclone = null;
            foreach (Guid srcwebid in srcwebids) //source web ids
            {
                // Guid.Empty means rejected: with a web filter, only a non-empty result from
                // filterWebs lets the web through. The same variable is later overwritten by the
                // list filter.
                Guid filterWebId = Guid.Empty;
                if (webfilterQueries != null)
                {
                    WebFilter filterWeb = new WebFilter();
                    filterWebId = filterWeb.filterWebs(webfilterQueries, srcwebid, srcsiteid);
                }
                if (filterWebId != Guid.Empty || webfilterQueries == null)
                {
                    // destweb is reopened for each source web and disposed at the end of that
                    // iteration, so each iteration works on its own handle of the same destination
                    // web.
                    SPWeb srcweb = srcsiteclone.OpenWeb(srcwebid);
                    SPWeb destweb = destsite.OpenWeb(destwebId);
                    try
                    {
                        #region Contenttypes Create
                        // Only content types that the destination cannot see by name, whether its
                        // own or inherited, are copied. A single exception anywhere in this loop
                        // ends content type copying for this web, is logged, and processing moves
                        // on to web creation.
                        foreach (SPContentType srccontenttype in srcweb.ContentTypes)
                        {
                            SPContentType srctype = srcweb.AvailableContentTypes[srccontenttype.Name];
                            SPContentType desttype = destweb.AvailableContentTypes[srccontenttype.Name];
                            if (desttype == null)
                            {
                                CopyListContent copyFields = new CopyListContent();
                                copyFields.ContentTypeCreate(srcweb, destweb, srctype, desttype, srctype.Fields);
                                // Site columns used by the type are added from their source schema
                                // XML first, so the field links below can resolve them through
                                // AvailableFields.
                                foreach (SPFieldLink fieldLink in srctype.FieldLinks)
                                {
                                    Guid fieldid = fieldLink.Id;
                                    string fieldXml = srctype.Fields[fieldid].SchemaXml;
                                    if (!destweb.AvailableFields.Contains(fieldid))
                                    {
                                        destweb.Fields.AddFieldAsXml(fieldXml);
                                    }
                                }
                                // If destweb already has a type of that name, it is reused;
                                // otherwise a type is added with the same content type id as the
                                // source, so ids match across the two sites.
                                SPContentTypeId contentTypeId = new SPContentTypeId(srctype.Id.ToString());
                                SPContentType newcontentType = destweb.ContentTypes[srctype.Name];
                                if (newcontentType == null)
                                {
                                    newcontentType = new SPContentType(contentTypeId, destweb.ContentTypes, srctype.Name);
                                    destweb.ContentTypes.Add(newcontentType);
                                }

                                // Each link is rebuilt from the destination's field, added only if
                                // the type lacks it, and the type is saved after every link.
                                foreach (SPFieldLink fieldLink in srctype.FieldLinks)
                                {
                                    SPField field = destweb.AvailableFields[fieldLink.Id];
                                    SPFieldLink fieldLink1 = new SPFieldLink(field);
                                    if (newcontentType.FieldLinks[fieldLink1.Id] == null)
                                    {
                                        newcontentType.FieldLinks.Add(fieldLink1);
                                    }
                                    newcontentType.Update();
                                }

                                destweb.Update();
                                srcweb.Update();
                            }
                        }

                        #endregion
                    }
                    catch (Exception ex)
                    {
                        Error.LogError("SPIOService", ex.Message);
                    }

                    #region Create Web
                    // Hierarchy mode places the new web at its source path below destweb, while
                    // flat mode puts it directly under destweb. Both first look for an existing
                    // child keyed by Name, or by Title when the source Name is empty.
                    if (siteHierarchy == true)
                    {
                        if (srcweb.Name != "")
                        {
                            // The enumerated child webs are disposed right away because only the
                            // match count is used.
                            List<SPWeb> childWebs = destweb.Webs.Cast<SPWeb>().ToList();
                            IEnumerable<SPWeb> existsWeb = childWebs.Where(destsiteWeb => destsiteWeb.Name == srcweb.Name);
                            webexistscount = existsWeb.ToList().Count;
                            childWebs.ForEach(childWeb => childWeb.Dispose());
                        }
                        else
                        {
                            List<SPWeb> childWebs = destweb.Webs.Cast<SPWeb>().ToList();
                            IEnumerable<SPWeb> existsWeb = childWebs.Where(destsiteWeb => destsiteWeb.Name == srcweb.Title);
                            webexistscount = existsWeb.ToList().Count;
                            childWebs.ForEach(childWeb => childWeb.Dispose());
                        }
                        // A match is reused as it stands, so running the copy again merges into
                        // the existing web instead of adding a second one.
                        if (webexistscount != 0)
                        {
                            if (srcweb.Name != "")
                            {
                                webclone = destweb.Webs[srcweb.Name];
                            }
                            else
                            {
                                webclone = destweb.Webs[srcweb.Title];
                            }
                        }
                        else
                        {
                            // Example: for web "team" under "dept" under a root whose Name is
                            // empty, siterelativeUrl turns "team" into "/dept/team".
                            siteUrl = srcweb.Name;
                            if (srcweb.ParentWeb != null)
                            {
                                siterelativeUrl(srcweb);
                                SPWeb newWe = null;
                                // With destweb at "/" the path is used alone; otherwise it is
                                // appended to destweb's server-relative URL, for example
                                // "/sites/dest" + "/dept/team".
                                if (destweb.ServerRelativeUrl == "/")
                                {
                                    newWe = destsite.AllWebs[siteUrl];
                                }
                                else
                                {
                                    newWe = destsite.AllWebs[destweb.ServerRelativeUrl + siteUrl];
                                }
                                // A web already at that path is reused. Otherwise the leading
                                // slash is dropped and "dept/team" is added under destweb, with
                                // unique permissions when the source has unique role assignments.
                                if (newWe.Exists)
                                {
                                    webclone = newWe;
                                }
                                else
                                {
                                    newWe.Dispose();
                                    webclone = destweb.Webs.Add(siteUrl.Substring(1), srcweb.Title, srcweb.Description, srcweb.Language, srcweb.WebTemplate, srcweb.HasUniqueRoleAssignments, false);
                                }
                            }
                            // A web without a parent has nothing to prefix, so its Title becomes
                            // the URL of the new child web.
                            if (srcweb.ParentWeb == null || srcweb.IsRootWeb == true)
                            {
                                webclone = destweb.Webs.Add(srcweb.Title, srcweb.Title, srcweb.Description, srcweb.Language, srcweb.WebTemplate, srcweb.HasUniqueRoleAssignments, false);
                            }
                        }
                    }
                    else
                    {
                        // Flat mode checks the child webs without disposing them and creates the
                        // web with the source Name as its URL.
                        if (srcweb.Name != "")
                        {
                            IEnumerable<SPWeb> existsWeb = destweb.Webs.Cast<SPWeb>().Where(destsiteWeb => destsiteWeb.Name == srcweb.Name);
                            webexistscount = existsWeb.ToList().Count;
                        }
                        else
                        {
                            IEnumerable<SPWeb> existsWeb = destweb.Webs.Cast<SPWeb>().Where(destsiteWeb => destsiteWeb.Name == srcweb.Title);
                            webexistscount = existsWeb.ToList().Count;
                        }
                        if (webexistscount != 0)
                        {
                            if (srcweb.Name != "")
                            {
                                webclone = destweb.Webs[srcweb.Name];
                            }
                            else
                            {
                                webclone = destweb.Webs[srcweb.Title];
                            }
                        }
                        else
                        {
                            webclone = destweb.Webs.Add(srcweb.Name, srcweb.Title, srcweb.Description, srcweb.Language, srcweb.WebTemplate, srcweb.HasUniqueRoleAssignments, false);
                        }
                    }

                    #endregion
                    #region Web Permissions
                    // Any failure in this region that is not caught inside it is logged, and the
                    // lists below are still copied.
                    try
                    {
                        if (permissionsMigrate == true)
                        {
                            #region break-inheritance

                            // Root webs keep their inheritance. Other webs break role definition
                            // inheritance while copying the parent's definitions, and break role
                            // assignment inheritance without copying the parent's assignments, so
                            // the source's assignments below are what the web receives. Each break
                            // is attempted only if the source web has its own definitions or
                            // assignments.
                            if (!srcweb.IsRootWeb)
                            {
                                if (srcweb.HasUniqueRoleDefinitions)
                                {
                                    try
                                    {
                                        webclone.RoleDefinitions.BreakInheritance(true, false);
                                    }
                                    catch (Exception ex)
                                    {
                                        Error.LogError("SPIOServiceError", ex.Message);
                                    }
                                }

                                if (srcweb.HasUniqueRoleAssignments)
                                {
                                    try
                                    {
                                        webclone.BreakRoleInheritance(false);
                                    }
                                    catch (Exception ex)
                                    {
                                        Error.LogError("SPIOServiceError", ex.Message);
                                    }
                                }
                            }

                            #endregion

                            // Definitions are matched by name only. A missing one is recreated
                            // with the source's description, permission mask and order; an
                            // existing one with the same name is left unchanged.
                            SPRoleDefinitionCollection sRoleDefinitions = srcweb.RoleDefinitions;
                            foreach (SPRoleDefinition sRoleDefinition in sRoleDefinitions)
                            {
                                try
                                {
                                    bool exists = RoleExists(webclone, sRoleDefinition.Name);
                                    if (!exists)
                                    {
                                        SPRoleDefinition sNewRoleDefinition = new SPRoleDefinition();
                                        sNewRoleDefinition.Name = sRoleDefinition.Name;
                                        sNewRoleDefinition.Description = sRoleDefinition.Description;
                                        sNewRoleDefinition.BasePermissions = sRoleDefinition.BasePermissions;
                                        sNewRoleDefinition.Order = sRoleDefinition.Order;
                                        webclone.RoleDefinitions.Add(sNewRoleDefinition);
                                        webclone.Update();
                                    }
                                }

                                catch (Exception ex)
                                {
                                    Error.LogError("SPIOServiceError", ex.Message);
                                }
                            }

                            SPRoleAssignmentCollection sRoleAssignments = srcweb.RoleAssignments;
                            foreach (SPRoleAssignment sRoleAssignment in sRoleAssignments)
                            {
                                try
                                {
                                    // Members are told apart by their runtime type name; any
                                    // member that is neither SPUser nor SPGroup is skipped.
                                    if (sRoleAssignment.Member.GetType().ToString() == "Microsoft.SharePoint.SPUser")
                                    {
                                        // EnsureUser resolves the login in the destination. Each
                                        // binding is looked up by name in webclone, and one that
                                        // fails is logged and left out while the rest are still
                                        // added.
                                        SPRoleAssignment dRoleAssignment = new SPRoleAssignment(webclone.EnsureUser(sRoleAssignment.Member.LoginName));
                                        foreach (SPRoleDefinition sRoleDefinition in sRoleAssignment.RoleDefinitionBindings)
                                        {
                                            try
                                            {
                                                dRoleAssignment.RoleDefinitionBindings.Add(webclone.RoleDefinitions[sRoleDefinition.Name]);
                                            }
                                            catch (Exception ex)
                                            {
                                                Error.LogError("SPIOServiceError", ex.Message);
                                            }
                                        }

                                        webclone.RoleAssignments.Add(dRoleAssignment);
                                        webclone.Update();
                                    }
                                    else if (sRoleAssignment.Member.GetType().ToString() == "Microsoft.SharePoint.SPGroup")
                                    {
                                        // A missing group is created with the source group's name,
                                        // owner and description, using SPContext.Current's user as
                                        // its default user. This path therefore needs a SharePoint
                                        // request context. Users are then copied one at a time,
                                        // and a user that fails is logged and skipped.
                                        bool exists = usergroupexists(webclone, sRoleAssignment.Member.LoginName);
                                        if (!exists)
                                        {
                                            SPGroup srcSPGroup = srcweb.SiteGroups[sRoleAssignment.Member.Name];
                                            webclone.SiteGroups.Add(srcSPGroup.Name, srcSPGroup.Owner,
                                                SPContext.Current.Web.CurrentUser, srcSPGroup.Description);
                                            SPGroup destSPGroup = webclone.SiteGroups[sRoleAssignment.Member.Name];
                                            foreach (SPUser user in srcSPGroup.Users)
                                            {
                                                try
                                                {
                                                    destSPGroup.Users.Add(user.LoginName, user.Email, user.Name, user.Notes);
                                                }
                                                catch (Exception ex)
                                                {
                                                    Error.LogError("SPIOServiceError", ex.Message);
                                                }
                                            }
                                        }

                                        // The group is read back by name, whether it was just
                                        // created or already there, and bound to the same role
                                        // definition names as in the source.
                                        SPGroup roleAssignDestSPGroup = webclone.SiteGroups[sRoleAssignment.Member.Name];

                                        SPRoleAssignment dRoleAssignment = new SPRoleAssignment(roleAssignDestSPGroup);
                                        foreach (SPRoleDefinition srcType in sRoleAssignment.RoleDefinitionBindings)
                                        {
                                            try
                                            {
                                                dRoleAssignment.RoleDefinitionBindings.Add(webclone.RoleDefinitions[srcType.Name]);
                                            }
                                            catch (Exception ex)
                                            {
                                                Error.LogError("SPIOServiceError", ex.Message);
                                            }
                                        }

                                        webclone.RoleAssignments.Add(dRoleAssignment);
                                        webclone.Update();
                                    }
                                }
                                catch (Exception ex)
                                {
                                    Error.LogError("SPIOServiceError", ex.Message);
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Error.LogError("SPIOServiceError", ex.Message);
                    }

                    #endregion
                    #region Lists
                    // A list is copied only if it is not an application list, not hidden, not of
                    // base template value 600, and allows deletion.
                    foreach (SPList srclist in srcweb.Lists)
                    {
                        if (srclist.IsApplicationList == false)
                        {
                            if (srclist.Hidden == false && (int)srclist.BaseTemplate != 600)
                            {
                                if (srclist.AllowDeletion == true)
                                {
                                    // The list filter result overwrites filterWebId. As with webs,
                                    // when a filter is given, Guid.Empty rejects the list.
                                    if (listfilterQueries != null)
                                    {
                                        ListFilter filterList = new ListFilter();
                                        filterWebId = filterList.filterLists(listfilterQueries, srcsiteid, srcwebid, srclist.ID);
                                    }
                                    if (filterWebId != Guid.Empty || listfilterQueries == null)
                                    {
                                        // Lists are matched by title: an existing list is reused,
                                        // otherwise one is created with the source's title,
                                        // description and base template and shown on the Quick
                                        // Launch.
                                        SPList destList = webclone.Lists.TryGetList(srclist.Title);
                                        if (destList == null)
                                        {
                                            Guid newList = webclone.Lists.Add(srclist.Title, srclist.Description, srclist.BaseTemplate);
                                            webclone.Update();
                                            destList = webclone.Lists[newList];
                                            destList.OnQuickLaunch = true;
                                            webclone.Update();
                                        }
                                        if (srclist.ContentTypesEnabled)
                                        {
                                            // Content types are attached by name from those
                                            // available to webclone, which the content type step
                                            // above may have supplied. Each type that fails is
                                            // logged on its own and does not stop the rest.
                                            destList.ContentTypesEnabled = true;
                                            destList.Update();

                                            foreach (SPContentType destType in srclist.ContentTypes)
                                            {
                                                try
                                                {
                                                    SPContentType destsiteContent = webclone.AvailableContentTypes[destType.Name];

                                                    destList.ContentTypes.Add(destsiteContent);
                                                    destList.Update();
                                                }
                                                catch (Exception ex)
                                                {
                                                    Error.LogError("SPIOService", ex.Message);
                                                }
                                            }

                                        }
                                        // A list whose source has content types turned off has
                                        // them turned off here too, even if the list already
                                        // existed.
                                        if (srclist.ContentTypesEnabled == false)
                                        {
                                            destList.ContentTypesEnabled = false;
                                            destList.Update();
                                        }
                                        #region List Permissions
                                        // Only lists with unique permissions get their own
                                        // assignments, and only when permissionsMigrate is set.
                                        // Role definitions are ensured on webclone again, as for
                                        // the web, so the name lookups in the bindings below can
                                        // resolve.
                                        if (srclist.HasUniqueRoleAssignments && permissionsMigrate == true)
                                        {
                                            SPRoleDefinitionCollection sRoleDefinitions = srcweb.RoleDefinitions;
                                            foreach (SPRoleDefinition sRoleDefinition in sRoleDefinitions)
                                            {
                                                try
                                                {
                                                    bool exists = RoleExists(webclone, sRoleDefinition.Name);
                                                    if (!exists)
                                                    {
                                                        SPRoleDefinition sNewRoleDefinition = new SPRoleDefinition();
                                                        sNewRoleDefinition.Name = sRoleDefinition.Name;
                                                        sNewRoleDefinition.Description = sRoleDefinition.Description;
                                                        sNewRoleDefinition.BasePermissions = sRoleDefinition.BasePermissions;
                                                        sNewRoleDefinition.Order = sRoleDefinition.Order;
                                                        webclone.RoleDefinitions.Add(sNewRoleDefinition);
                                                        webclone.Update();
                                                    }
                                                }
                                                catch (Exception ex)
                                                {
                                                    Error.LogError("SPIOServiceError", ex.Message);
                                                }
                                            }
                                            // Copies the web's current assignments onto the list
                                            // first; the source list's users and groups are then
                                            // added on top of them.
                                            destList.BreakRoleInheritance(true);
                                            SPRoleAssignmentCollection sRoleAssignments = srclist.RoleAssignments;
                                            foreach (SPRoleAssignment sRoleAssignment in sRoleAssignments)
                                            {
                                                // Same user and group handling as at web level, but
                                                // the assignments go to destList, and each member is
                                                // wrapped in its own try, so one bad member does not
                                                // stop the others.
                                                if (sRoleAssignment.Member.GetType().ToString() == "Microsoft.SharePoint.SPUser")
                                                {
                                                    try
                                                    {
                                                        SPRoleAssignment dRoleAssignment =
                                                            new SPRoleAssignment(
                                                                webclone.EnsureUser(sRoleAssignment.Member
                                                                    .LoginName));
                                                        foreach (SPRoleDefinition sRoleDefinition in sRoleAssignment
                                                            .RoleDefinitionBindings)
                                                        {
                                                            try
                                                            {
                                                                dRoleAssignment.RoleDefinitionBindings.Add(
                                                                    webclone.RoleDefinitions[sRoleDefinition.Name]);
                                                            }
                                                            catch (Exception ex)
                                                            {
                                                                Error.LogError("SPIOServiceError", ex.Message);
                                                            }
                                                        }

                                                        destList.RoleAssignments.Add(dRoleAssignment);
                                                        destList.Update();
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        Error.LogError("SPIOServiceError", ex.Message);
                                                    }
                                                }
                                                else if (sRoleAssignment.Member.GetType().ToString() == "Microsoft.SharePoint.SPGroup")
                                                {
                                                    try
                                                    {
                                                        bool exists = usergroupexists(webclone, sRoleAssignment.Member.LoginName);
                                                        if (!exists)
                                                        {
                                                            SPGroup srcSPGroup = srcweb.SiteGroups[sRoleAssignment.Member.Name];
                                                            webclone.SiteGroups.Add(srcSPGroup.Name, srcSPGroup.Owner, SPContext.Current.Web.CurrentUser, srcSPGroup.Description);
                                                            SPGroup destSPGroup = webclone.SiteGroups[sRoleAssignment.Member.Name];
                                                            foreach (SPUser user in srcSPGroup.Users)
                                                            {
                                                                try
                                                                {
                                                                    destSPGroup.Users.Add(user.LoginName, user.Email, user.Name, user.Notes);
                                                                }
                                                                catch (Exception ex)
                                                                {
                                                                    Error.LogError("SPIOServiceError", ex.Message);
                                                                }
                                                            }
                                                        }
                                                        SPGroup roleAssignDestSPGroup = webclone.SiteGroups[sRoleAssignment.Member.Name];

                                                        SPRoleAssignment dRoleAssignment = new SPRoleAssignment(roleAssignDestSPGroup);
                                                        foreach (SPRoleDefinition srcType in sRoleAssignment.RoleDefinitionBindings)
                                                        {
                                                            try
                                                            {
                                                                dRoleAssignment.RoleDefinitionBindings.Add(webclone.RoleDefinitions[srcType.Name]);
                                                            }
                                                            catch (Exception ex)
                                                            {
                                                                Error.LogError("SPIOServiceError", ex.Message);
                                                            }
                                                        }
                                                        destList.RoleAssignments.Add(dRoleAssignment);
                                                        destList.Update();
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        Error.LogError("SPIOServiceError", ex.Message);
                                                    }
                                                }
                                            }
                                        }
                                        #endregion
                                        // Items are merged only when base templates match. This
                                        // always holds for a list created above; a reused list
                                        // with the same title but another template is not merged.
                                        if (destList.BaseTemplate == srclist.BaseTemplate)
                                        {
                                            CopyListContent listContent = new CopyListContent();
                                            // Lists are identified by site id, web id and title;
                                            // webclone.ID points the merge at the web created or
                                            // reused above.
                                            listContent.MergingLists(srcsiteid, createdsiteId, srcwebid, webclone.ID, currentUser, destList.Title, srclist.Title, versioningIndex, permissionsMigrate, viewsMigrate, queryValues);
                                        }
                                    }
                                }
                            }
                        }
                    }

                    #endregion
                    // Per-web record: a log line, an action entry, an audit object built from the
                    // web's title and site URL, and a detail entry. Then the destination and
                    // source web handles for this iteration are released.
                    proxySite = DORNEMEXServiceClient.GetProxy();
                    Error.LogMessage("SPIOService", ("Web created at") + webclone.Title);
                    proxySite.AddActionEntry("CopySites", "", currentUser, DateTime.UtcNow, ("Done"), "Web created at " + webclone.Url);
                    proxySite.AddAuditObjectEntry(webclone.Title, webclone.Site.Url, "Web", destsite.RootWeb.Url);
                    proxySite.AddAuditDetailsEntry("CopySites", "", "", DateTime.UtcNow, ("Done"), "Web created at " + webclone.Url);
                    destweb.Dispose();
                    srcweb.Dispose();
                }
            }
            // Site-level record, written once after the loop, even when every web was filtered out
            // or srcwebids is empty. An exception before this point skips it but still reaches the
            // finally block.
            proxySite = DORNEMEXServiceClient.GetProxy();
            Error.LogMessage("SPIOService", ("Sites created at") + destsite.Url);
            proxySite.AddActionEntry("CopySites", "", currentUser, DateTime.UtcNow, ("Done"), "Sites created at " + destsite.Url);
            proxySite.AddAuditObjectEntry(destsite.RootWeb.Title, destsite.WebApplication.Name, "SiteCollection", destsite.RootWeb.Url);
            proxySite.AddAuditDetailsEntry("CopySites", "", "", DateTime.UtcNow, ("Done"), "Sites created at " + destsite.Url);
            }
            finally
            {
                // Sites are disposed in the reverse order of opening, and the null checks skip any
                // that were never assigned.
                if (destsite != null)
                {
                    destsite.Dispose();
                }
                if (srcsiteclone != null)
                {
                    srcsiteclone.Dispose();
                }
                if (srcsite != null)
                {
                    srcsite.Dispose();
                }
            }
        }

        /// <summary>
        /// Case-sensitive exact name match over the web's role definitions, used so each definition
        /// is added only once.
        /// </summary>
        private bool RoleExists(SPWeb web, string roleName)
        {
            SPRoleDefinitionCollection webRoleDefinitions = web.RoleDefinitions;
            return webRoleDefinitions.Cast<SPRoleDefinition>().Any(item => item.Name == roleName);
        }
        /// <summary>
        /// Case-sensitive exact name match over the site groups as seen from the given web.
        /// </summary>
        private bool usergroupexists(SPWeb web, string groupname)
        {
            SPGroupCollection sSiteGroups = web.SiteGroups;
            return sSiteGroups.Cast<SPGroup>().Any(item => item.Name == groupname);
        }
        /// <summary>
        /// Prefixes siteUrl with each ancestor's Name plus "/", recursing up to a web with no
        /// parent. The caller must seed siteUrl with the starting web's Name, and the result is
        /// left in siteUrl as well as returned. Example: "team" becomes "dept/team" at the first
        /// step, and then "/dept/team" when the root's Name is empty.
        /// </summary>
        private string siterelativeUrl(SPWeb web)
        {
            if (web.ParentWeb != null)
            {
                siteUrl = web.ParentWeb.Name + "/" + siteUrl;
                siterelativeUrl(web.ParentWeb);
            }
            return siteUrl;
        }
    }
}
