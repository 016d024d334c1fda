using System;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.BusinessData.SharedService;

namespace SPOrganizer.Common.Model
{
    public partial class UpdateListMetadata
    {
        /// <summary>
        /// Business Data lookup: finds the first external item of the column's external content
        /// type whose filter field (the column's own field when no filter is given) equals value,
        /// and leaves that item's value of the column's field in proKey (null when nothing
        /// matches). The list is read from the current web, which holds ListGuid.
        /// </summary>
        public void GetPropertyID(string siteUrl, Guid listId, string field, string filter, string value)
        {
            proKey = null;
            using (SPSite bdcSite = new SPSite(siteUrl))
            {
                SPBusinessDataField bdcField = (SPBusinessDataField)SPContext.Current.Web.Lists[listId].Fields[field];
                BdcService bdcService = SPFarm.Local.Services.GetValue<BdcService>();
                var catalog = bdcService.GetDatabaseBackedMetadataCatalog(SPServiceContext.GetContext(bdcSite));
                var entity = catalog.GetEntity(bdcField.EntityNamespace, bdcField.EntityName);
                var lobSystemInstance = entity.GetLobSystem().GetLobSystemInstances()[bdcField.SystemInstanceName];
                string matchField = string.IsNullOrEmpty(filter) ? bdcField.BdcFieldName : filter;
                using (var instances = entity.FindFiltered(entity.GetDefaultFinderFilters(), lobSystemInstance))
                {
                    while (instances.MoveNext())
                    {
                        if (Convert.ToString(instances.Current[matchField]) == value)
                        {
                            proKey = Convert.ToString(instances.Current[bdcField.BdcFieldName]);
                            break;
                        }
                    }
                }
            }
        }
    }
}
