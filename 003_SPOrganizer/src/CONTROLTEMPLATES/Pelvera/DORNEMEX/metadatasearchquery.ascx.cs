/*
 * Builds one condition row of a metadata search: a field, an operator and a value, optionally
 * joined to the previous condition by AND or OR. The operator list is read from an XML resource
 * and bound on the first request only. Callers read FieldName, OperatorValue, IsAndChecked and
 * FieldValue to assemble a query. The custom validator checks the typed value first through
 * IsValueValid. FieldValue then converts kilobyte sizes to bytes and dates to the
 * yyyy-MM-ddTHH:mm:ssZ form.
 */
using System;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml.Serialization;
using System.IO;
using SPOrganizer.Common.Model;
using System.Resources;
using SPOrganizer.Properties;


namespace SPOrganizer.CONTROLTEMPLATES.Pelvera.DORNEMEX
{
    public class metadatasearchquery : UserControl
    {
        protected RadioButton rdbAnd;
        protected RadioButton rdbOr;
        protected DropDownList drpFieldNames;
        protected DropDownList drpOperators;
        protected Label lblValue;
        protected TextBox txtValue;
        protected CustomValidator cvFieldType;

        /// <summary>
        /// Set by the hosting page; when false the AND/OR radio buttons are ignored and
        /// IsAndChecked reports false.
        /// </summary>
        private bool isShownAndOr;

        private bool addNewColumn;

        public bool IsShownAndOr
        {
            get
            {
                return isShownAndOr;
            }
            set
            {
                isShownAndOr = value;
            }
        }

        public bool AddNewColumn
        {
            get
            {
                return addNewColumn;
            }
            set
            {
                addNewColumn = value;
            }
        }

        public string FieldName
        {
            get
            {
                // With nothing selected, this falls back to the list's Text instead of throwing.
                if (drpFieldNames.SelectedItem != null)
                    return drpFieldNames.SelectedValue;
                else
                    return drpFieldNames.Text;
            }
        }

        public string fldname
        {
            get
            {
                  return drpFieldNames.SelectedItem.Text;
            }
        }

        public string DisplayName
        {

            get
            {
                return drpFieldNames.SelectedItem.Text;
            }
        }

        //Returns Is AND or OR
        //True - AND, False - OR
        public bool IsAndChecked
        {
            get
            {
                // A row without the AND/OR choice never reports AND, whatever rdbAnd holds.
                if (IsShownAndOr)
                {
                    return rdbAnd.Checked;
                }
                return false;
            }

        }
        public string OperatorValue
        {
            get
            {
                return drpOperators.SelectedValue;
            }
        }

        public bool IsValueValid
        {
            get
            {
                // Date fields must parse as a DateTime in the current culture. The size threshold
                // must be a whole number within int range, so "12.5" or 3000000000 fails. Any
                // other field accepts any text, including empty text.
                if (string.Equals("SPCreatedDate", drpFieldNames.SelectedValue, StringComparison.InvariantCultureIgnoreCase)
                    || string.Equals("SPFileSizeThresholdand", drpFieldNames.SelectedValue, StringComparison.InvariantCultureIgnoreCase)
                    || string.Equals("SPDateModified", drpFieldNames.SelectedValue, StringComparison.InvariantCultureIgnoreCase))
                {
                    DateTime dateValue = DateTime.Now;
                    return DateTime.TryParse(txtValue.Text, out dateValue);

                }
                else if (string.Equals("SPFileSizeThreshold", drpFieldNames.SelectedValue, StringComparison.InvariantCultureIgnoreCase))
                {
                    int intValue = 0;
                    return int.TryParse(txtValue.Text, out intValue);
                }
                else
                {
                    return true;
                }
            }
        }

        public string FieldValue
        {
            get
            {
                var customeConvert=txtValue.Text;
                // Empty input yields an empty string before any field-specific parsing, so no date
                // or size conversion runs on it.
                if (string.IsNullOrEmpty(customeConvert)) return "";
                // The size is typed in kilobytes and returned in bytes: "5" becomes "5120".
                // Non-numeric text gives an empty string rather than an exception.
                if (string.Equals("SPFileSizeThreshold", drpFieldNames.SelectedValue, StringComparison.InvariantCultureIgnoreCase))
                {
                    long biteValue = 0;
                    if (!long.TryParse(txtValue.Text, out biteValue))
                        return string.Empty;
                    else
                        return string.Format("{0}", biteValue * 1024);
                }
                else if (string.Equals("SPCreatedDate", drpFieldNames.SelectedValue, StringComparison.InvariantCultureIgnoreCase)
                    || string.Equals("SPDateModified", drpFieldNames.SelectedValue, StringComparison.InvariantCultureIgnoreCase))
                {
                    // Parses with the current culture and appends a literal Z without converting
                    // to UTC. Unvalidated bad text throws here.
                    return DateTime.Parse(txtValue.Text).ToString("yyyy-MM-ddTHH:mm:ssZ");
                }
                else
                    return txtValue.Text;            
            }
        }
        protected void Page_Load(object sender, EventArgs e)
        {
            // Binding only on the first request keeps the user's chosen operator across postbacks,
            // since rebinding would reset the selection.
            if (!IsPostBack)
            {
                string xmlOpertorStr =Properties.Resources.QueryOperators;
                XmlSerializer xmlSrl = new XmlSerializer(typeof(QueryOperators));
                using (StringReader stRdr = new StringReader(xmlOpertorStr))
                {
                    QueryOperators queryOperatorsList = xmlSrl.Deserialize(stRdr) as QueryOperators;
                    drpOperators.DataSource = queryOperatorsList.Items.ToList();
                    drpOperators.DataBind();
                }
            }
        }
        protected void drpOperators_SelectedIndexChanged(object sender, EventArgs e)
        {
            string selectedOperator = drpOperators.SelectedValue;
            // The value box is disabled for "=" and "<>" and enabled for every other operator, so
            // choosing "=" greys it out.
            txtValue.Enabled = !string.Equals("=", selectedOperator, StringComparison.InvariantCultureIgnoreCase)
                && !string.Equals("<>", selectedOperator, StringComparison.InvariantCultureIgnoreCase);
        }
        protected void cusValid_Validate(object sender, ServerValidateEventArgs e)
        {
            // Marks the page invalid when IsValueValid fails. Callers that check page validity
            // before reading FieldValue avoid the date parse there throwing on bad text.
            e.IsValid = IsValueValid;
        }
    }
}
