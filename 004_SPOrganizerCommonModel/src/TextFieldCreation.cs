using Microsoft.SharePoint;

namespace SPOrganizer.Common.Model
{
    /// <summary>
    /// Class for Text field creation model
    /// </summary>
    public class TextFieldCreation : IFieldCreation
    {
        #region [ Properties ]
        /// <summary>
        /// Gets or sets the max length.
        /// </summary>
        /// <value>The max length.</value>
        public int MaxLength { get; set; }

        /// <summary>
        /// Gets or sets the default value.
        /// </summary>
        public override object DefaultValue
        {
            get
            {
                // Passes straight through to the base property; the override adds no behavior of
                // its own.
                return base.DefaultValue;
            }
            set
            {
                base.DefaultValue = value;
            }
        }
        #endregion

        /// <summary>
        /// Assigns the values to field.
        /// </summary>
        /// <param name="field">The field.</param>
        protected override SPField AssignValuesToField(SPField field)
        {
            // Only SPFieldText fields are changed. For any other field type, null is returned
            // instead of the input field.
            SPFieldText txtField = field as SPFieldText;
            if (txtField != null)
            {
                txtField.MaxLength = this.MaxLength;
                // Format turns a null default into an empty string, not null.
                txtField.DefaultValue = string.Format("{0}", DefaultValue);
            }
            return txtField;
        }

    }
}
