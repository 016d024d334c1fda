/*
 * Serves an application page that adds one new column, of a type the user picks, to each list the
 * user checks in the current web, and records each result in a log and in audit entries through a
 * service proxy. On the first request, Page_Load checks the license state and redirects to the
 * registration page in some states. It then binds the visible lists, fills the lookup column
 * pickers from the first list and builds the taxonomy tree through PopulateTaxTree and
 * CreateSubTerms. Postback handlers refill the lookup columns when another list is picked, and
 * load external content types and their fields from the Business Data Connectivity catalog.
 * btnCreate_Click turns the form into one IFieldCreation object, sets its shared properties and
 * calls CreateField once per checked list. When the page runs as a popup, which a query string
 * parameter signals, the ribbon is hidden and the dialog is closed by ending the response.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Data;
using System.Linq;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.Navigation;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint.Taxonomy;
using Microsoft.SharePoint.Utilities;
using Microsoft.SharePoint.WebPartPages;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml.XPath;
using System.Xml.Xsl;
using Microsoft.BusinessData.MetadataModel;
using Microsoft.BusinessData.MetadataModel.Collections;
using Microsoft.SharePoint.BusinessData.SharedService;
using SPOrganizer.Common.Model;
using Pelvera.SPO;
using Microsoft.BusinessData.Runtime;
using ZalvaVik;

namespace SPOrganizer.Layouts.sporganizer
{
    public partial class createnewfield : SPOLayoutPageBase
    {
        /// <summary>
        /// Captured when the page object is built. Only drplookuplist_OnSelectedIndexChanged uses
        /// it, to resolve the picked list by its title; the other methods read SPContext.Current
        /// again.
        /// </summary>
        private SPWeb site = SPContext.Current.Web;

        /// <summary>
        /// Holds the XML written from the one-row FieldDetail table for the list being processed.
        /// It is set before CreateField, so the failure audit in the catch block still carries the
        /// row for the list that failed.
        /// </summary>
        public string Definition;
        /// <summary>
        /// Holds the log message of the last successful creation. On failure, the catch block
        /// appends the separator and the error text to it and logs the combined string.
        /// </summary>
        public string exception;
        /// <summary>
        /// ListName and ListUrl are set for each list before its column is created, so the catch
        /// block can write the failure audit against the list that threw.
        /// </summary>
        public string ListName;
        public string ListUrl;
        /// <summary>
        /// Reset on every click. Only the text, multiline, choice, number, date and person branches
        /// set it from the Require Yes radio; Boolean, lookup, external content, taxonomy and
        /// default columns stay not required.
        /// </summary>
        public bool isrequired = false;


        /// <summary>
        /// This method will hide the ribbon when the page is opened as a popup
        /// </summary>

        private void HideRibbonTemp()
        {
            // The ribbon is hidden only when the page was opened with the popup query string
            // parameter; a normal page view keeps its ribbon.
            if (isEvalAndisPostback())
            {
                SPRibbon ribbonCurrent = SPRibbon.GetCurrent(this.Page);
                if (ribbonCurrent != null)
                {
                    ribbonCurrent.CommandUIVisible = false;
                }
            }
        }
        /// <summary>
        /// The ribbon check runs at PreRender on every request, postbacks included, so the ribbon
        /// stays hidden after each button click in the dialog.
        /// </summary>
        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            HideRibbonTemp();
        }
        /// <summary>
        /// All setup happens on the first request only; on postbacks the bound lists, column
        /// pickers and taxonomy tree come back from view state, so rebinding here would wipe the
        /// user's selections.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            if (!IsPostBack)
            {
                var _currentSite = SPContext.Current.Site;
                ZalvaVik.Fennodex_LicWebEvaluation examplevss = new ZalvaVik.Fennodex_LicWebEvaluation();
                var checker = new EvalChecker();
                var isEvalExpired = checker.CheckEval(false, false);

                // An expired state sends the user to the registration page, which is resolved
                // relative to the layouts folder.
                if (Product.EvalType == Product.EvalTypeEnum.Expired)
                {
                    Microsoft.SharePoint.Utilities.SPUtility.Redirect("sporganizer/registration.aspx", SPRedirectFlags.CheckUrl | SPRedirectFlags.RelativeToLayoutsPage | SPRedirectFlags.Static, Context);
                }

                if (Product.EvalType == Product.EvalTypeEnum.Eval)
                {
                    // The link text is built from the evaluation object's current day and total
                    // period, and the link points to the registration page under the current web.
                    licenseHyperLinkButton.Text = "You have applied a valid license key for " + examplevss.GetNthDay() + " days out of " + examplevss.GetTotalPeriod() + "days Evaluation.";
                    licenseHyperLinkButton.NavigateUrl = SPContext.Current.Web.Url + "/_layouts/sporganizer/registration.aspx";
                    var proxy = DORNEMEX.Service.DORNEMEXServiceClient.GetProxy();
                    List<string> licensedetails = proxy.LicenseDetails();


                    // The fifth entry of the license details from the service is compared with the
                    // site collection URL; when they differ, the user is redirected to
                    // registration.
                    var guidtypes = licensedetails[4];

                    if (!String.Equals(SPContext.Current.Site.Url, guidtypes))
                    {
                        Microsoft.SharePoint.Utilities.SPUtility.Redirect("sporganizer/registration.aspx", SPRedirectFlags.CheckUrl | SPRedirectFlags.RelativeToLayoutsPage | SPRedirectFlags.Static, Context);
                    }

                    if (String.Equals(guidtypes, "00000000-0000-0000-0000-000000000000"))
                    {
                        Microsoft.SharePoint.Utilities.SPUtility.Redirect("sporganizer/registration.aspx", SPRedirectFlags.CheckUrl | SPRedirectFlags.RelativeToLayoutsPage | SPRedirectFlags.Static, Context);
                    }
                }
                // This state only changes the link text; it does not redirect.
                if (Product.EvalType == Product.EvalTypeEnum.NFRLicense)
                {
                    licenseHyperLinkButton.Text = "You have applied a valid license key for " + examplevss.GetNthDay() + " days out of " + examplevss.GetTotalPeriod() + " days Evaluation.";
                }

                // For the basic and restricted license types, the license bar and its link are
                // hidden, whatever text the earlier branches set.
                if (Product.LicenseType == SPOrgWebPart.BasicSettingsStr || Product.LicenseType == SPOrgWebPart.RestrictedSettingsStr)
                {
                    lictbar.Visible = false;
                    licenseHyperLinkButton.Visible = false;
                }

                // A consulting license redirects only once its evaluation period has run out.
                if (Product.EvalType == Product.EvalTypeEnum.Consulting)
                {
                    if (Product.isEvalPeriodExpired)
                    {
                        Microsoft.SharePoint.Utilities.SPUtility.Redirect("sporganizer/registration.aspx", SPRedirectFlags.CheckUrl | SPRedirectFlags.RelativeToLayoutsPage | SPRedirectFlags.Static, Context);
                    }
                }

                // The context web is not disposed here because the request still uses it; later
                // calls in the same request read SPContext.Current.Web again rather than keeping
                // this reference.
                var siteColl = Microsoft.SharePoint.SPContext.Current.Web;
                {
                    var listCollection = siteColl.Lists;
                    // The query keeps lists that are neither application lists nor hidden nor
                    // external lists and projects each to its ID and title. It is lazy, so each
                    // ToList below runs the filter over the list collection again.
                    var selectedlsts =
                        listCollection.Cast<SPList>()
                            .Where(
                                lst =>
                                !lst.IsApplicationList && !lst.Hidden &&
                                !(lst.BaseTemplate == SPListTemplateType.ExternalList))
                            .Select(lst => new { ID = lst.ID, Name = lst.Title });

                    // The list ID is the item value, so btnCreate_Click can rebuild it with new
                    // Guid(item.Value) for each checked list.
                    lstCheckBoxs.DataSource = selectedlsts.ToList();
                    lstCheckBoxs.DataMember = "ID";
                    lstCheckBoxs.DataValueField = "ID";
                    lstCheckBoxs.DataTextField = "Name";
                    lstCheckBoxs.DataBind();

                    // The same projection feeds the lookup source dropdown; its first item is the
                    // initial selection.
                    drplookuplist.DataSource = selectedlsts.ToList();
                    drplookuplist.DataMember = "ID";
                    drplookuplist.DataValueField = "ID";
                    drplookuplist.DataTextField = "Name";
                    drplookuplist.DataBind();
                    // The column pickers start from the first list in the dropdown, found by its
                    // title, so they match what the dropdown shows before the user changes it.
                    var splist = siteColl.Lists[drplookuplist.Items[0].Text];

                    foreach (SPField field in splist.Fields)
                    {
                        // This filter must stay the same as the one in
                        // drplookuplist_OnSelectedIndexChanged, or the pickers would differ after
                        // a list change. For example, a visible Number column is offered, while a
                        // Choice or Person column, or any column that enforces unique values, is
                        // left out.
                        if (field.Title != "Workflow History" && 
                            field.Title != "Attachments" &&
                            field.Title != "Edit" &&
                            field.Title != "ContentType" &&
                            field.Title != "Workflow Instance ID" &&
                            !field.Hidden && !field.EnforceUniqueValues && field.Type != SPFieldType.User
                            && field.Type != SPFieldType.Invalid && field.Type != SPFieldType.Lookup
                            && field.Type != SPFieldType.Attachments && field.Type != SPFieldType.Choice
                            && field.Type != SPFieldType.Currency && field.Type != SPFieldType.Computed
                            && field.Type != SPFieldType.MultiChoice && field.Type != SPFieldType.Note
                            && field.Type != SPFieldType.URL && field.Type != SPFieldType.Boolean)
                        {
                            // The same title goes to the main lookup column dropdown and to the
                            // additional fields checklist, and btnCreate_Click resolves both back
                            // by title.
                            drplookupcolumn.Items.Add(field.Title);
                            chklookupadditional.Items.Add(field.Title);
                        }
                    }

                    // The term store tree is built once, here, and is kept across postbacks by the
                    // TreeView.
                    PopulateTaxTree();

                }
            }
        }

        /// <summary>
        /// Builds one creation object from the chosen data type and creates the column on each
        /// checked list. A failure before the per-list loop lands in the outer catch and is shown
        /// on the page, while a failure inside the loop is audited and the page moves on to the
        /// closing steps.
        /// </summary>
        protected void btnCreate_Click(object sender, EventArgs e)
        {

            try
            {
                // The OK button is disabled while the column is being created. It is enabled again
                // by the non-popup path or by the outer catch.
                btnOK.Enabled = false;
                ListItem selected = rdbDataTypes.SelectedItem;
                var desc = txtDescription.Text;
                isrequired = false;
                var columnName = txtColumnName.Text.Trim();
                var add = chkAddToDefaultView.Checked;
                IFieldCreation dispatcherCreation;

                switch (selected.Value)
                {
                    case SPOrganizer.Common.Model.Constants.SingleLineOfText:
                        // An empty box gives a maximum length of 255. A value such as "100" gives
                        // 100, and text that is not an integer throws a FormatException that the
                        // outer catch shows.
                        var maxLength = string.IsNullOrEmpty(txtsingleMaxCharacter.Text.Trim()) ? 255
                                            : int.Parse(txtsingleMaxCharacter.Text.Trim());
                        var defaultvalue = txtTextDefaultValue.Text;


                        
                        dispatcherCreation = new TextFieldCreation
                        {
                            DefaultValue = txtTextDefaultValue.Text,
                            MaxLength = maxLength

                        };
                        if (rdbRequireYes.Checked) isrequired = true;
                        break;
                    case SPOrganizer.Common.Model.Constants.MultilineText:
                        // An empty row limit falls back to 6 lines, the box's own default.
                        var rowlimitation = string.IsNullOrEmpty(txtMultilinelimit.Text.Trim()) ? 6 : int.Parse(txtMultilinelimit.Text.Trim());
                        // The multiline column is always created with no default value; only the
                        // row limit comes from the form.
                        dispatcherCreation = new MultiLineFieldCreation
                        {
                            DefaultValue = string.Empty,
                            MaxRowLimit = rowlimitation

                        };
                        if (rdbRequireYes.Checked) isrequired = true;
                        break;
                    case SPOrganizer.Common.Model.Constants.Choice:
                        // The hidden field carries one choice per line. Splitting on both CR and
                        // LF and dropping empty entries turns "Red\r\nBlue\r\n" into "Red" and
                        // "Blue", and each choice is then trimmed.
                        var choices = hidChoiceFieldChoices.Value.Trim();
                        string[] choicesArray = choices.Split(new[] { '\n', '\r' },
                                                              StringSplitOptions.RemoveEmptyEntries);
                        var chArray = choicesArray.Select(ch => ch.Trim());
                        var choiceType = 0;
                        var btnrdoChoice = rdblistchodisplaytype.SelectedItem;
                        var ismultichoicefield = false;
                        // Radio button maps to 1, drop-down to 0 (SPChoiceFormatType); any other display choice is
                        // treated as checkboxes, stored as a multi-choice field with type 0.
                        if (string.Equals(btnrdoChoice.Value, Constants.RadioButton, StringComparison.InvariantCultureIgnoreCase))
                            choiceType = 1;
                        else if (string.Equals(btnrdoChoice.Value, Constants.DropDown, StringComparison.InvariantCultureIgnoreCase))
                            choiceType = 0;
                        else
                        {
                            choiceType = 0;
                            ismultichoicefield = true;
                        }
                        // ToArray fixes the trimmed choices before they are handed on.
                        dispatcherCreation = new ChoiceFieldCreation
                        {
                            Choices = chArray.ToArray(),
                            ChoiceType = choiceType,
                            DefaultValue = txtChoiceDefaultValue.Text.Trim(),
                            IsMultiChoiceField = ismultichoicefield
                        };
                        if (rdbRequireYes.Checked) isrequired = true;
                        break;

                    case SPOrganizer.Common.Model.Constants.Number:
                        // Empty bounds become the Int64 extremes. For example, min "1" and an
                        // empty max give the range 1 to Int64.MaxValue, and with no default
                        // entered the default becomes 1.
                        var min = string.IsNullOrEmpty(txtMin.Text.Trim()) ? Int64.MinValue
                                            : long.Parse(txtMin.Text.Trim());
                        var max = string.IsNullOrEmpty(txtMax.Text.Trim()) ? Int64.MaxValue
                                            : long.Parse(txtMax.Text.Trim());

                        // With no default entered the default becomes the minimum; with both min
                        // and default empty there is no default.
                        var ivalue = string.IsNullOrEmpty(txtNumDefaultValue.Text.Trim()) ? (min == Int64.MinValue ? (double?)null : min)
                                        : Double.Parse(txtNumDefaultValue.Text.Trim());

                        // Only the Automatic value is matched by name. Every other dropdown value
                        // is parsed as an integer and cast to SPNumberFormatTypes, so those values
                        // must be the enum's numeric values.
                        var dropdowndecimalvalue = drpdownDecimal.SelectedItem;
                        SPNumberFormatTypes numberformatflag = SPNumberFormatTypes.NoDecimal;
                        if (string.Equals(dropdowndecimalvalue.Value, Constants.Automatic, StringComparison.InvariantCultureIgnoreCase))
                        {
                            numberformatflag = SPNumberFormatTypes.Automatic;
                        }
                        else
                        {
                            numberformatflag = (SPNumberFormatTypes)int.Parse(dropdowndecimalvalue.Value);
                        }
                        dispatcherCreation = new NumberFieldCreattion
                        {
                            DefaultValue = ivalue,
                            MaxValue = max,
                            MinValue = min,
                            NumberFormatType = numberformatflag,
                        };
                        if (rdbRequireYes.Checked) isrequired = true;
                        break;

                    case SPOrganizer.Common.Model.Constants.Boolean:
                        // The default is passed as the yes/no dropdown's string value. The Require
                        // radio is not read for this type, so the column is never made required.
                        dispatcherCreation = new BooleanFieldCreation
                        {
                            TypeAsString = selected.Value,
                            DefaultValue = drpyesno.SelectedItem.Value

                        };
                        break;

                    case SPOrganizer.Common.Model.Constants.DateAndTime:
                        // An empty default leaves the column without a default.
                        var datevalue = string.IsNullOrEmpty(txtDateDefaultValue.Text.Trim()) ? (DateTime?)null
                                    : DateTime.Parse(txtDateDefaultValue.Text.Trim());
                        // DateTime.Parse reads the default with the server thread's current
                        // culture, so the same text can give different dates under different
                        // cultures.
                        dispatcherCreation = new DateTimeFieldCreation
                        {
                            DefaultValue = datevalue,
                            IsDateOnly = rdbDateOnly.Checked
                        };
                        if (rdbRequireYes.Checked) isrequired = true;
                        break;

                    case SPOrganizer.Common.Model.Constants.PersonOrGroup:
                        // UserSelectionMode is true when only people, and not groups, may be
                        // picked; SHowField is the value of the chosen display field.
                        dispatcherCreation = new UserFieldCreation
                        {
                            AllowMultipleValues = rdbMultiUserYes.Checked,
                            UserSelectionMode = rdbUserPeopleOnly.Checked,
                            SHowField = drpShowField.SelectedItem.Value
                        };
                        if (rdbRequireYes.Checked) isrequired = true;
                        break;

                    case SPOrganizer.Common.Model.Constants.Lookup:
                        // The source list is resolved by the title shown in the dropdown, not by
                        // its ID value.
                        var tempWeb = SPContext.Current.Web;
                        var originalsplist = tempWeb.Lists[drplookuplist.SelectedItem.Text];
                        // The additional fields are passed on by their titles, as they appear in
                        // the checklist.
                        List<ListItem> lstAdditional =
                            chklookupadditional.Items
                                .Cast<ListItem>().Where(item => item.Selected).ToList();
                        var lookupadditionalFields = new List<string>();

                        if (lstAdditional != null)
                        {
                            foreach (var splistAdditional in lstAdditional)
                            {
                                lookupadditionalFields.Add(splistAdditional.Text);
                            }
                        }
                        // The picked column title is turned into that column's internal name,
                        // which is what the lookup stores.
                        dispatcherCreation = new LookupFieldCreation
                        {
                            lookupListId = originalsplist.ID,
                            AllowMultipleValues = chklookupMulti.Checked,
                            lookupField =
                                originalsplist.Fields[drplookupcolumn.SelectedItem.Text].InternalName,
                            lookupAdditionalFields = lookupadditionalFields

                        };
                        break;
                    case SPOrganizer.Common.Model.Constants.ExternalContent:

                        // The checked external fields go on by name; the checklist is filled by
                        // the entity picker handlers below.
                        List<ListItem> lstbcsadditional =
                                  chkbcsadditional.Items
                                      .Cast<ListItem>().Where(item => item.Selected).ToList();
                        var bcsadditionalFields = new List<string>();

                        foreach (var splistAdditional in lstbcsadditional)
                        {
                            bcsadditionalFields.Add(splistAdditional.Text);
                        }
                        // The entity and field names come from the dropdown text, which
                        // btnEntityPicker_OnClick or drpExternalCtype_OnSelectedIndexChanged
                        // filled on an earlier postback.
                        dispatcherCreation = new BcsFieldCreation()
                            {
                                BcsEntityName = drpExternalCtype.SelectedItem.Text,
                                BcsEntityField = drpExternalColumn.SelectedItem.Text,
                                BcsHasActions = chkActionsMenu.Checked,
                                bcsSecFields = bcsadditionalFields.ToArray()
                            };
                        break;
                    case SPOrganizer.Common.Model.Constants.Taxonomy:
                        // The selected tree node gives its ID, depth and value path. In the tree
                        // built by PopulateTaxTree, depth 0 is a term store, 1 a group, 2 a term
                        // set and 3 or more a term, so a term set's path reads
                        // storeId/groupId/termSetId. With no node selected, SelectedNode is null
                        // and the outer catch shows the error.
                        dispatcherCreation = new TaxonomyFieldCreation
                        {
                            selectedtaxTermset = TreeView1.SelectedNode.Value,
                            taxTreeDepth = TreeView1.SelectedNode.Depth,
                            taxTreeValuePath = TreeView1.SelectedNode.ValuePath,
                            taxAllowMultipleValues = chkTaxMulValues.Checked,
                            taxtreeparenttext = TreeView1.SelectedNode.Parent.Text,
                            AllowFillIn = rdbTaxFillYes.Checked,
                            TaxDisplayFormat = rdbTaxDisplayFormat.Items[1].Selected


                        };
                        break;

                    default:
                        // Any other type value gets the base creation object, which carries only
                        // the common settings set below.
                        dispatcherCreation = new FieldCreation();
                        break;
                }
                if (dispatcherCreation != null)
                {
                    // The common settings are applied after the switch, so they hold for every
                    // type. Uniqueness is always turned off, and the existing-field choice comes
                    // from its radio button.
                    dispatcherCreation.IsRequired = isrequired;
                    dispatcherCreation.Description = desc;
                    dispatcherCreation.DisplayName = columnName;
                    dispatcherCreation.IsAddtoDefaultView = add;
                    dispatcherCreation.TypeAsString = selected.Value;
                    dispatcherCreation.IsEnforceUnique = false;
                    dispatcherCreation.HasCreateFieldAlreadyExists = rdbCreateFieldExistsYes.Checked;
                    
                    // The values of the checked lists are the list ID strings bound in Page_Load.
                    List<ListItem> selectedlsts = lstCheckBoxs.Items
                                                          .Cast<ListItem>().Where(item => item.Selected).ToList();

                    // One proxy serves all audit calls, for successes and failures alike.
                    var siosvcProxy = DORNEMEX.Service.DORNEMEXServiceClient.GetProxy();

                    // One try covers the whole loop, so the first failure stops the lists after
                    // it. For example, with lists A, B and C checked and B failing, A is created
                    // and audited as a success, B is audited as a failure and C is not touched.
                    try
                    {
                        foreach (ListItem item in selectedlsts)
                        {
                            this.ListName = item.Text;
                            // The list URL is resolved before CreateField, so the catch block can
                            // still report it if creation fails.
                            this.ListUrl = dispatcherCreation.ListUrl(new Guid(item.Value));

                            // Populate the definition with the new field information   


                            StringWriter stringwriter = new StringWriter();
                            // A one-row table naming the root web, the list and the column is
                            // written out as XML and becomes the Definition sent with the action
                            // entry.
                            DataTable dt = new DataTable("FieldDetail");
                            dt.Columns.Add("WebAplicationName");
                            dt.Columns.Add("ListName");
                            dt.Columns.Add("FieldName");
                            DataRow dr = dt.NewRow();
                            dr["WebAplicationName"] = SPContext.Current.Site.RootWeb.Title;
                            dr["ListName"] = item.Text;
                            dr["FieldName"] = txtColumnName.Text;
                            dt.Rows.Add(dr);
                            dt.WriteXml(stringwriter);



                            this.Definition = stringwriter.ToString();

                            // The column is created only after ListName, ListUrl and Definition
                            // are set, because the catch block depends on all three.
                            dispatcherCreation.CreateField(new Guid(item.Value));


                            // To Log information about Creating New Field
                            this.exception = "New Field " + txtColumnName.Text + " Created in the list " + item.Text;
                            string strMessageCreatenewField = "New Field " + txtColumnName.Text + " Created in the list " + item.Text;

                            // Each success writes one log event and three audit records: the
                            // action, the audited list and the column detail.
                            LoggingService.LogEvent("SPOrgLogging", strMessageCreatenewField);

                            siosvcProxy.AddActionEntry("FieldDetail", Definition, SPContext.Current.Web.CurrentUser.LoginName.ToString(), DateTime.UtcNow, Pelvera.SPO.Constants.ActionSuccessResult, Pelvera.SPO.Constants.FieldActionType);
                            siosvcProxy.AddAuditObjectEntry(item.Text, SPContext.Current.Site.RootWeb.Title, Pelvera.SPO.Constants.ListAuditType, dispatcherCreation.ListUrl(new Guid(item.Value)));
                            siosvcProxy.AddAuditDetailsEntry(txtColumnName.Text, null, txtColumnName.Text, DateTime.UtcNow, Pelvera.SPO.Constants.ActionSuccessResult, Pelvera.SPO.Constants.FieldActionType);

                        }
                    }
                    catch (TimeoutException)
                    {
                        // Passing false keeps the response running, so the script registration and
                        // dialog handling below still run after a timeout.
                        Response.Redirect(Pelvera.SPO.Constants.TimeoutRedirectUrl, false);
                    }
                    catch (System.Threading.ThreadAbortException ex)
                    {
                        // The runtime raises a ThreadAbortException again at the end of this
                        // catch, so only the log line takes effect here.
                        LoggingService.LogError("SPOrgLogging", ex.Message);
                    }
                    catch (Exception ex)
                    {
                        // The error text is appended to the last success message. If no list has
                        // succeeded yet, string concatenation treats the null field as empty.
                        this.exception = this.exception + Pelvera.SPO.Constants.ExceptionSeparator + ex.Message;
                        LoggingService.LogError("SPOrgLogging", this.exception);

                        // The failure audit uses the Definition, ListName and ListUrl set for the
                        // list that threw.
                        siosvcProxy.AddActionEntry("FieldDetail", Definition, SPContext.Current.Web.CurrentUser.LoginName.ToString(), DateTime.UtcNow, ex.Message, Pelvera.SPO.Constants.ActionFailureType);
                        siosvcProxy.AddAuditObjectEntry(this.ListName, SPContext.Current.Site.RootWeb.Title, Pelvera.SPO.Constants.ListAuditType, this.ListUrl);
                        siosvcProxy.AddAuditDetailsEntry("FieldDetail", null, txtColumnName.Text, DateTime.UtcNow, ex.Message, Pelvera.SPO.Constants.ActionFailureType);
                    }

                }

                // The redirect script is registered whatever happened inside the per-list loop.
                this.ClientScript.RegisterClientScriptBlock(this.Page.GetType(), "Redirect Script", Pelvera.SPO.Constants.RedirectScript, true);

                // In a popup the response is ended, which closes the dialog; on a normal page the
                // OK button is enabled again for another column.
                if (isEvalAndisPostback())
                {
                    ModalDialogClose();

                }
                else
                {

                    btnOK.Enabled = true;

                }

            }

            catch (Exception ex)
            {
                // Errors raised before the loop, such as a parse failure or a missing selection,
                // are logged and shown in the error literal, and the OK button is enabled again.
                LoggingService.LogError("SPOrgLogging", ex.Message);
                litErrorText.Text = ex.Message;
                btnOK.Enabled = true;
            }


        }

        /// <summary>
        /// Sends the user to the reports list page, resolved relative to the layouts folder.
        /// </summary>
        protected void ImageButton1_OnClick(object sender, EventArgs e)
        {
            Microsoft.SharePoint.Utilities.SPUtility.Redirect("sporganizer/listofreports.aspx", SPRedirectFlags.CheckUrl | SPRedirectFlags.RelativeToLayoutsPage | SPRedirectFlags.Static, Context);
        }


        /// <summary>
        /// Returns true when the popup parameter is in the query string with a value. For example,
        /// "?param=1" gives true, while a missing parameter or "?param=" gives false.
        /// </summary>
        private bool isEvalAndisPostback()
        {
            string reqType = Request.QueryString[Common.Model.Constants.PopUpBaseUrl];
            if (!string.IsNullOrEmpty(reqType))
            {
                return true;
            }
            return false;
        }

        private void ModalDialogClose()
        {
            // Writes a fixed message to the response, flushes it and ends the request.
            // Response.End raises a ThreadAbortException, so nothing after this call in the page
            // renders.
            string writetext = Constants.overwriteessserialmsg;
            Context.Response.Write(writetext);
            Context.Response.Flush();
            Context.Response.End();
        }

        /// <summary>
        /// Rebuilds both column pickers for the newly picked lookup list. They are cleared first so
        /// columns from the previous list do not stay behind.
        /// </summary>
        protected void drplookuplist_OnSelectedIndexChanged(object sender, EventArgs e)
        {
            drplookupcolumn.Items.Clear();
            chklookupadditional.Items.Clear();

            // The list is found by title through the web captured when the page was built.
            var originalsplist = site.Lists[drplookuplist.SelectedItem.Text];

            foreach (SPField field in originalsplist.Fields)
            {
                // This must stay the same as the column filter in Page_Load.
                if(field.Title!="Workflow History" && field.Title!="ContentType" &&
                                field.Title!="Workflow Instance ID" &&field.Title!="Attachments" && 
                                field.Title!="Edit" && !field.Hidden && !field.EnforceUniqueValues && 
                                field.Type != SPFieldType.User && field.Type != SPFieldType.Invalid &&
                                field.Type != SPFieldType.Lookup && field.Type != SPFieldType.Attachments && 
                                
                                field.Type != SPFieldType.Choice && field.Type != SPFieldType.Currency &&
                                field.Type != SPFieldType.Computed && field.Type != SPFieldType.MultiChoice &&
                                field.Type != SPFieldType.Note && field.Type != SPFieldType.URL &&
                                field.Type != SPFieldType.Boolean) 
                {
                    drplookupcolumn.Items.Add(field.Title);
                    chklookupadditional.Items.Add(field.Title);
                }
            }
        }

        /// <summary>
        /// Loads every external content type from the farm's Business Data Connectivity catalog
        /// into the type dropdown. It then fills the column pickers from the first type, which is
        /// also the dropdown's default selection.
        /// </summary>
        protected void btnEntityPicker_OnClick(object sender, EventArgs e)
        {
            imgnew.Visible = true;
            drpExternalCtype.Enabled = true;
            drpExternalColumn.Enabled = true;
            var spSite = SPContext.Current.Site;

            try
            {
                drpExternalCtype.Items.Clear();
                drpExternalColumn.Items.Clear();
                chkbcsadditional.Items.Clear();

                SPServiceContext spServiceContext = SPServiceContext.GetContext(spSite);
                // The catalog is read from the local farm's BDC service for this site's service
                // context, and the wildcard name returns entities of every name.
                BdcService bdcService = SPFarm.Local.Services.GetValue<BdcService>();
                IMetadataCatalog catalogMetadataApplication = bdcService.GetDatabaseBackedMetadataCatalog(spServiceContext);
                INamespacedEntityDictionaryDictionary externalcontentcollection = catalogMetadataApplication.GetEntities("*");

                IEntity selectedEntity = null;
                // The counter stops the selection after the first entity, so the columns shown
                // match the first item in the dropdown.
                var flag3 = 0;
                foreach (var exterAppEntity in externalcontentcollection)
                {
                    drpExternalCtype.Items.Add(exterAppEntity.Name);
                    if (flag3 == 0)
                    {
                        selectedEntity = exterAppEntity;
                        flag3++;
                    }
                }

                // Columns come from the first SpecificFinder method instance only. If the entity
                // has none, the name stays empty and the view lookup that follows receives an
                // empty string.
                IEnumerable<IMethodInstance> instances = selectedEntity.GetMethodInstances(MethodInstanceType.SpecificFinder).Values;
                string value = string.Empty;
                foreach (var instance in instances)
                {
                    value = instance.Name;
                    break;
                }

                // Each field name of that finder view goes to both the main column dropdown and
                // the additional fields checklist.
                var externalcontentecoll = selectedEntity.GetSpecificFinderView(value).Fields;

                foreach (var entitycolls in externalcontentecoll)
                {
                    drpExternalColumn.Items.Add(entitycolls.Name);
                    chkbcsadditional.Items.Add(entitycolls.Name);

                }
            }
            catch (Exception ex)
            {
                // Any catalog error is shown on the page; the dropdowns keep whatever was added
                // before the error.
                litErrorText.Text = ex.Message;
            }
            imgnew.Visible = false;


        }





        //Populate External content type columns based on selected Content type
        protected void drpExternalCtype_OnSelectedIndexChanged(object sender, EventArgs e)
        {
            // Fills the column pickers for the newly chosen external content type and leaves the
            // type list as it is.
            imgnew.Visible = true;
            drpExternalCtype.Enabled = true;
            drpExternalColumn.Enabled = true;
            var spSite = SPContext.Current.Site;

            try
            {

                drpExternalColumn.Items.Clear();
                chkbcsadditional.Items.Clear();

                SPServiceContext spServiceContext = SPServiceContext.GetContext(spSite);
                BdcService bdcService = SPFarm.Local.Services.GetValue<BdcService>();
                IMetadataCatalog catalogMetadataApplication = bdcService.GetDatabaseBackedMetadataCatalog(spServiceContext);
                INamespacedEntityDictionaryDictionary externalcontentcollection = catalogMetadataApplication.GetEntities("*");

                IEntity selectedEntity = null;
                // The entity is matched by the dropdown text. If several entities share that name,
                // the last one wins; if none matches, selectedEntity stays null and the catch
                // below shows the error.
                foreach (var exterAppEntity in externalcontentcollection)
                {
                    if (exterAppEntity.Name == drpExternalCtype.SelectedItem.Text)
                    {
                        selectedEntity = exterAppEntity;
                    }
                }


                // As in the entity picker, only the first SpecificFinder instance decides which
                // view's fields are listed.
                IEnumerable<IMethodInstance> instances = selectedEntity.GetMethodInstances(MethodInstanceType.SpecificFinder).Values;
                string value = string.Empty;
                foreach (var instance in instances)
                {
                    value = instance.Name;
                    break;
                }

                var externalcontentecoll = selectedEntity.GetSpecificFinderView(value).Fields;

                foreach (var entitycolls in externalcontentecoll)
                {
                    drpExternalColumn.Items.Add(entitycolls.Name);
                    chkbcsadditional.Items.Add(entitycolls.Name);

                }
            }
            catch (Exception ex)
            {
                litErrorText.Text = ex.Message;
            }
            imgnew.Visible = false;





        }






        #region Taxonomy


        /// <summary>
        /// Builds the tree as term store, group, term set, term and sub-terms. Two group kinds are
        /// shown: groups that are neither system nor site collection groups, and site collection
        /// groups whose access IDs include the current site collection.
        /// </summary>
        public void PopulateTaxTree()
        {

            try
            {

                // ExpandDepth 0 shows only the term store nodes at first; the user expands the
                // rest.
                TreeView1.ExpandDepth = 0;
                TreeView1.HoverNodeStyle.Font.Bold = true;
                TreeView1.HoverNodeStyle.Font.Underline = false;
                TreeView1.CollapseImageUrl = "../Images/other.png";
                TreeView1.ExpandImageUrl = "../Images/Standard.png";



                TaxonomySession taxonomySession = new TaxonomySession(SPContext.Current.Site);
                TermStoreCollection termStore = taxonomySession.TermStores;

                foreach (TermStore ts in termStore)
                {

                    TreeNode tsNode = new TreeNode(ts.Name);
                    tsNode.Text = ts.Name;
                    // Each node's Value is the ID of its term store, group, term set or term,
                    // which the taxonomy branch of btnCreate_Click reads from the selected node.
                    tsNode.Value = ts.Id.ToString();
                    TreeView1.Nodes.Add(tsNode);

                    tsNode.ImageUrl = "../Images/TNode.png";

                    //Get Each Group
                    foreach (Group termGroup in ts.Groups)
                    {

                        // First group kind: groups open to any site, meaning not system groups and
                        // not bound to a site collection.
                        if ((termGroup.IsSystemGroup == false) && (termGroup.IsSiteCollectionGroup == false))
                        {
                            TreeNode grpNode = new TreeNode(termGroup.Name);
                            grpNode.Text = termGroup.Name;
                            grpNode.Value = termGroup.Id.ToString();
                            tsNode.ChildNodes.Add(grpNode);

                            grpNode.ImageUrl = "../Images/GNode.png";

                            //Get Each TermSet
                            foreach (TermSet termSet in termGroup.TermSets)
                            {
                                TreeNode tsSetNode = new TreeNode(termSet.Name);
                                tsSetNode.Text = termSet.Name;
                                tsSetNode.Value = termSet.Id.ToString();
                                grpNode.ChildNodes.Add(tsSetNode);

                                tsSetNode.ImageUrl = "../Images/TSNode.png";


                                // Terms are walked directly here; deeper levels go through
                                // CreateSubTerms.
                                if (termSet.Terms.Count != 0)
                                {
                                    //Get Each Level Terms
                                    foreach (Term term in termSet.Terms)
                                    {
                                        TreeNode termNode = new TreeNode(term.Name);
                                        termNode.Text = term.Name;
                                        termNode.Value = term.Id.ToString();
                                        tsSetNode.ChildNodes.Add(termNode);


                                        // Reused terms get their own icon so they can be told
                                        // apart from terms defined in place.
                                        if (term.IsReused)
                                        {
                                            termNode.ImageUrl = "../Images/TreeReuse.png";
                                        }
                                        else
                                        {
                                            termNode.ImageUrl = "../Images/Treenode.png";
                                        }


                                        //Get Each Level Terms
                                        if (term.Terms.Count != 0)
                                        {
                                            foreach (Term subterm in term.Terms)
                                            {
                                                TreeNode subtermNode = new TreeNode(subterm.Name);
                                                subtermNode.Text = subterm.Name;
                                                subtermNode.Value = subterm.Id.ToString();
                                                termNode.ChildNodes.Add(subtermNode);


                                                if (subterm.IsReused)
                                                {
                                                    subtermNode.ImageUrl = "../Images/TreeReuse.png";
                                                }
                                                else
                                                {
                                                    subtermNode.ImageUrl = "../Images/Treenode.png";
                                                }


                                                // CreateSubTerms adds the levels below this
                                                // sub-term, so the tree reaches every depth.
                                                CreateSubTerms(subterm, subtermNode);
                                            }
                                        }

                                    }
                                }

                            }

                        }
                        //This Site Collection Group
                        if ((termGroup.IsSiteCollectionGroup == true) && (termGroup.SiteCollectionAccessIds.Contains(SPContext.Current.Site.ID)))
                        {
                            // Second group kind: site collection groups shown only where this site
                            // collection appears in their access IDs. The nodes are built the same
                            // way as in the first branch.
                            TreeNode grpNode = new TreeNode(termGroup.Name);
                            grpNode.Text = termGroup.Name;
                            grpNode.Value = termGroup.Id.ToString();
                            tsNode.ChildNodes.Add(grpNode);

                            grpNode.ImageUrl = "../Images/GNode.png";

                            //Get Each TermSet
                            foreach (TermSet termSet in termGroup.TermSets)
                            {
                                TreeNode tsSetNode = new TreeNode(termSet.Name);
                                tsSetNode.Text = termSet.Name;
                                tsSetNode.Value = termSet.Id.ToString();
                                grpNode.ChildNodes.Add(tsSetNode);


                                tsSetNode.ImageUrl = "../Images/TSNode.png";



                                if (termSet.Terms.Count != 0)
                                {
                                    //Get Each Level Terms
                                    foreach (Term term in termSet.Terms)
                                    {
                                        TreeNode termNode = new TreeNode(term.Name);
                                        termNode.Text = term.Name;
                                        termNode.Value = term.Id.ToString();
                                        tsSetNode.ChildNodes.Add(termNode);

                                        if (term.IsReused)
                                        {
                                            termNode.ImageUrl = "../Images/TreeReuse.png";
                                        }
                                        else
                                        {
                                            termNode.ImageUrl = "../Images/Treenode.png";

                                        }

                                        //Get Each Level Terms
                                        if (term.Terms.Count != 0)
                                        {
                                            foreach (Term subterm in term.Terms)
                                            {
                                                TreeNode subtermNode = new TreeNode(subterm.Name);
                                                subtermNode.Text = subterm.Name;
                                                subtermNode.Value = subterm.Id.ToString();
                                                termNode.ChildNodes.Add(subtermNode);


                                                if (subterm.IsReused)
                                                {
                                                    subtermNode.ImageUrl = "../Images/TreeReuse.png";
                                                }
                                                else
                                                {
                                                    subtermNode.ImageUrl = "../Images/Treenode.png";
                                                }

                                                // Recursion adds the deeper levels for this group
                                                // kind as well.
                                                CreateSubTerms(subterm, subtermNode);

                                            }
                                        }
                                    }
                                }

                            }

                        }
                    }

                }

            }
            catch (Exception ex)
            {
                // Any taxonomy error is only logged, and the nodes added before it stay in the
                // tree.
                LoggingService.LogError(Constants.Default, ex.Message);
            }
        }






        //Function to Create Child Nodes for SubTerms
        public void CreateSubTerms(Term term, TreeNode treeNode)
        {
            // Adds each child term of the given term under the given node and then recurses into
            // that child, so a chain such as Term > Sub > Leaf ends with Leaf two levels under
            // Term's node.
            if (term.Terms.Count != 0)
            {
                foreach (Term subterm in term.Terms)
                {
                    TreeNode subtermNode = new TreeNode(subterm.Name);
                    subtermNode.Text = subterm.Name;
                    subtermNode.Value = subterm.Id.ToString();
                    treeNode.ChildNodes.Add(subtermNode);


                    // Uses the same icon rule for reused terms as PopulateTaxTree.
                    if (subterm.IsReused)
                    {

                        subtermNode.ImageUrl = "../Images/TreeReuse.png";
                    }
                    else
                    {
                        subtermNode.ImageUrl = "../Images/Treenode.png";
                    }


                    if (subterm.Terms.Count != 0)
                    {
                        CreateSubTerms(subterm, subtermNode);
                    }
                }
            }
        }

        #endregion

    }
}
