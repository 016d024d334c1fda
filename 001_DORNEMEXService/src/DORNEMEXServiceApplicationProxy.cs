using System;
using System.Collections.Generic;
using System.Threading;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Utilities;
using System.ServiceModel;
using DORNEMEX.Service.Entities;
using DORNEMEX.Service.DataContext;
using System.ServiceModel.Channels;

namespace DORNEMEX.Service
{
    /// <summary>
    /// This class gvies the application level service client proxy instance.
    /// </summary>
    [SupportedServiceApplication("47f75ee3-2a76-41f3-a23b-3483b9b59d41", "2.2.0.0", typeof(DORNEMEXServiceProxy))]
    [IisWebServiceApplicationProxyBackupBehavior]
    [System.Runtime.InteropServices.Guid("f2e3e8b1-6531-4956-918a-7689a8e238de")]
    public class DORNEMEXServiceApplicationProxy : SPIisWebServiceApplicationProxy
    {
        /// <summary>
        /// This is the upper bound on idle opened channels kept for reuse. Channels returned while
        /// the cache is at this size are closed instead.
        /// </summary>
        private const int _maxChannelCacheSize = 5;
        private static TimeSpan _defaultOperationTimeout;

        private Queue<ISPOrganizerContract> _channelCache;
        private ChannelFactory<ISPOrganizerContract> _channelFactory;
        private string _endpointConfigName;
        private object _channelFactoryLock = new object();

        /// <summary>
        /// The load balancer is persisted with the proxy object in the farm configuration, so it
        /// survives between processes. Provision and Unprovision forward to it.
        /// </summary>
        [Persisted]
        private SPServiceLoadBalancer _loadBalancer;

        public int actId = 0;

        #region  Constructor
        static DORNEMEXServiceApplicationProxy()
        {
            // MaxValue means no operation timeout has been captured yet. GetChannel replaces it
            // with the timeout of the first channel it creates.
            _defaultOperationTimeout = TimeSpan.MaxValue;
        }

        /// <summary>
        /// Parameterless Constructor
        /// </summary>
        public DORNEMEXServiceApplicationProxy()
        {
            // The parameterless constructor is used when the persisted object is rehydrated.
            // Non-persisted fields such as the cache and the lock must be created here, because
            // field state is not restored for them.
            this._channelCache = new Queue<ISPOrganizerContract>();
            this._channelFactoryLock = new object();
        }

        /// <summary>
        /// Parameterized Constructor
        /// </summary>
        /// <param name="name"></param>
        /// <param name="proxy"></param>
        /// <param name="serviceAddress"></param>
        public DORNEMEXServiceApplicationProxy(string name, DORNEMEXServiceProxy proxy, Uri serviceAddress)
            : base(name, proxy, serviceAddress)
        {
            // A round-robin balancer spreads successive operations across the servers behind the
            // given service address.
            this._loadBalancer = new SPRoundRobinServiceLoadBalancer(serviceAddress);
            this._channelCache = new Queue<ISPOrganizerContract>();
            this._channelFactoryLock = new object();
        }
        #endregion

        #region Method Overrides

        /// <summary>
        /// TypeName
        /// </summary>
        public override string TypeName
        {
            get
            {
                return "SP Information Organizer Service Proxy";
            }
        }

        /// <summary>
        /// Application Service Proxy Provision
        /// </summary>
        public override void Provision()
        {
            // The load balancer is provisioned before the base proxy. Update then persists both
            // changes to the configuration database.
            this._loadBalancer.Provision();
            base.Provision();
            this.Update();
        }

        /// <summary>
        /// Application Service UnProvision
        /// </summary>
        /// <param name="deleteData"></param>
        public override void Unprovision(bool deleteData)
        {
            // This reverses Provision in the same order: the load balancer first, then the base
            // proxy, then persisting the change.
            this._loadBalancer.Unprovision();
            base.Unprovision(deleteData);
            this.Update();
        }

        #endregion Method Overrides

        #region @@private members

