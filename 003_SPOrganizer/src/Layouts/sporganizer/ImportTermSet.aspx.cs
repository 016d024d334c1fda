/*
 * Imports taxonomy term sets from uploaded files into a chosen group of a SharePoint term store,
 * and records an audit trail for each file. The import button starts a long operation whose
 * delegate reads the term store and group GUIDs from the entity query string, imports every posted
 * file through the store's import manager, and logs action, object and detail entries through the
 * service proxy. It then either writes a success script into the dialog and ends the response, or
 * redirects to the site location. The dialog query-string flag decides both the success path and
 * whether the ribbon is hidden.
 */
using DORNEMEX.Service;
using SPOrganizer.Common.Model;
using System;
using System.Collections.Generic;
using System.Web.UI.WebControls;
using Microsoft.SharePoint;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint.Utilities;
using System.Xml.Serialization;
using Pelvera.Dornemex.Common;
using System.Web;
using Microsoft.SharePoint.Taxonomy;
using System.IO;

namespace SPOrganizer.Layouts.sporganizer
{
    public partial class ImportTermSet : SPOLayoutPageBase
    {
        /// <summary>
        /// Controls declared here are bound by ID to the page markup.
        /// </summary>
        protected System.Web.UI.WebControls.Panel importpanel;
        protected global::System.Web.UI.UserControl lstSelectSection;
        protected global::Microsoft.SharePoint.WebControls.EncodedLiteral EncodedLiteral1;
        protected global::System.Web.UI.UserControl lstctrlSection;
        protected System.Web.UI.WebControls.FileUpload importsheet;
        protected global::System.Web.UI.UserControl btnsection;
        protected System.Web.UI.WebControls.Button btnImport;


        #region "Overriden functions..."

        #region "Hide Suite Bar and Breadcrumb..."

        /// <summary>
        /// Only the ribbon's command UI is hidden, and only for dialog requests; a page without a
        /// ribbon is left unchanged.
        /// </summary>
        private void HideSuiteBarBreadCrumb()
        {
            if (IsDialog())
            {
                SPRibbon ribbon = SPRibbon.GetCurrent(this.Page);
                if (ribbon != null)
                {
                    ribbon.CommandUIVisible = false;
                }
            }
        }

        #endregion

        #region "On Pre Render..."

        /// <summary>
        /// This function will be called to to do processing before showing the form fields 
        /// in the page.
        /// </summary>
        /// <param name="e"></param>
        protected override void OnPreRender(EventArgs e)
        {
            // The base pre-render runs first, and the ribbon is hidden afterwards, just before
            // rendering.
            base.OnPreRender(e);
            //Hides the Suite Bar and Breadcrumb
            HideSuiteBarBreadCrumb();
        }

        #endregion

        #region "On load..."

        /// <summary>
        /// This function will be called for the initialization of 
        /// the controls and the form fields of the page
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void Page_Load(object sender, EventArgs e)
        {
            if (!Page.IsPostBack)
            {
                string strreqentity = Request.QueryString[Constants.CONST_ENTITY];
            }

        }

        #endregion

        #endregion

        #region "Controls's Events..."

        #region "Import Sheet"

