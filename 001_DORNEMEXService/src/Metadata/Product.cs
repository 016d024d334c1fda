/*
 * Holds license and evaluation results as static fields shared across the process.
 * EvalChecker.CheckEval writes them, and pages such as the license page read them. Fixed product
 * naming strings used in messages sit alongside.
 */
namespace DORNEMEX.Service.Metadata
{
    public class Product
    {
        /// <summary>
        /// Set from the integer result of each license check. Until the first check it holds the
        /// default 0, which is Expired.
        /// </summary>
        public static Product.EvalTypeEnum EvalType;
        public static bool isEvalPeriodStarted;
        public static bool isEvalPeriodExpired;
        public static string LicenseType;
        public static string LicenseDescription;
        public static string LicenseDisplayName;
        public static string LicenseEdition;
        public static string CustomerName;
        public static string ValidFromDisplayName;
        public static string ValidFromDate;
        public static string ValidUntilDate;
        public static string ValidUntilDisplayName;
        public static string EvalNthDay;
        public static string EvalTotalPeriod;
        public static string EvalMessage;
        public static string EvalDayOnMessage;
        public static string EvalUrl;
        public static string DecryptedEvalUrl;

        public static string Name = "DORNEMEX";
        public static string ShortName = "DORNEMEX";
        public static string FullName = "SharePoint Information Organizer";
        public static string Version = "2.2.0.0";
        public static string CopyRight = "Copyright © 2013-2014 Pelvera Software Systems Private Limited. All rights reserved.";

        /// <summary>
        /// CheckEval counts only Eval and NFRLicense as a successful check. A registration result
        /// of 0 keeps the previous value rather than becoming Expired.
        /// </summary>
        public enum EvalTypeEnum
        {
            Expired = 0,
            Eval = 1,
            Full = 2,
            NFRLicense = 3,
            MultiServer = 4,
            Consulting = 5
        }
    }
}
