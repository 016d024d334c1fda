/*
 * A user control that builds one condition of a query from a field name, an operator, a value and
 * an optional And/Or choice. On first load, Page_Load fills the operator list from an XML
 * resource. The event handlers then enable or disable the inputs as the user switches between a
 * listed field and a custom field, or picks an operator. The server validator and the FieldValue
 * property both branch on the selected field value, so the text is checked and converted according
 * to the field.
 */
using System;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;
using SPOrganizer.Common.Model;
using System.Xml.Serialization;
using System.IO;
using SPOrganizer.Properties;
using SPOrganizer.Layouts.sporganizer;

namespace SPOrganizer.CONTROLTEMPLATES.sporganizer
{
    public class QueryBuildControl : UserControl
    {
        protected RadioButton rdbAnd;
        protected RadioButton rdbOr;
        protected DropDownList drpFieldNames;
        protected CheckBox chkCustomField;
        protected TextBox txtCustomField;
        protected DropDownList drpOperators;
        protected TextBox txtValue;
        protected CustomValidator cvFieldType;

        public bool AddNewColumn { get; set; }

        /// <summary>
        /// The typed custom name wins when the checkbox is ticked. Otherwise the selected item's
        /// value is used, falling back to the list's Text when nothing is selected.
        /// </summary>
        public string FieldName
        {
            get
            {
                if (chkCustomField.Checked)
                {
                    return this.txtCustomField.Text;
                }
                else
                {
                    if (drpFieldNames.SelectedItem != null)
                        return this.drpFieldNames.SelectedValue;
                    else
                        return this.drpFieldNames.Text;
                }
            }
        }

        /// <summary>
        /// Unlike FieldName, this returns the selected item's display text, so an item must be
        /// selected whenever the checkbox is unticked.
        /// </summary>
        public string fldname
        {
            get
            {
                if (chkCustomField.Checked)
                {
                    return txtCustomField.Text;
                }
                else
                {
                    return this.drpFieldNames.SelectedItem.Text;
                }
            }
        }

        public string DisplayName
        {
            get
            {
                return this.drpFieldNames.SelectedItem.Text;
            }
        }

        public bool IsAndChecked
        {
            // Reports false whenever the And/Or choice is hidden, whatever the radio button holds.
            get
            {
                if (this.IsShownAndOr)
                {
                    return rdbAnd.Checked;
                }
                else
                    return false;
            }

        }

        public bool IsShownAndOr { get; set; }

        public string OperatorValue
        {
            get { return this.drpOperators.SelectedValue; }
        }

        public bool IsValueValid
        {
            // A custom field, or the field matching bm.ajx(), accepts any text. Fields matching
            // bm.ahc() or bm.ahf() need a parseable date, and the field matching bm.ajw() needs an
            // int, so "12a" there is rejected. Any other field passes.
            get
            {
                //custom value supplies string
                if (chkCustomField.Checked || string.Equals(bm.ajx(), this.drpFieldNames.SelectedValue, StringComparison.InvariantCultureIgnoreCase))
                    return true;
                else if (string.Equals(bm.ahc(), this.drpFieldNames.SelectedValue, StringComparison.InvariantCultureIgnoreCase)
                    || string.Equals(bm.ahf(), this.drpFieldNames.SelectedValue, StringComparison.InvariantCultureIgnoreCase))
                {
                    // The start value is overwritten by TryParse; only the success flag is used.
                    DateTime outDateTime = DateTime.Now;
                    return DateTime.TryParse(this.txtValue.Text, out outDateTime);
                }
                else if (string.Equals(bm.ajw(), this.drpFieldNames.SelectedValue, StringComparison.InvariantCultureIgnoreCase))
                {
                    int value = 0;
                    return int.TryParse(this.txtValue.Text, out value);
                }
                else
                    return true;
            }
        }

        /// <summary>
        /// field value according to the type of the field
        /// </summary>
        public string FieldValue
        {
            // Empty text gives an empty string. For the bm.ajw() field the text is parsed as a
            // long and multiplied by 1024 before formatting with bm.ahb(), so "5" becomes 5120.
            // Text that will not parse gives an empty string.
            get
            {
                var val = this.txtValue.Text;

                if (string.IsNullOrEmpty(val))
                    return string.Empty;

                if (!chkCustomField.Checked)
                    if (string.Equals(bm.ajw(), this.drpFieldNames.SelectedValue, StringComparison.InvariantCultureIgnoreCase))
                    {
                        long llVal = 0;
                        if (!long.TryParse(this.txtValue.Text, out llVal))
                            return string.Empty;
                        return string.Format(bm.ahb(), llVal * 1024);
                    }
                    else
                        return this.txtValue.Text;
                else
                    return this.txtValue.Text;
            }
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            // Bound only on the first request so postbacks keep the user's operator choice instead
            // of rebinding.
            if (!IsPostBack)
            {
                var serView = Properties.Resources.QueryOperators;
                var ser = new XmlSerializer(typeof(QueryOperators));
                using (var reader = new StringReader(serView))
                {
                    var operators = ser.Deserialize(reader) as QueryOperators;
                    this.drpOperators.DataSource = operators.Items.ToList();
                    this.drpOperators.DataBind();
                }
            }
        }

        protected void drpOperators_SelectedIndexChanged(object sender, EventArgs e)
        {
            var op = this.drpOperators.SelectedValue;
            // The value box is disabled for the two operators matching bm.agy() or bm.agz(),
            // compared case-insensitively, and enabled for every other operator.
            this.txtValue.Enabled = !string.Equals(bm.agy(), op, StringComparison.InvariantCultureIgnoreCase) 
                && !string.Equals(bm.agz(), op, StringComparison.InvariantCultureIgnoreCase);
        }

        protected void chkField_CheckedChanged(object sender, EventArgs e)
        {
            // Keeps exactly one field input usable: the custom text box while ticked, the list
            // otherwise. A sender that is not a CheckBox is ignored.
            var chk = sender as CheckBox;

            if (chk != null)
            {
                this.txtCustomField.Enabled = chk.Checked;
                this.drpFieldNames.Enabled = !chk.Checked;
            }
        }

        protected void cusValid_Validate(object sender, ServerValidateEventArgs e)
        {
            // Validation reuses IsValueValid so the validator and the property cannot disagree.
            e.IsValid = IsValueValid;
        }
    }
}