        /// <summary>
        /// This function will be called to import the sheet into share point store.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void btnImport_Click(object sender, EventArgs e)
        {
            try
            {
                DORNEMEXServiceApplicationProxy proxy = null;
                SPLongOperation.BeginOperation longOp = null;
                // The proxy is fetched outside the long operation and captured by the delegate,
                // which uses it for every audit entry.
                proxy = DORNEMEXServiceClient.GetProxy();
                // The delegate does not run here; it runs once SPLongOperation.Begin is called
                // below, while the progress page is shown.
                longOp = new SPLongOperation.BeginOperation((longoperation) =>
                {
                    try
                    {
                        //get the section and entity names form querystirng...
                        String section = Request.QueryString[Constants.CONST_ENTITY];
                        // The first piece is the term store GUID and the second is the group GUID;
                        // for example "A|B" with that separator gives ["A","B"]. Empty pieces are
                        // dropped. A null value or fewer than two pieces throws, which the catch
                        // below logs before redirecting.
                        String[] inputs = section.Split(new string[] { Constants.CONST_DATASPLIT }, StringSplitOptions.RemoveEmptyEntries);

                        bool success;
                        String error = "";
                        List<bool> successes = new List<bool>();
                        List<string> errors = new List<string>();
                        TaxonomySession session = new TaxonomySession(SPContext.Current.Site);
                        TermStore termStore = null;
                        // Each store's Id is compared with the parsed GUID, and the last match is
                        // kept. With no match termStore stays null and the next line throws into
                        // the outer catch.
                        foreach (var store in session.TermStores)
                        {
                            if (((TermStore)store).Id == new Guid(inputs[0]))
                            {
                                termStore = ((TermStore)store);
                            }
                        }
                        ImportManager importmanager = termStore.GetImportManager();
                        Group group = termStore.GetGroup(new Guid(inputs[1]));
                        HttpFileCollection fileCollection = Request.Files;
                        // Request.Files holds every file posted with the request. Each file is
                        // imported on its own, so one failure does not stop the rest.
                        for (int i = 0; i < fileCollection.Count; i++)
                        {
                            try
                            {
                                HttpPostedFile uploadedFile = fileCollection[i];
                                TextReader filereader = new StreamReader(uploadedFile.InputStream);
                                // Import failures that don't throw are reported through the
                                // success and error out parameters.
                                importmanager.ImportTermSet(group, filereader, out success, out error);
                                // successes and errors are parallel, one entry per file; only
                                // successes is read later.
                                successes.Add(success);
                                errors.Add(error);
                                if (success)
                                {
                                    // A successful file gets three audit records: an action entry
                                    // for the current user, an object entry linking the file name
                                    // to the group, and a detail entry.
                                    proxy.AddActionEntry(Pelvera.Dornemex.LogConstants.TermStore, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, Pelvera.Dornemex.LogConstants.Success_Desc, Pelvera.Dornemex.LogConstants.Success);
                                    proxy.AddAuditObjectEntry(uploadedFile.FileName, group.Name, Pelvera.Dornemex.LogConstants.Term_Set, SPContext.Current.Web.Url);
                                    proxy.AddAuditDetailsEntry(Pelvera.Dornemex.LogConstants.TermStore, "", "", DateTime.UtcNow, Pelvera.Dornemex.LogConstants.Success_Desc, Pelvera.Dornemex.LogConstants.Success);
                                }
                                else
                                {
                                    proxy.AddActionEntry(Pelvera.Dornemex.LogConstants.TermStore, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, error, Pelvera.Dornemex.LogConstants.Failed);
                                    proxy.AddAuditObjectEntry(uploadedFile.FileName, group.Name, Pelvera.Dornemex.LogConstants.Term_Set, SPContext.Current.Web.Url);
                                    proxy.AddAuditDetailsEntry(Pelvera.Dornemex.LogConstants.TermStore, "", "", DateTime.UtcNow, error, Pelvera.Dornemex.LogConstants.Failed);
                                }

                            }
                            catch (Exception ex)
                            {
                                // A thrown exception is logged as a failure with the same three
                                // records. fileCollection[i] is used here because uploadedFile is
                                // scoped to the try block.
                                LoggingService.LogError(Constants.telemetryComponentId, ex.Message);
                                proxy.AddActionEntry(Pelvera.Dornemex.LogConstants.TermStore, "", SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow, ex.Message, Pelvera.Dornemex.LogConstants.Failed);
                                proxy.AddAuditObjectEntry(fileCollection[i].FileName, group.Name, Pelvera.Dornemex.LogConstants.Term_Set, SPContext.Current.Web.Url);
                                proxy.AddAuditDetailsEntry(Pelvera.Dornemex.LogConstants.TermStore, "", "", DateTime.UtcNow, ex.Message, Pelvera.Dornemex.LogConstants.Failed);
                            }
                        }
                        // A dialog request with at least one imported file shows the success
                        // message and returns, skipping the redirect. Non-dialog requests,
                        // requests with no files, and requests where every file failed fall
                        // through to the redirect.
                        Page.ClientScript.RegisterClientScriptBlock(this.Page.GetType(), Constants.CONST_CLOSEDIALOG_KEY, Constants.CONST_CLOSEDIALOG_SCRIPT, true); if (IsDialog() && successes.Contains(true))
                        {
                            this.ShowSuccessMessage();
                            return;
                        }
                    }
                    catch (Exception ex)
                    {
                        // After logging, control falls through to the redirect, so the long
                        // operation still ends.
                        LoggingService.LogError(Constants.telemetryComponentId, ex.Message);
                    }


                    //when go back to site then need to redirect to group view page... 
                    string strSiteStore = SPContext.Current.Web.Url + Constants.CONST_SITELOCATION;
                    // End finishes the long operation by redirecting to the current web URL plus
                    // the site location constant.
                    longoperation.End(strSiteStore);
                });
                // Begin shows the progress page and invokes the delegate defined above.
                SPLongOperation.Begin(longOp);
            }

            catch (Exception ex)
            {
                // This catch covers getting the proxy and starting the long operation; the
                // delegate has its own handlers.
                LoggingService.LogError(Constants.telemetryComponentId, ex.Message);

            }

        }

        #endregion

        #endregion

        #region "JavaScript"

        #region "Is Dialog..."

        /// <summary>
        /// Function will return true or false based upon the request type(Dialog or Non Dialog)
        /// </summary>
        /// <returns></returns>
        private bool IsDialog()
        {
            string isDialog = Request.QueryString[Constants.CONST_ISDIALOG];
            // Any non-empty value counts as a dialog, so "0" and "false" both return true.
            if (!string.IsNullOrEmpty(isDialog))
            {
                return true;
            }
            return false;

        }

        #endregion

        #region "Show Success Message..."

        /// <summary>
        /// Function used to show success message in Dialog.
        /// </summary>
        private void ShowSuccessMessage()
        {
            string script = Constants.CONST_SHOWSUCCESS_JS;
            // The script is written straight into the response. Flush sends it, and End stops
            // further processing of the page, so nothing else is rendered after it.
            Context.Response.Write(script);
            Context.Response.Flush();
            Context.Response.End();
        }

        #endregion

        #endregion
    }
}
