using Microsoft.SharePoint;

namespace SPOrganizer.Common.Model
{
    /// <summary>
    /// Class for Multi-line text field creation model
    /// </summary>
    public class MultiLineFieldCreation : IFieldCreation
    {
        #region [ Properties ]
        /// <summary>
        /// Gets or sets the max row limit.
        /// </summary>
        /// <value>The max row limit.</value>
        public int MaxRowLimit { get; set; }
        #endregion




        /// <summary>
        /// Assigns the values to field.
        /// </summary>
        /// <param name="field">The field.</param>
        protected override SPField AssignValuesToField(SPField field)
        {
            // Returns null when the field is not SPFieldMultiLineText, so callers must handle a
            // null result.
            SPFieldMultiLineText txtField = field as SPFieldMultiLineText;
            if (txtField != null)
            {
                // MaxRowLimit sets the number of lines shown in the edit box, not a cap on the
                // content length.
                txtField.NumberOfLines = this.MaxRowLimit;
                txtField.DefaultValue = string.Format("{0}", DefaultValue);
            }
            return txtField;
        }

    }
}