        private ChannelFactory<T> CreateChannelFactory<T>(string endpointConfigName)
        {
            // Client endpoint settings are read from a configuration file under the versioned
            // SharePoint setup path for version 15, not from the web application's own config. The
            // endpoint names "http" and "https" must exist in that file.
            string configFile = SPUtility.GetVersionedGenericSetupPath("WebClients\\Pelvera\\DORNEMEX", 15);
            System.Configuration.Configuration config = OpenClientConfiguration(configFile);
            ChannelFactory<T> factory = null;
            factory = new System.ServiceModel.Configuration.ConfigurationChannelFactory<T>(endpointConfigName,
                                                                                           config, null);
            // Claims authentication is configured on the factory, so every channel created from it
            // carries the caller's claims identity to the service.
            SPChannelFactoryOperations.ConfigureCredentials<T>(factory, SPServiceAuthenticationMode.Claims);
            return factory;
        }

        private string GetEndpointConfigName(Uri address)
        {
            // Only http and https addresses are accepted. Any other scheme throws
            // NotSupportedException before a factory or channel is created. GetChannel stores the
            // resolved name in _endpointConfigName once the matching factory is created.
            string name;
            if (address.Scheme == System.Uri.UriSchemeHttp)
                name = "http";
            else if (address.Scheme == System.Uri.UriSchemeHttps)
                name = "https";
            else
                throw new NotSupportedException("UnSupported endpoint address.");

            return name;
        }

        /// <summary>
        /// delegate declaration for code to run in ISPOrganizerContract
        /// </summary>
        /// <param name="contract"></param>
        private delegate void CodeToRunOnChannel(ISPOrganizerContract contract);

        /// <summary>
        /// delegate declaration for generic code
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="application"></param>
        internal delegate void CodeToRun<T>(T application);

        private ISPOrganizerContract GetChannel(Uri address, out bool cachedChannel)
        {
            ISPOrganizerContract channel = null;
            cachedChannel = false;

            EndpointAddress endpointAddress = new EndpointAddress(address);

            // Create a base channel factory when the first endpoint address is known.
            // Update the channel factory when the binding type of the address has changed.
            // Channel factory is used to create channels used for xml message transmission
            // using request/reply pattern, send packets to a receiver,
            // can get the endpoint config name from address
            string endpointConfigName = GetEndpointConfigName(address);

            // Double-checked locking: the cheap test outside the lock skips locking on the common
            // path. The repeated test inside the lock stops two threads from both building a
            // factory.
            if (_channelFactory == null || endpointConfigName != _endpointConfigName)
            {
                bool lockTaken = false;
                try
                {
                    Monitor.Enter(_channelFactoryLock, ref lockTaken);

                    if ((_channelFactory == null) || (endpointConfigName != _endpointConfigName))
                    {
                        // The replaced factory is disposed so that its underlying resources are
                        // released before the new factory is assigned.
                        if (_channelFactory != null)
                        {
                            // dispose the previous channel factory
                            using (_channelFactory) { }
                        }
                        _channelFactory = CreateChannelFactory<ISPOrganizerContract>(endpointConfigName);
                        _endpointConfigName = endpointConfigName;
                    }
                }
                finally
                {
                    if (lockTaken)
                    {
                        Monitor.Exit(_channelFactoryLock);
                    }
                }
            }

            // Get a channel instance from the channel cache.
            // Need to lock the cached channel queue.
            bool lockTakenChannelCache = false;
            try
            {
                // The queue object itself serves as the lock for every cache access, both here and
                // in PutChannel.
                Monitor.Enter(_channelCache, ref lockTakenChannelCache);

                // Entries are dequeued until an opened channel to this address is found, which is
                // reused. Other entries are closed and the local reference is cleared.
                while (_channelCache.Count > 0)
                {
                    channel = _channelCache.Dequeue();

                    IChannel ichannel = channel as IChannel;
                    if (ichannel != null)
                    {
                        // If a cached channel state is opened and it goes to the address
                        // the load balancer chose, set the cached channel flag.
                        if (ichannel.State == CommunicationState.Opened && ((IClientChannel)channel).RemoteAddress.Uri == address)
                        {
                            cachedChannel = true;
                            break;
                        }

                        // close the dequeued channel
                        try
                        {
                            // Close errors on cached channels are logged and ignored so that a
                            // single broken cached channel cannot stop the current request.
                            ichannel.Close();
                        }
                        catch (Exception ex)
                        {
                            Logging.LoggingService.LogError("SPIOService", ex.Message);
                        }
                        // channel is not required for further operation
                        channel = null;
                    }
                }
            }
            finally
            {
                if (lockTakenChannelCache)
                {
                    Monitor.Exit(_channelCache);
                }
            }

            // If channel could not be obtained from cache, 
            // create a new channel instance on the cached base channel factory.
            if (channel == null)
            {
                // Create a new channel for each use and rely on cache for reuse.
                channel = 
                    SPChannelFactoryOperations.CreateChannelAsProcess(_channelFactory, endpointAddress);

                // Save the channel factory default timeout. Don't set the timeout till now.
                if (TimeSpan.MaxValue == _defaultOperationTimeout)
                {
                    _defaultOperationTimeout = ((IContextChannel)channel).OperationTimeout;
                }
            }

            return channel;
        }

