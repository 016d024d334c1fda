using System;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.BusinessData.Infrastructure;
using Microsoft.SharePoint.BusinessData.SharedService;

namespace DORNEMEX.Service.Metadata
{
    public partial class UpdateMetadata
    {
        /// <summary>
        /// Business Data lookup: finds the first external item of the column's external content
        /// type whose filter field (the column's own field when no filter is given) equals value,
        /// links the item to it through the column's related identity field, and leaves the
        /// external item's display value in proKey (null when nothing matches).
        /// </summary>
        public void GetPropertyID(string siteUrl, Guid listId, string field, string filter, string value, SPListItem item)
        {
            proKey = null;
            using (SPSite bdcSite = new SPSite(siteUrl))
            {
                SPBusinessDataField bdcField = (SPBusinessDataField)item.Web.Lists[listId].Fields[field];
                BdcService bdcService = SPFarm.Local.Services.GetValue<BdcService>();
                var catalog = bdcService.GetDatabaseBackedMetadataCatalog(SPServiceContext.GetContext(bdcSite));
                var entity = catalog.GetEntity(bdcField.EntityNamespace, bdcField.EntityName);
                var lobSystemInstance = entity.GetLobSystem().GetLobSystemInstances()[bdcField.SystemInstanceName];
                string matchField = string.IsNullOrEmpty(filter) ? bdcField.BdcFieldName : filter;
                using (var instances = entity.FindFiltered(entity.GetDefaultFinderFilters(), lobSystemInstance))
                {
                    while (instances.MoveNext())
                    {
                        var instance = instances.Current;
                        if (Convert.ToString(instance[matchField]) == value)
                        {
                            item[bdcField.RelatedField] = EntityInstanceIdEncoder.EncodeEntityInstanceId(instance.GetIdentity().GetIdentifierValues());
                            proKey = Convert.ToString(instance[bdcField.BdcFieldName]);
                            break;
                        }
                    }
                }
            }
        }
    }
}
