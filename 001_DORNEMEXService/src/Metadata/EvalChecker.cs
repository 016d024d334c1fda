/*
 * Runs a license check through an external evaluation component and copies its outcome into
 * Product's static fields. CheckEval loads the stored license files and install details from the
 * service proxy. It then either registers the product with the config and license text held in
 * this object's fields, or runs a plain evaluation. Both paths write the component's updated files
 * back through the proxy with the current UTC time. licDetails sets those fields and then calls
 * CheckEval to register.
 */
using Microsoft.SharePoint.Administration;
using System;
using System.Collections.Generic;
using DORNEMEX.Service.Logging;
namespace DORNEMEX.Service.Metadata
{
    public class EvalChecker
    {
        /// <summary>
        /// Config and license text handed to registration; after a registration these hold the
        /// texts the component returns.
        /// </summary>
        public string strConfigFileText = null;
        public string strLicenseFileText = null;
        /// <summary>
        /// Returns true only when the resulting type is Eval or NFRLicense and the evaluation
        /// period has not expired; Expired, Full, MultiServer and Consulting all give false. Any
        /// exception is logged and gives false, and Product fields set before it keep their new
        /// values.
        /// </summary>
        public bool CheckEval(bool bRegisterProduct, bool bShowEvalDialog)
        {
            bool bSuccess = false;
            ZalvaVik.Fennodex_LicWebEvaluation oEval = null;
            int result = 0;
            try
            {
                oEval = new ZalvaVik.Fennodex_LicWebEvaluation();

                oEval.ProductLongName = "SharePoint Information Organizer";
                oEval.ProductShortName = "DORNEMEX";
                oEval.ProductVersion = "2.2.0.0";
                oEval.SetAppPath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData));
                short totalPeriod = oEval.GetNthDay();
                oEval.SetLicenseScheme("USE_CONFIG_PASSWORD");
                DORNEMEXServiceApplicationProxy DORNEMEXProxy = DORNEMEXServiceClient.GetProxy();

                // Entry 1 is the stored config text, 2 the license text, 3 the install date and 4
                // the URL. A shorter list or an unparsable date throws into the catch below.
                List<string> fileTexts = DORNEMEXProxy.LicenseDetails();
                DateTime installedDate = DateTime.Parse(fileTexts[3]);

                string nthday = (DateTime.UtcNow - installedDate).Days.ToString();


