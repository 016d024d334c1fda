namespace DORNEMEX.Service
{
    /// <summary>
    /// Static class that contains all the constants required for SP-Organizer service application
    /// </summary>
    public static class Constants
    {
        /// <summary>
        /// The SP Organizer Service database script path
        /// </summary>
        public const string SPOrganizerServiceDataBaseScriptPath = "Template\\SQL\\Pelvera\\DORNEMEX\\details_script.sql";

        /// <summary>
        /// The SP Organizer Service create application lint
        /// </summary>
        public const string SPOrganizerServiceCreateApplicationLint = "/_admin/pelvera/DORNEMEX/create.aspx";

        /// <summary>
        /// The proxy application name
        /// </summary>
        public const string ProxyApplicationName = "SP Information Organizer Service Proxy";

        /// <summary>
        /// The proxy connection description
        /// </summary>
        public const string ProxyConnectionDescription = "SP Organizer Service Application connection Proxy";

        /// <summary>
        /// The proxy connection name
        /// </summary>
        public const string ProxyConnectionName = "SP Organizer Service Application Connection";

        /// <summary>
        /// The service instance type name
        /// </summary>
        public const string ServiceInstanceTypeName ="SP Organizer Application Service";

        /// <summary>
        /// The web application installation path
        /// </summary>
        public const string WebApplicationInstallPath = "WebServices\\Pelvera\\DORNEMEX";

        /// <summary>
        /// The web application service name
        /// </summary>
        public const string WebApplicationServiceName = "SP Organizer Application";

        /// <summary>
        /// The web application virtual path
        /// </summary>
        public const string WebApplicationVirtualPath = "SPOrganizer.svc";

        /// <summary>
        /// The web client service path
        /// </summary>
        public const string WebClientServicePath = "WebClients\\Pelvera\\DORNEMEX";

        /// <summary>
        /// The web service create application link
        /// </summary>
        public const string WebServiceCreateApplicationLink = "/_admin/pelvera/DORNEMEX/Create.aspx";

        /// <summary>
        /// The web service database name
        /// </summary>
        public const string WebServiceDatabaseNameIfNotSupplied = "_SPOrganizerServiceApplication";

        /// <summary>
        /// The web service instance description
        /// </summary>
        public const string WebServiceInstanceDescription = "Creates an instance of a SP Organizer Service Application";

        /// <summary>
        /// The web service instance name
        /// </summary>
        public const string WebServiceInstanceName = "SP Information Organizer Service Application";

        /// <summary>
        /// The details table name
        /// </summary>
        public const string DetailsTableName = "[dbo].[Details]";

        /// <summary>
        /// Display name of the service.
        /// </summary>
        public const string FullName = "SP Information Organizer Service";

        /// <summary>
        /// The proxy application properties link.
        /// </summary>
        public const string ProxyApplicationPropertiesLink = "/_admin/pelvera/DORNEMEX/create.aspx";

        /// <summary>
        /// The proxy application manage link.
        /// </summary>
        public const string ProxyApplicationManageLink = "/_admin/pelvera/DORNEMEX/create.aspx";
    }
}
