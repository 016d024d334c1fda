using System;
using System.ServiceModel;
using System.ServiceModel.Activation;

using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.Utilities;

namespace DORNEMEX.Service
{
    /// <summary>
    /// <see cref="ServiceHostFactoryBase"/>
    /// </summary>
    /// <remarks>
    /// This provides hosting factory which is neccessary for <see cref="DORNEMEXServiceApplication"/>
    /// </remarks>
    internal sealed class DORNEMEXServiceHostFactory : ServiceHostFactoryBase
    {
        /// <summary>
        /// Create the service host for <see cref="DORNEMEXServiceApplication"/>.
        /// </summary>
        /// <param name="constructorString">constructor string</param>
        /// <param name="baseAddresses">base Uri collection</param>
        /// <returns>A <see cref="ServiceHost"/> for <see cref="DORNEMEXServiceApplication"/>.</returns>
        /// <remarks>
        /// This method is called when SharePoint server try to access Service application proxy
        /// </remarks>
        public override ServiceHostBase CreateServiceHost(string constructorString, Uri[] baseAddresses)
        {
            // Hosts the service application class at the base addresses that SharePoint provides.
            ServiceHost host = new ServiceHost(typeof(DORNEMEXServiceApplication), baseAddresses);
            // Applies SharePoint's claims-based authentication and binding configuration to the
            // host.
            SPServiceHostOperations.Configure(host,SPServiceAuthenticationMode.Claims);
            return host;
        }
    }
}
