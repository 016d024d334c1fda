/*
 * Grants database roles, creates or attaches the DORNEMEXDatabase object, and provisions a
 * database for a service application. AddRoleMember takes the T-SQL prefix from
 * GetDatabaseUserCommand, which resolves a login to its database user name. It then appends the
 * role grant, so both statements run as one batch on one connection. ProvisionDatabase reuses a
 * database already attached to the application, and otherwise provisions and saves a new one.
 */
using Microsoft.SharePoint.Administration;
using DORNEMEX.Service.Logging;
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Globalization;


namespace DORNEMEX.Service.Helper
{
    static class Database
        {
        public static void AddRoleMember(string role, string user, SPDatabase database)
        {
            if (role == null)
            {
                throw new ArgumentNullException("role");
            }
            if (user == null)
            {
                throw new ArgumentNullException("user");
            }
            SqlCommand sqlCommand = GetDatabaseUserCommand(user, database);
            // Replaces the connection set by GetDatabaseUserCommand; the using block below
            // disposes this one.
            sqlCommand.Connection = new SqlConnection(database.DatabaseConnectionString);
            // Appended directly after the declare/select text, so @db_user_name is still in scope
            // in the same batch.
            sqlCommand.CommandText = sqlCommand.CommandText + "if not user_id(@db_user_name) in (1,0,3,4) exec @add_result = sp_addrolemember @role, @db_user_name";
            sqlCommand.Parameters.Add("@role", SqlDbType.NVarChar, 128).Value = role;
            SqlParameter sqlParameter = sqlCommand.Parameters.Add("@add_result", SqlDbType.Int);
            sqlParameter.Direction = ParameterDirection.Output;
            using (sqlCommand.Connection)
            {
                sqlCommand.Connection.Open();
                sqlCommand.ExecuteNonQuery();
            }
            // A non-zero return code from sp_addrolemember becomes an SPDatabaseException naming
            // the login; DBNull means the grant was skipped.
            if (DBNull.Value != sqlParameter.Value && (int)sqlParameter.Value != 0)
            {
                
                    throw new SPDatabaseException(string.Format(CultureInfo.InvariantCulture, "AddRoleMember(). Exception occured whilst adding role to user '{0}'", new object[]
					{
						user
					}));
            }
            

        }
        /// <summary>
        /// Builds the database object from the parameters and marks it for upgrade before saving
        /// it. An object that already exists is saved with Update(true), a new one with Update().
        /// </summary>
        public static DORNEMEXDatabase CreateOrAttachDatabase(SPDatabaseParameters databaseParameters)
        {
            SPDatabaseServiceInstance service_instance =databaseParameters.EnsureServiceInstance();
            DORNEMEXDatabase result = new DORNEMEXDatabase(databaseParameters.Database, service_instance);
            result.Username = databaseParameters.Username;
            result.Password = databaseParameters.Password;
            result.NeedsUpgrade = true;
            if (result.Exists)
            {
                result.Update(true);
                return result;
            }
            else
            {
                result.Update();
                return result;
            }
        }
        private static SqlCommand GetDatabaseUserCommand(string user, SPDatabase database)
        {
            if (user == null)
            {
                throw new ArgumentNullException("user");
            }
            SqlCommand sqlCommand = new SqlCommand();
            sqlCommand.Connection = new SqlConnection(database.DatabaseConnectionString);
            sqlCommand.CommandType = CommandType.Text;
            // If no sysusers row has the login's SID, @db_user_name stays NULL. The trailing space
            // lets callers append another statement.
            sqlCommand.CommandText = "declare @db_user_name sysname select @db_user_name = name from dbo.sysusers where sid = SUSER_SID(@user_name) ";
            sqlCommand.Parameters.Add("@user_name", SqlDbType.NVarChar, 128).Value = user;
            return sqlCommand;
        }
        internal static void ProvisionDatabase(SPDatabaseParameters databaseParameters, DORNEMEXServiceApplication app, out DORNEMEXDatabase serviceAppDB)
        {
            // Reuses the application's database if it has one. A new database is provisioned only
            // when there is none and parameters were given. Provisioning errors are logged and
            // then rethrown to the caller.
            serviceAppDB = ((null != app) ? app.Database : null);
            if (serviceAppDB == null && null != databaseParameters)
                {
                    try
                    {
                        // The new database gets a fresh Guid, and Update runs only if Provision
                        // returned without throwing.
                        serviceAppDB = new DORNEMEXDatabase(databaseParameters, Guid.NewGuid());
                        serviceAppDB.Provision();
                        serviceAppDB.Update();
                    }
                    catch (SPDuplicateObjectException ex)
                    {
                       DORNEMEX.Service.Logging.LoggingService.LogError("SPIOService",
                            ex.Message);
                        // throw; logs first, then rethrows the same exception with its original
                        // stack trace.
                        throw;
                        
                    }
                    catch (SPUncleanDatabaseException edse)
                    {
                       DORNEMEX.Service.Logging.LoggingService.LogError("SPIOService",
                            edse.Message);
                        throw;
                    }
                    catch (Exception ee)
                    {
                        DORNEMEX.Service.Logging.LoggingService.LogError("SPIOService",
                            ee.Message);
                        throw;
                    }
                }
            }
        /// <summary>
        /// Produces an underscore followed by the Guid's 32 hex digits with the hyphens removed, 33
        /// characters in all.
        /// </summary>
        internal static string GetGuidSuffixForDBCreation()
        {
            Guid g = Guid.NewGuid();
            return string.Format("_{0}", g.ToString().Replace("-", ""));
        }

        }
    
}
