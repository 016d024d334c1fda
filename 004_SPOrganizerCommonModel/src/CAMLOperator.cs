/*
 * Defines CAMLOperator, whose only two values are And and Or.
 */
using Microsoft.SharePoint;

namespace SPOrganizer.Common.Model
{
    public enum CAMLOperator { And, Or };
}
