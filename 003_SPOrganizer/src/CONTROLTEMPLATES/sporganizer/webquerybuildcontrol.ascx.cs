/*
 * Builds a single web query filter clause from a property dropdown, an operator dropdown, a value
 * text box and And/Or radio buttons. On the first request, the operator list is filled from the
 * integer-operator XML resource. Choosing a property rebinds the operators from either the string
 * or the integer resource, depending on that property's position in the list. Choosing a blank or
 * not-blank operator disables the value box. The host page reads the chosen property, operator,
 * trimmed value and And flag through the public properties.
 */
using System;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.SharePoint;
using System.Xml.Serialization;
using System.IO;
using SPOrganizer.Common.Model;
using SPOrganizer.Common.Helpers;
using SPOrganizer.Layouts.sporganizer;

namespace SPOrganizer.CONTROLTEMPLATES.sporganizer
{
    public class webquerybuildcontrol : System.Web.UI.UserControl
    {
        protected RadioButton rdbAnd;
        protected RadioButton rdbOr;
        protected DropDownList drpwebquerynames;
        protected DropDownList drpwebqueryoperators;
        protected TextBox txtwebqueryvalues;
        protected CustomValidator cvFieldType;

        protected void Page_Load(object sender, EventArgs e)
        {
            // Binds only on the first request, so postbacks do not rebind the list and reset the
            // operator the user chose.
            if (!IsPostBack)
            {
                string items = Properties.Resources.intoperators;
                XmlSerializer serializer = new XmlSerializer(typeof(QueryOperators));
                using (StringReader reader = new StringReader(items))
                {
                    // The resource XML is parsed into QueryOperators, and its Items become the
                    // dropdown entries.
                    QueryOperators queryOperators = serializer.Deserialize(reader) as QueryOperators;

                    drpwebqueryoperators.DataSource = queryOperators.Items.ToList();
                    drpwebqueryoperators.DataBind();
                }
              
            }

        }

        protected void cusValid_Validate(object sender, ServerValidateEventArgs e)
        {
            // The result comes from IsValueValid, which returns true for every input, so this
            // validator never fails.
            e.IsValid = IsValueValid;
        }
        public bool IsValueValid
        {
            get
            {
                return true;
            }
        }

        public bool IsAndChecked
        {
            get
            {
                // When the And/Or choice is not shown, this returns false whatever rdbAnd holds.
                if (IsShownAndOr)
                {
                    return rdbAnd.Checked;
                }
                return false;
            }
        }

        /// <summary>
        /// This is a plain field, so it starts as false on every request unless the host sets it
        /// again.
        /// </summary>
        bool _IsShownAndOr;
        public bool IsShownAndOr
        {
            get { return _IsShownAndOr; }
            set { _IsShownAndOr = value; }
        }
        public string webfilterProperty
        {
            get
            {
                return drpwebquerynames.SelectedValue;
            }
        }
        public string webfilterOperator
        {

            get
            {
                return drpwebqueryoperators.SelectedValue;
            }
        }
        public string webfilterValue
        {

            get
            {
                // Because the text is trimmed, input made only of whitespace comes back as an
                // empty string.
                return txtwebqueryvalues.Text.Trim();
            }
        }
        protected void drpOperators_SelectedIndexChanged(object sender, EventArgs e)
        {
            string selOper = drpwebqueryoperators.SelectedValue;
            // The value box is disabled for either blank operator constant, compared ignoring
            // case, and enabled for any other operator.
            txtwebqueryvalues.Enabled = !(string.Equals(CommonUtility.ISBLANKOPERATORS, selOper, StringComparison.InvariantCultureIgnoreCase) ||
                                          string.Equals(CommonUtility.ISNOTBLANKOPERATORS, selOper, StringComparison.InvariantCultureIgnoreCase));
        }
        protected void drpwebquerynames_OnSelectedIndexChanged(object sender, EventArgs e)
        {
            QueryOperators stringOperatorItems;
            QueryOperators intOperatorItems = new QueryOperators();
            string items = Properties.Resources.stringoperators;
            // One serializer serves both resource strings, since both deserialize to
            // QueryOperators.
            XmlSerializer serializer = new XmlSerializer(typeof(QueryOperators));
            using (StringReader reader = new StringReader(items))
            {
                stringOperatorItems = serializer.Deserialize(reader) as QueryOperators;
            }
            string itmes = Properties.Resources.intoperators;
            using (StringReader readers = new StringReader(itmes))
            {
                intOperatorItems = serializer.Deserialize(readers) as QueryOperators;
            }
            // Indices 3 and 5 get the integer operators and every other position gets the string
            // ones. The choice depends on the position in drpwebquerynames, not its value, so
            // reordering that list changes which properties get numeric operators.
            switch (drpwebquerynames.SelectedIndex)
            {
                case 3:
                    drpwebqueryoperators.DataSource = intOperatorItems.Items.ToList();
                    drpwebqueryoperators.DataBind();
                    break;
                case 5:
                    drpwebqueryoperators.DataSource = intOperatorItems.Items.ToList();
                    drpwebqueryoperators.DataBind();
                    break;
                default:

                    drpwebqueryoperators.DataSource = stringOperatorItems.Items.ToList();
                    drpwebqueryoperators.DataBind();
                    break;
            }

        }
    }
}
