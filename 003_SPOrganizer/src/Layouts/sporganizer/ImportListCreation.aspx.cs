using System;





using Microsoft.SharePoint;

using System.Web;

using System.Web.UI;

using System.Web.UI.WebControls;

using Microsoft.SharePoint.Utilities;

using Microsoft.SharePoint.WebControls;

using Microsoft.SharePoint.WebPartPages;

using System.Security.Permissions;


using DORNEMEX.Service;


using DocumentFormat.OpenXml;

using DocumentFormat.OpenXml.Packaging;

using DocumentFormat.OpenXml.Spreadsheet;

using Microsoft.SharePoint.Administration;

using SPOrganizer;

using SPOrganizer.Common;

using SPOrganizer.Common.Model;


using Microsoft.SharePoint.Taxonomy;


using SPOrganizer.Layouts.sporganizer;

using ZalvaVik;



namespace SPOrganizer.Layouts.sporganizer

{
    public partial class ImportListCreation : SPOLayoutPageBase

    {

        public int columnIndex = 1;

        public int rowIndex = 1;

        public int columnReferenceIndex = 1;





        /// <summary>

        /// check if the page is opened in modal window

        /// </summary>

        /// <returns></returns>

        private bool IsApplicationPageOpenedinModalWindow()

        {

            string ismodal = Request.QueryString[DORNEMEXConstants.MODAL_START_TEXT];



            if (!String.IsNullOrEmpty(ismodal))

            {

                return true;

            }



            return false;

        }



        /// <summary>

        /// hide the ribbon, if page is opened in modal mode 

        /// </summary>

        private void RemoveWelcomeMenu()

        {

            // Only the presence of the query string key matters, not its value.
            if (IsApplicationPageOpenedinModalWindow())

            {



                SPRibbon ribbon = SPRibbon.GetCurrent(this.Page);

                if (ribbon != null)

                    ribbon.CommandUIVisible = false;

            }

        }



        /// <summary>

        /// page pre render 

        /// </summary>

        /// <param name="e"></param>

        protected override void OnPreRender(EventArgs e)

        {

            base.OnPreRender(e);

            RemoveWelcomeMenu();

        }



        /// <summary>

        /// close the modal

        /// </summary>

        private void CloseModal()

        {

            string scriptBlock = DORNEMEXConstants.CLOSE_MODAL_SCRIPT_TEXT;

            Context.Response.Write(scriptBlock);

            Context.Response.Flush();

            // Response.End stops the request, so nothing after CloseModal executes.
            Context.Response.End();

        }



        /// <summary>

        /// Page load event

        /// </summary>

        /// <param name="sender"></param>

        /// <param name="e"></param>

        protected void Page_Load(object sender, EventArgs e)

        {

            // The evaluation check only runs on first load, so postbacks such as the import click
            // skip it.
            if (!IsPostBack)

            {



                Fennodex_LicWebEvaluation checklicf = new Fennodex_LicWebEvaluation();

                EvalChecker evaluationChecker = new EvalChecker();

                bool chklicf = evaluationChecker.CheckEval(false, false);

                if (Product.EvalType == Product.EvalTypeEnum.Eval)

                {

                    // Passing false keeps the response alive, so the rest of the page lifecycle
                    // still runs after the redirect is queued.
                    this.Response.Redirect(EvaluationConstants.EVALUATION_PAGE_NAME, false);

                }

            }

        }



        /// <summary>

        /// page to redirect on cancel

        /// </summary>

        public override string PageToRedirectOnCancel

        {

            get

            {

                return DORNEMEXConstants.SplitConstants.AUTHENTICATE;

            }

        }



        /// <summary>

        /// btn import on click

        /// </summary>

        /// <param name="sender"></param>

        /// <param name="e"></param>

        protected void btnImport_Click(object sender, EventArgs e)

        {

            // Runs inside SPLongOperation so the progress page shows while the service builds the
            // lists; the response is ended by CloseModal or longOperation.End, so nothing after
            // this block reaches the user.
            SPLongOperation.Begin(delegate(SPLongOperation longOperation)

            {

                SPSite siteCollection = SPContext.Current.Site;

                SPWeb rootWeb = SPContext.Current.Web;

                // Lists.Add throws if a list with this name already exists, so the library is
                // removed in the finally block below even when a later step fails.
                rootWeb.Lists.Add(DORNEMEXConstants.SplitConstants.TEMP_LIST_NAME, DORNEMEXConstants.SplitConstants.TEMP_LIST_DESCRIPTION, SPListTemplateType.DocumentLibrary);

                rootWeb.Update();

                SPList list = rootWeb.Lists[DORNEMEXConstants.SplitConstants.TEMP_LIST_NAME];

                try
                {
                list.RootFolder.Files.Add(DORNEMEXConstants.SplitConstants.TEMP_LIST_FILE_NAME, importsheet.PostedFile.InputStream, false);

                DORNEMEXServiceApplicationProxy proxy = DORNEMEXServiceClient.GetProxy();

                // The service is expected to find the uploaded sheet by the fixed temp list and
                // file names, so the upload above must finish before this call.
                proxy.ImportListCreation(siteCollection.ID, rootWeb.ID, rootWeb.CurrentUser.LoginName);

                SPQuery query = new SPQuery();

                query.ViewFields = DORNEMEXConstants.SplitConstants.VIEW_FIELDS;

                query.Query = DORNEMEXConstants.SplitConstants.TEMP_LIST_QUERY;

                query.RowLimit = DORNEMEXConstants.ONE;

                SPListItemCollection col = list.GetItems(query);

                // Assumes the query returns at least one item; if the service has already removed
                // the file, col[0] throws and the temp list is deleted in the finally block.
                SPFile file = col[0].File;

                // The file is deleted before its library so the temp data is gone even though
                // list.Delete would also remove it.
                file.Delete();
                }
                finally
                {
                list.Delete();

                rootWeb.Update();
                }

                ClientScript.RegisterClientScriptBlock(Page.GetType(), DORNEMEXConstants.SUBMIT_TEXT + DORNEMEXConstants.SCRIPT_FILE, DORNEMEXConstants.LITERAL_SCRIPT_TEXT, true);

                // In a dialog the modal is closed by script; otherwise the user is sent to the
                // admin page relative to _layouts.
                if (IsApplicationPageOpenedinModalWindow())

                {

                    CloseModal();

                }

                else

                    longOperation.End(DORNEMEXConstants.ADMIN_URL, SPRedirectFlags.CheckUrl | SPRedirectFlags.RelativeToLayoutsPage, Context, string.Empty);

            });

        }

    }

}