                // The stored files are loaded first, so registration and evaluation both start
                // from the saved state.
                oEval.SetFileContent(fileTexts[1], fileTexts[2]);
                string strURL = fileTexts[4];
                // The URL is stored encrypted and is decrypted again when published to Product.
                strURL = DORNEMEX.Service.DataContext.Utility.Encrypt(strURL);
                if (bRegisterProduct)
                {
                    
                    string bstrValidationMsg = "";
                    result = (int)oEval.RegisterProduct(bShowEvalDialog, "", strConfigFileText, strLicenseFileText, ref bstrValidationMsg);
                   
                    // A zero result would cast to Expired, so it is replaced by the current
                    // Product.EvalType; if that is Full, result becomes 2.
                    if (result == 0)
                    {
                        result = (int)DORNEMEX.Service.Metadata.Product.EvalType;
                    }
                    // Overwrites the two fields with the component's updated texts, which are then
                    // saved with the encrypted text "not defined" as the URL.
                    oEval.GetFileContent(ref strConfigFileText, ref strLicenseFileText);
                    strURL = "not defined";
                    strURL = DORNEMEX.Service.DataContext.Utility.Encrypt(strURL);
                    DORNEMEXProxy.AddDetailsEntry(strConfigFileText, strLicenseFileText, DateTime.UtcNow, strURL);
                    
                }
                else
                {
                    // The third argument is 0 when the dialog should be shown and 1 otherwise.
                    result=(int)oEval.Evaluation("DORNEMEX", "2.2.0.0", (short)(bShowEvalDialog ? 0 : 1));
                   // Locals, not the fields, receive the stored texts and the component's updated
                   // ones, so this path leaves the fields unchanged. The texts are saved with the
                   // URL encrypted above.
                   string strconfigFileText=fileTexts[1];
                   string strLicenseFileText =fileTexts[2];
                    oEval.GetFileContent(ref strconfigFileText, ref strLicenseFileText);
                    var w = new DORNEMEXService();
                    DORNEMEXProxy.AddDetailsEntry(strconfigFileText, strLicenseFileText, DateTime.UtcNow, strURL);
                }
                DORNEMEX.Service.Metadata.Product.EvalUrl = strURL;
                var urlstr = DORNEMEX.Service.DataContext.Utility.Decrypt(strURL);
                DORNEMEX.Service.Metadata.Product.DecryptedEvalUrl = urlstr;
                // Whatever integer the component returns is cast straight to the enum; values
                // outside 0 to 5 have no name.
                DORNEMEX.Service.Metadata.Product.EvalType = (DORNEMEX.Service.Metadata.Product.EvalTypeEnum)result;
                DORNEMEX.Service.Metadata.Product.isEvalPeriodExpired = oEval.IsEvalPeriodExpired;
                DORNEMEX.Service.Metadata.Product.isEvalPeriodStarted = oEval.IsEvalPeriodStarted;
                if (DORNEMEX.Service.Metadata.Product.EvalType == Product.EvalTypeEnum.Expired)
                {
                    bSuccess = false;
                }
                else if (DORNEMEX.Service.Metadata.Product.EvalType == Product.EvalTypeEnum.Eval || DORNEMEX.Service.Metadata.Product.EvalType == Product.EvalTypeEnum.NFRLicense)
                {
                    if (!oEval.IsEvalPeriodExpired)
                    {
                        bSuccess = true;
                    }
                }
                DORNEMEX.Service.Metadata.Product.LicenseType = oEval.LicenseType;
                DORNEMEX.Service.Metadata.Product.LicenseDescription = oEval.LicenseDescription;
                DORNEMEX.Service.Metadata.Product.LicenseDisplayName = oEval.LicenseDisplayName;
                DORNEMEX.Service.Metadata.Product.CustomerName = oEval.CustomerName;
                DORNEMEX.Service.Metadata.Product.LicenseEdition = oEval.LicenseEdition;
                DORNEMEX.Service.Metadata.Product.ValidFromDate = oEval.ValidFromDate;
                DORNEMEX.Service.Metadata.Product.ValidFromDisplayName = string.IsNullOrEmpty(oEval.ValidFromDisplayName) ? "Valid From" : oEval.ValidFromDisplayName;
                DORNEMEX.Service.Metadata.Product.ValidUntilDate = oEval.ValidUntilDate;
                DORNEMEX.Service.Metadata.Product.ValidUntilDisplayName = string.IsNullOrEmpty(oEval.ValidUntilDisplayName) ? "Valid Until" : oEval.ValidUntilDisplayName;
                DORNEMEX.Service.Metadata.Product.EvalTotalPeriod = oEval.GetTotalPeriod().ToString();
                DORNEMEX.Service.Metadata.Product.EvalNthDay = oEval.GetNthDay().ToString();
                DORNEMEX.Service.Metadata.Product.EvalMessage = "This is a " + oEval.GetTotalPeriod() + "-day evaluation version of " + Product.FullName + ".";
                // With a total period of 30 and day 5 this reads: You are on day '5' of your '30'
                // day evaluation period.
                DORNEMEX.Service.Metadata.Product.EvalDayOnMessage = "You are on day '" + oEval.GetNthDay() + "' of your '" + oEval.GetTotalPeriod() + "' day evaluation period.";
                DORNEMEX.Service.Metadata.Product.ValidFromDate = oEval.ValidFromDate;
                DORNEMEX.Service.Metadata.Product.ValidFromDisplayName = oEval.ValidFromDisplayName;
                DORNEMEX.Service.Metadata.Product.ValidUntilDate = oEval.ValidUntilDate;
                DORNEMEX.Service.Metadata.Product.ValidUntilDisplayName = oEval.ValidUntilDisplayName;
            }
            catch (Exception ex)
            {
                DORNEMEX.Service.Logging.LoggingService.LogError("SPIOService", "Unable to create evaluation component due to " + ex.Message);
            }
            return bSuccess;
        }

        /// <summary>
        /// Stores the keys in the fields read by the registration path, then registers without
        /// showing the dialog.
        /// </summary>
        public void licDetails(string cfgkey, string lickey)
        {
           
            strConfigFileText = cfgkey;
            strLicenseFileText = lickey;
            CheckEval(true, false);
        }
    }
}
