using System.Collections.Generic;
using System.Linq;
using Microsoft.SharePoint.Administration;

namespace DORNEMEX.Service.Helper
{
    public static partial class common
    {
        /// <summary>
        /// The service applications of type T that the farm's service K holds.
        /// </summary>
        internal static IEnumerable<T> GetApplications<T, K>() where T : DORNEMEXServiceApplication where K : SPIisWebService
        {
            K service = SPFarm.Local.Services.GetValue<K>();
            return service.Applications.OfType<T>();
        }
    }
}
