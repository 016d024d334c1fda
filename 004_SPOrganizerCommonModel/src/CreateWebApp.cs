/*
 * Provisions SharePoint storage for a new site collection in three ways. WebApp builds a whole new
 * web application with its own port, app pool and content database. SiteColl uses an existing
 * content database of an existing web application, and CDatabase adds a new content database to an
 * existing web application. Each copies language and template from the source site's root web and
 * returns the new site collection's ID. All three share one failure path: log the message, write
 * action, audit-object and audit-details entries through the service proxy, and rethrow.
 * randomNumber supplies the port, and checkportUsage tests whether a port can be bound locally.
 */
using System;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint;
using System.IO;
using System.Net.NetworkInformation;
using System.Net;
using System.Net.Sockets;
using Microsoft.SharePoint.Taxonomy;
using DORNEMEX.Service;

namespace SPOrganizer.Common.Model
{
    public class CreateWebApp
    {

        /// <summary>
        /// Requires an SPContext, since the new site collection's owner and the failure audit both
        /// read the current request's user and site. userName picks the identity the new app pool
        /// runs under and is the user named in the failure action entry.
        /// </summary>
        public Guid WebApp(string userName, string sitecollTitle, SPSite srcsite)
        {


            DORNEMEXServiceApplicationProxy _serviceProxy = DORNEMEXServiceClient.GetProxy();
            SPSite TargetSite = null;
            try
            {
                // EnsureUser resolves userName in the source site so its login name can be
                // registered as a managed account below.
                SPUser user = srcsite.RootWeb.EnsureUser(userName);
                // One random number drives several names. For 4321 the app pool is
                // ApplicationPool_Name + "4321", the root directory is PhysicalPath + "4321" and
                // the web application name is WebApp_Name + 4321.
                int HttpPortNumber = Convert.ToInt32(randomNumber());
                string name = user.LoginName;
                // Appending a new GUID gives each call a distinct content database name.
                string dbname = Resources.Database_Name + Guid.NewGuid();
                string dbservername = SPWebService.ContentService.DefaultDatabaseInstance.NormalizedDataSource;
                string OwendId = sitecollTitle;
                string ownername = SPContext.Current.Web.CurrentUser.LoginName;
                string owneremail = SPContext.Current.Web.CurrentUser.Email;
                SPWebApplicationBuilder builder = new SPWebApplicationBuilder(SPFarm.Local);
                builder.Port = HttpPortNumber;
                builder.ApplicationPoolId = Resources.ApplicationPool_Name + HttpPortNumber.ToString();
                // SpecificUser makes the pool run as the managed account set below instead of a
                // built-in identity.
                builder.IdentityType = IdentityType.SpecificUser;
                SPFarmManagedAccountCollection farmaccount = new SPFarmManagedAccountCollection(SPFarm.Local);
                // Returns the existing managed account for this login, or registers a new one if
                // none exists.
                SPManagedAccount traceUser = farmaccount.FindOrCreateAccount(name);
                builder.ManagedAccount = traceUser;
                builder.RootDirectory = new DirectoryInfo(Resources.PhysicalPath + HttpPortNumber.ToString());
                builder.CreateNewDatabase = true;
                builder.DatabaseName = dbname;
                builder.DatabaseServer = dbservername;
                builder.UseNTLMExclusively = true;
                // Create only builds the web application object and Provision then sets it up on
                // the farm, so the display name is set in between.
                SPWebApplication webapp = builder.Create();
                webapp.Name = Resources.WebApp_Name + HttpPortNumber;

                webapp.Provision();

                // The site collection is placed at Site_Url + title in the new web application and
                // owned by the current request's user, not by userName.
                TargetSite = webapp.Sites.Add(Resources.Site_Url + sitecollTitle, sitecollTitle, "", srcsite.RootWeb.Language,
                  srcsite.RootWeb.WebTemplate, SPContext.Current.Web.CurrentUser.LoginName,SPContext.Current.Web.CurrentUser.Name , SPContext.Current.Web.CurrentUser.Email);
                TargetSite.Close();
               
            }
            catch (Exception ex)
            {
                LoggingService.LogError(Resources.DORNEMEX_GroupName, ex.Message);
                // Failures are logged and recorded in three audit entries, then passed on to the
                // caller.
                _serviceProxy.AddActionEntry(Resources.DORNEMEX_WebApp_GroupCreation, ""
                        , userName, DateTime.UtcNow
                        , ex.Message, Constants.ERROR);

                // The audit object names the web application of the current request, not the one
                // being created.
                _serviceProxy.AddAuditObjectEntry(sitecollTitle
                                   , SPContext.Current.Site.WebApplication.DisplayName
                                   , Resources.DORNEMEX_Group_Creation, "");


                _serviceProxy.AddAuditDetailsEntry(Resources.DORNEMEX_WebApp_GroupCreation, "", sitecollTitle, DateTime.UtcNow
                                                   , ex.Message, Constants.ERROR);
                throw;
            }
            // Returns the site collection's ID, not the web application's.
            return TargetSite.ID;

        }
        /// <summary>
        /// Adds a site collection to a chosen content database of a chosen web application, owned
        /// by owner as resolved in the current web.
        /// </summary>
        public Guid SiteColl(string sitecolltitle, SPSite srcsite, Guid webappid, Guid cdbid, string owner)
        {
            TaxonomySession session = new TaxonomySession(srcsite);
            DORNEMEXServiceApplicationProxy _serviceProxy = DORNEMEXServiceClient.GetProxy();
            SPSite tsite = null;
            try
            {
                SPWebApplicationCollection webapps =
                    SPWebService.ContentService.WebApplications;
                SPWebApplication webapp = null;
                SPContentDatabase content = null;
                SPUser user = SPContext.Current.Web.EnsureUser(owner);
                // Scans every web application for the matching ID; an error while reading one
                // entry is logged and the scan goes on. If none matches, webapp stays null, and
                // the next loop throws into the outer catch.
                foreach (SPWebApplication tcweb in webapps)
                {
                    try
                    {
                        if (tcweb.Id == webappid)
                        {
                            webapp = tcweb;
                        }
                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError(Resources.DORNEMEX_GroupName, ex.Message);
                    }
                }
                // Same lookup within that web application, this time for the content database
                // whose ID is cdbid.
                foreach (SPContentDatabase cdb in webapp.ContentDatabases)
                {
                    try
                    {
                        if (cdb.Id == cdbid)
                        {
                            content = cdb;
                        }
                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError(Resources.DORNEMEX_GroupName, ex.Message);
                    }
                }

                // Adding through the content database rather than the web application fixes which
                // database stores the new site collection.
                tsite = content.Sites.Add(Resources.Site_Url + sitecolltitle, sitecolltitle, "", srcsite.RootWeb.Language,
                    srcsite.RootWeb.WebTemplate, user.LoginName, user.Name, user.Email);
            }
            catch (Exception ex)
            {
                LoggingService.LogError(Resources.DORNEMEX_GroupName, ex.Message);
                _serviceProxy.AddActionEntry(Resources.DORNEMEX_Site_GroupCreation, ""
                        , SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow
                        , ex.Message, Constants.ERROR);

                _serviceProxy.AddAuditObjectEntry(sitecolltitle
                                   , SPContext.Current.Site.WebApplication.DisplayName
                                   , Resources.DORNEMEX_SubSite_Creation, "");


                _serviceProxy.AddAuditDetailsEntry(Resources.DORNEMEX_Site_GroupCreation, "", sitecolltitle, DateTime.UtcNow
                                                   , ex.Message, Constants.ERROR);
                throw;
            }
            return tsite.ID;
        }
        /// <summary>
        /// Creates a content database on the farm's default database instance in the chosen web
        /// application, then puts a new site collection in it owned by the current user.
        /// </summary>
        public Guid CDatabase(SPSite srcsite, string sitecolltitle, Guid webappid)
        {
            DORNEMEXServiceApplicationProxy _serviceProxy = DORNEMEXServiceClient.GetProxy();
            SPSite tsite = null;
            try
            {
                SPWebApplicationCollection webapps =
                    SPWebService.ContentService.WebApplications;
                SPWebApplication webapp = null;
                foreach (SPWebApplication tcweb in webapps)
                {
                    try
                    {
                        if (tcweb.Id == webappid)
                        {
                            webapp = tcweb;
                        }
                    }
                    catch (Exception ex)
                    {
                        LoggingService.LogError(Resources.DORNEMEX_GroupName, ex.Message);
                    }
                }
                // After the name come two nulls, a warning site count of 9000, a maximum site
                // count of 15000 and status 0.
                SPContentDatabase cdb = webapp.ContentDatabases.Add(
                    SPWebService.ContentService.DefaultDatabaseInstance.NormalizedDataSource,
                    Resources.Database_Name + Guid.NewGuid(),
                    null, null, 9000, 15000, 0);
                // Both updates persist the new database before a site collection is added to it.
                cdb.Update();
                webapp.Update();
                tsite = cdb.Sites.Add(Resources.Site_Url + sitecolltitle, sitecolltitle, "", srcsite.RootWeb.Language,
                    srcsite.RootWeb.WebTemplate, SPContext.Current.Web.CurrentUser.LoginName, SPContext.Current.Web.CurrentUser.Name, SPContext.Current.Web.CurrentUser.Email);
                tsite.RootWeb.Update();
                cdb.Update();
            }
            catch (Exception ex)
            {
                LoggingService.LogError(Resources.DORNEMEX_GroupName, ex.Message);
                _serviceProxy.AddActionEntry(Resources.DORNEMEX_CDB_GroupCreation, ""
                                             , SPContext.Current.Web.CurrentUser.LoginName, DateTime.UtcNow
                                          , ex.Message, Constants.ERROR);

                _serviceProxy.AddAuditObjectEntry(sitecolltitle
                                   , SPContext.Current.Site.WebApplication.DisplayName
                                   , Resources.DORNEMEX_CDB_Creation, "");


                _serviceProxy.AddAuditDetailsEntry(Resources.DORNEMEX_CDB_GroupCreation, "", sitecolltitle, DateTime.UtcNow
                                                   , ex.Message, Constants.ERROR);
                throw;
            }
            return tsite.ID;
        }
        /// <summary>
        /// Random.Next excludes its upper bound, so results run from 1000 to 9998.
        /// </summary>
        public int randomNumber()
        {
            Random rnd = new Random();
            return rnd .Next(1000, 9999);
            
        }
        /// <summary>
        /// Parsing happens before the try, so a non-numeric string throws FormatException to the
        /// caller. Returns true when a TcpClient can be bound to the port on all local addresses,
        /// and false when binding throws, for example because the port is taken.
        /// </summary>
        public static bool checkportUsage(string portNumber)
        {
            int port = int.Parse(portNumber);
            try
            {
                IPEndPoint endPoint = new IPEndPoint(IPAddress.Any, port);
                TcpClient tcpClient = new TcpClient(endPoint);
                return true;
            }
            catch
            {
                return false;
            }
        }
    }
}
