/*
 * Defines FieldCategory, with two values: SystemField and NormalField.
 */
using Microsoft.SharePoint;

namespace SPOrganizer.Common.Model
{
    public enum FieldCategory { SystemField, NormalField }
}