        internal void RunOnChannel<T>(CodeToRun<T> codeToRun)
        {
            RunOnChannel(codeToRun, 1.0);
        }

        /// <summary>
        /// Up to 10 attempts are made. The loop repeats only while tryChannelAgain stays true, and
        /// it is cleared once the call succeeds or whenever the channel was not flagged as cached.
        /// A failed call on a freshly created channel is therefore not retried, and the failure of
        /// the last attempt is thrown to the caller.
        /// </summary>
        internal void RunOnChannel<T>(CodeToRun<T> codeToRun, double operationTimeoutFactor)
        {
            using (new SPMonitoredScope("SP Organizer Service"))
            {
                // Try to get the service endpoint address from the load balancer.
                SPServiceLoadBalancerContext context = null;

                bool tryChannelAgain = true;
                int tryChannelCount = 0;
                // Every pass begins its own load-balancer operation, and the finally block below
                // ends it. Each attempt may be sent to a different server.
                while (tryChannelAgain && tryChannelCount < 10)
                {
                    // Yes, we need to try again!
                    tryChannelCount++;

                    try
                    {
                        // Load balance the operation to remote server.
                        context = _loadBalancer.BeginOperation();

                        // Get a channel instance from the channel cache.
                        bool cachedChannel = false;
                        IChannel channel = GetChannel(context.EndpointAddress, out cachedChannel) as IChannel;

                        // By default, all channels created from the same ChannelFactory share 
                        // the same OperationTimeout value. Here we're overriding the origianl 
                        // channel timeout value set inside the EndpointAddress object. 
                        // Use the default value if the scaling factor is 1.0.
                        TimeSpan timeout = _defaultOperationTimeout;
                        if (channel != null)
                        {
                            // The factory default timeout is scaled only when the factor differs
                            // from 1.0. For example, a 30 second default (300,000,000 ticks) with
                            // a factor of 2.0 gives 600,000,000 ticks, or 60 seconds. Math.Ceiling
                            // rounds any fractional tick up, so the scaled value never falls short
                            // of the product.
                            if (operationTimeoutFactor != 1.0)
                            {
                                timeout = new System.TimeSpan(
                                    System.Convert.ToInt64(
                                        Math.Ceiling(_defaultOperationTimeout.Ticks * operationTimeoutFactor)));
                            }

                            ((IContextChannel)channel).OperationTimeout = timeout;
                        }

                        // If no cached channel is used, there's no need to retry the operation over newly created channel.
                        if (!cachedChannel)
                        {
                            tryChannelAgain = false;
                        }

                        try
                        {
                            // The channel is cast through object because T is unconstrained. T
                            // must be a type the channel implements, otherwise the cast throws,
                            // which is logged and treated like any other call failure.
                            codeToRun((T)(object)channel);
                            tryChannelAgain = false;
                            // Cache channel if it's in valid state.
                            PutChannel(channel);
                            // Once the channel has been handed to PutChannel, clearing the local
                            // reference stops the finally block from aborting a channel that now
                            // sits in the cache.
                            channel = null;

                        }
                        catch (Exception ex)
                        {
                            // Logging Exceptions. A call with no attempt left is passed on to
                            // the caller, so a failure is not taken for an empty result.
                            Logging.LoggingService.LogError("SPIOService", ex.Message);
                            if (!tryChannelAgain || tryChannelCount >= 10)
                            {
                                throw;
                            }
                        }
                        finally
                        {
                            // Ensure channel abortion.
                            if ((channel != null) && (channel.State != CommunicationState.Closed))
                            {
                                channel.Abort();
                            }
                        }  //finally block
                    }
                    finally
                    {
                        // end operation
                        if (context != null)
                        {
                            context.EndOperation();
                        }
                    }
                } //while loop ends
            }
        }

        private void PutChannel(System.ServiceModel.Channels.IChannel channel)
        {
            ISPOrganizerContract contract = channel as ISPOrganizerContract; // Check the instance type.

            // Put the channel in the cache only when:
            // - It's a valid service application contract instance
            // - It's in an operational state 
            // - The channel cache is not full
            if ((contract != null) && (channel.State == System.ServiceModel.CommunicationState.Opened)
                && (_channelCache.Count < _maxChannelCacheSize))
            {
                bool lockTaken = false;
                try
                {
                    Monitor.Enter(_channelCache, ref lockTaken);

                    _channelCache.Enqueue(contract);
                }
                finally
                {
                    if (lockTaken)
                    {
                        Monitor.Exit(_channelCache);
                    }
                }
            }
            else if (channel != null)
            {
                // Close the stale and non-operational instance.
                try
                {
                    channel.Close();
                }
                catch (Exception ex)
                {
                    // Logging Exceptions
                    Logging.LoggingService.LogError("SPIOService", ex.Message);
                }
            }
        }

        #endregion @@private members

        /// <summary>
        /// Getting all entries from database
        /// </summary>
        /// <returns></returns>
        public List<Detail> GetAllEntries()
        {
            List<Detail> result = new List<Detail>();
            // The result starts as an empty list and keeps that value if every attempt fails,
            // because RunOnChannel swallows call exceptions.
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serviceApplciation)
            {
                result = serviceApplciation.GetAllEntries();
            });
            return result;
        }

        /// <summary>
        /// Product Activation
        /// </summary>
        /// <param name="Cfg"></param>
        /// <param name="Lic"></param>
        /// <param name="Date"></param>
        /// <param name="Url"></param>
        public void AddDetailsEntry(string Cfg, string Lic, DateTime Date, string Url)
        {
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serviceApplicaiton)
            {
                serviceApplicaiton.AddDetailsEntry(Cfg, Lic, Date, Url);
            });
        }

        /// <summary>
        /// add action entries
        /// </summary>
        /// <param name="name"></param>
        /// <param name="definition"></param>
        /// <param name="author"></param>
        /// <param name="created"></param>
        /// <param name="remarks"></param>
        /// <param name="status"></param>
        public void AddActionEntry(string name, string definition, string author, DateTime created,
                                          string remarks, string status)
        {
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serviceApplication)
            {
                serviceApplication.AddActionEntry(name, definition, author, created, remarks, status);
            });
        }

        /// <summary>
        /// This method gives the audit object added entries in database
        /// </summary>
        /// <param name="name"></param>
        /// <param name="parentName"></param>
        /// <param name="type"></param>
        /// <param name="url"></param>
        public void AddAuditObjectEntry(string name, string parentName, string type, string url)
        {
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serviceApplication)
            {
                serviceApplication.AddAuditObjectEntry(name, parentName, type, url);
            });
        }

        /// <summary>
        /// This method gives the audit details added entries in database
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="oldValue"></param>
        /// <param name="newValue"></param>
        /// <param name="changedOn"></param>
        /// <param name="remarks"></param>
        /// <param name="status"></param>
        public void AddAuditDetailsEntry(string propertyName, string oldValue, string newValue,
            DateTime changedOn, string remarks, string status)
        {
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serviceApplication)
            {
                serviceApplication.AddAuditDetails(propertyName, oldValue, newValue, changedOn, remarks, status);
            });
        }


        /// <summary>
        /// Recycle/Delete Manager - Adding clean up entries to database
        /// </summary>
        /// <param name="entries"></param>
        public void AddCleanUpEntriesToDB(List<ItemCleanUp> entries)
        {
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serviceApplication)
            {
                serviceApplication.AddCleanUpEntryToDB(entries);
            });
        }

        /// <summary>
        /// Recycle Manager - Getting entries from database
        /// </summary>
        /// <param name="SiteId"></param>
        /// <returns></returns>
        public List<ItemCleanUp> GetRecycledItemsLogEntries(Guid SiteId)
        {
            List<ItemCleanUp> recycleditems = new List<ItemCleanUp>();
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serviceApplicaiton)
            {
                recycleditems = serviceApplicaiton.GetRecycledLogEntries(SiteId);
            });
            return recycleditems;
        }

        /// <summary>
        /// Delete Manager - Getting entries from database
        /// </summary>
        /// <param name="SiteId"></param>
        /// <returns></returns>
        public List<ItemCleanUp> GetDeletedItemsLogEntries(Guid SiteId)
        {
            List<ItemCleanUp> deleteditems = new List<ItemCleanUp>();
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serviceApplicaiton)
            {
                deleteditems = serviceApplicaiton.GetDeletedLogEntries(SiteId);
            });
            return deleteditems;
        }

        /// <summary>
        /// Getting details based on options
        /// </summary>
        /// <param name="actionOption"></param>
        /// <param name="loginName"></param>
        /// <returns></returns>
        public List<ActivityLogs> GetActivityLogEntries(string actionOption, string loginName)
        {
            List<ActivityLogs> activityLogs = new List<ActivityLogs>();
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serviceApplication)
            {
                activityLogs = serviceApplication.GetActivity(actionOption, loginName);
            });
            return activityLogs;
        }

        /// <summary>
        /// Writing error logs
        /// </summary>
        /// <param name="SiteId"></param>
        /// <param name="modulename"></param>
        /// <param name="methodname"></param>
        /// <param name="errormessage"></param>
        public void WriteToErrorLog(Guid SiteId, string modulename, string methodname, string errormessage)
        {
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serApp)
            {
                serApp.WriteToErrorLog(SiteId, modulename, methodname, errormessage);
            });
        }

        public string GetConnectionString()
        {
            // The result stays empty when the remote call does not complete, so callers must treat
            // an empty string as "unavailable".
            string conString = string.Empty;
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serApp)
            {
                conString = serApp.GetConnectionString();
            });
            return conString;
        }

        public void DeleteListItems(ListItemsCleanupDetails removalItems, string currentUser)
        {
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serApp)
            {
                serApp.DeleteListItems(removalItems, currentUser);
            });
        }

        public void DeleteLists(ListsCleanupDetails removalLists, string currentUser)
        {
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serapp)
            {
                serapp.DeleteLists(removalLists, currentUser);
            });
        }

        public void DeleteWebs(WebsCleanupDetails removalWebs, string currentUser)
        {
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serApp)
            {
                serApp.DeleteWebs(removalWebs, currentUser);
            });
        }

        public void ImportMetadata(Guid siteId, Guid webId, string currentUser)
        {
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serApp)
            {
                serApp.ImportMetadata(siteId, webId, currentUser);
            });
        }

        public List<string> LicenseDetails()
        {
            // The result keeps the empty list when no attempt succeeds.
            List<string> licenseDetails = new List<string>();
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serApp)
            {
                licenseDetails = serApp.LicenseDetails();
            });
            return licenseDetails;
        }

        public void ProductActivate(string cfgKey)
        {
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serApp)
            {
                serApp.ProductActivate(cfgKey);
            });
        }

        public void UserMigrateCopy(Guid siteId, Guid webId, string currentUser, string srcText, string destText, List<string> userLogin)
        {
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serApp)
            {
                serApp.UserMigrateCopy(siteId, webId, currentUser, srcText, destText, userLogin);
            });
        }

        public void UserMigrateMove(Guid siteId, Guid webId, string currentUser, string srcText, string destText, List<string> userLogin)
        {
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serApp)
            {
                serApp.UserMigrateMove(siteId, webId, currentUser, srcText, destText, userLogin);
            });
        }

        public void BulkUpdateMetadata(Guid siteId, Guid webId, string currentUser, List<bool> defaultValue,
            List<string> lstNames, List<string> fldNames, List<string> updateValues)
        { 
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serApp)
            {
                serApp.BulkUpdateMetadata(siteId, webId, currentUser, defaultValue, lstNames, fldNames, updateValues);
            });
        }

        /// <summary>
        /// All arguments are passed to the service unchanged. The parallel lists, for example the
        /// source and destination mapping columns, are matched by index on the service side.
        /// </summary>
        public void MergeLists(Guid siteId, List<Guid> srcsiteids, Guid destwebId, List<Guid> srcWebids, 
                               string currentUser, string destlstName, List<string> srclstNames, List<string> queryGen,
            bool mappingEnable, List<string> srcmappingColumns, List<string> destmappingColumn, int versioningIndex, bool lookupYes, string refColumn)
        {
           this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serApp)
            {
                serApp.MergeLists(siteId, srcsiteids, destwebId, srcWebids, currentUser, destlstName, 
                   srclstNames,queryGen, mappingEnable, srcmappingColumns, destmappingColumn, versioningIndex, lookupYes, 
                    refColumn);
           });
        }

        public void ContentTypeCreate(Guid siteId, Guid webId, string currentUser, List<string> CtypeName,
           List<string> CtypeDesc, List<string> ParentGrup, List<string> ParentCtype, List<string> CtypeGrup, List<string> NewGrupName)
        {
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serApp)
            {
                serApp.ContentTypeCreate(siteId, webId, currentUser, CtypeName, CtypeDesc, ParentGrup, ParentCtype, CtypeGrup, NewGrupName);
            });
        }

        public void AddExistingColumns(Guid siteId, Guid webId, string currentUser, List<string> columnNames, List<string> ctypeNames, bool updateInheritance)
        {
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serApp)
            {
                serApp.AddExistingColumns(siteId, webId, currentUser, columnNames, ctypeNames, updateInheritance);
            });
        }

        public void AddNewColumn(Guid siteId, Guid webId, string currentUser, List<string> ctypeNames, string columnName, bool updateInheritance)
        {
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serApp)
            {
                serApp.AddNewColumn(siteId, webId, currentUser, ctypeNames, columnName, updateInheritance);
            });
        }

        public void ImportListCreation(Guid siteId, Guid webId, string currentUser)
        {
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serApp)
            {
                serApp.ImportListCreation(siteId, webId, currentUser);
            });
        }

        /// <summary>
        /// The user token is forwarded so that the remote site creation runs with the given user's
        /// identity.
        /// </summary>
        public void sitecollCreation(Guid destsiteId, Guid destwebId, Guid srcsiteId, List<Guid> srcwebids, 
            string currentUser, string sitecolltitle, Guid webappId, Guid cdbId, Microsoft.SharePoint.SPUserToken userToken,
            int versioningIndex, bool permissionsMigrate, bool viewsMigrate, string queryValues, ListFilterQueryDetails listfilterQueries, WebFilterQueryDetails webfilterQueries,bool siteHierarchy)
        {
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serApp)
            {
                serApp.sitecollCreation(destsiteId, destwebId, srcsiteId, srcwebids, currentUser, sitecolltitle, webappId,
                    cdbId, userToken, versioningIndex, permissionsMigrate, viewsMigrate, queryValues, listfilterQueries, webfilterQueries, siteHierarchy);
            });
        }

        public void existingSiteMerge(Guid destSiteId, Guid destwebId, Guid srcsiteId, List<Guid> srcwebids,
            string currentUser, Microsoft.SharePoint.SPUserToken userToken,
            int versioningIndex, bool permissionsMigrate, bool viewsMigrate, string queryValues, ListFilterQueryDetails listfilterQueries, WebFilterQueryDetails webfilterQueries , bool siteHierarchy)
        {
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serApp)
            {
                serApp.existingSiteMerge(destSiteId, destwebId, srcsiteId,
                   srcwebids, currentUser, userToken, versioningIndex,
                    permissionsMigrate, viewsMigrate, queryValues, listfilterQueries, webfilterQueries,siteHierarchy);
            });
        }

        /// <summary>
        /// Writing License Details
        /// </summary>
        /// <param name="licenseDetails"></param>
        /// <param name="connString"></param>
        public void WriteLicense(List<Detail> licenseDetails, string connString)
        {
            this.RunOnChannel<ISPOrganizerContract>(delegate(ISPOrganizerContract serApp)
            {
                serApp.WriteLicense(licenseDetails, connString);
            });
        }
    }
}
