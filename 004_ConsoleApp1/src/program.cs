/*
 * Reads one command-line argument that holds a company code followed by device pieces, and for
 * each device sends two HTTP requests to a report API whose base URL comes from the ReportApiUrl
 * app setting. It first sends a PATCH to /logindetails/{id} carrying the device's paid flag as a
 * single JSON object. It then POSTs to /reportdata a JSON array of eleven report records, which
 * share the company code, device status and id and differ only in report type. Parsing results are
 * kept in static fields of Program, which each loop iteration overwrites. Devices are handled one
 * after another, and each device's PATCH is awaited before its POST.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Net.Http;
using static ConsoleApp1.Program;
using Newtonsoft.Json;

namespace ConsoleApp1
{
    internal class Program
    {
        public static string DataSource { get; set; }
        public static string Database { get; set; }
        public static string VchID { get; set; }
        public static string Instance { get; set; }
        public static string InvID { get; set; }
        public   static HttpMethod New { get; private set; }

        #region Global Variable
        /// <summary>
        /// Main fills these static fields while it parses the argument, and later iterations
        /// overwrite them, so after the loop they hold whatever the last device left.
        /// </summary>
        public static string SqlServerName = "";
        public static string Network = "";
        public static string CDKey = "";
        public static string PRODUCT = "";
        public static string CompanyCode = "";
        public static string strSerUpdate = "";
        public static string CMDL = "";
        public static string DeviceID = "";
        public static string DeviceName = "";
        public static string DeviceStatus = "";
        public static bool DevicePaidStatus = false;
        #endregion
        static async Task Main(string[] args)
        {
            if (args.Length  != 0)
            {
                CMDL = args[0];
                // The first 'æ' piece is always taken as the company code. If the argument has no
                // 'æ', the whole string becomes CompanyCode, and the loop runs only if that string
                // itself contains '~'.
                string[] CMDLList = CMDL.Split('æ');
                CompanyCode = CMDLList[0];
                // Only pieces containing '~' are counted, and the loop below reads indexes 1 to
                // that count. This means device pieces must come straight after the company code.
                // For example, "C1æ5~active~trueæ7~off~false" gives DeviceCount = 2 and reads indexes 1
                // and 2.
                var results = CMDLList.Where(p => p.Contains("~"));
                int DeviceCount = results.Count();
                int id = 0;
                // Starts at 1 so that index 0, the company code, is skipped.
                for (int i = 1; i <= DeviceCount; i++)
                {
                    // DeviceID first holds the whole piece, for example "5~active~true", and is
                    // then narrowed to its first part, "5".
                    DeviceID = CMDLList[i];
                    // A piece needs at least three '~'-separated parts. With fewer, indexing
                    // DeviceSplit[1] or [2] throws.
                    string[] DeviceSplit = DeviceID.Split('~');
                    DeviceID = DeviceSplit[0];
                    // The converted id is used both in the PATCH URL and as loginDetails on every
                    // report record.
                    id = Microsoft.JScript.Convert.ToInt32(DeviceID);
                    DeviceStatus = DeviceSplit[1];
                    // Convert.ToBoolean accepts only "true" or "false", in any letter case, and
                    // throws FormatException for other text such as "1" or "yes".
                    DevicePaidStatus = Convert.ToBoolean(DeviceSplit[2]);
                    // This test runs only after the conversions above, so it checks the text of
                    // the first '~' part.
                    if (DeviceID != "")
                    {
                       string 
                            responseString1 = "";

                        StringContent content = new StringContent("");
                        var request = new HttpRequestMessage();

                        #region PATCH
                        // A one-item list is serialized and its outer brackets are stripped below,
                        // which leaves a single JSON object as the PATCH body.
                        List<ClsPaidStatus> ReportData1 = new List<ClsPaidStatus>();
                        ClsPaidStatus Report1 = new ClsPaidStatus();
                        Report1.paidstatus = DevicePaidStatus;
                        ReportData1.Add(Report1);
                       

                        string strJSON1 = Newtonsoft.Json.JsonConvert.SerializeObject(ReportData1);
                        var method1 = new HttpMethod("PATCH");
                        // A "using var" declaration disposes the client and response when the
                        // enclosing if block ends, so each device gets its own HttpClient.
                        using var client1 = new HttpClient();

                        #region String Modulation
                        if(strJSON1.Length > 0)
                        {
                            // For example, "[{\"paidstatus\":true}]" loses its trailing ']' here
                            // and its leading '[' on the next line, which leaves
                            // "{\"paidstatus\":true}". The order doesn't matter because each call
                            // removes one character at a known position.
                            strJSON1 = strJSON1.Remove(strJSON1.Length  - 1 , 1);
                            strJSON1 = strJSON1.Remove(0, 1);
                        }

                        #endregion

                        content = new StringContent(strJSON1, Encoding.UTF8, "application/json");
                        // The device id is appended as the last path segment, for example
                        // ReportApiUrl + "/logindetails/5".
                        request = new HttpRequestMessage(method1, System.Configuration.ConfigurationManager.AppSettings["ReportApiUrl"] + "/logindetails/" + id + "") { Content = content };
                        using var response1 = await client1.SendAsync(request);
                        // The response body is read, but its status is not checked, so a failing
                        // PATCH does not stop the POST that follows.
                        responseString1 = await response1.Content.ReadAsStringAsync();
                        #endregion

                        #region Report Data Post
                        List<clsReportData> ReportData = new List<clsReportData>();
                        clsReportData Report = new clsReportData();

                        using var client = new HttpClient();
                        content = new StringContent("", Encoding.UTF8, "application/json");
                        var method = new HttpMethod("POST");
                        var responseString = "";

                        #region Sales
                        // Each of the eleven blocks from here to Stock builds a fresh record with
                        // the same companycode, status, loginDetails, newsignup and requeststatus
                        // values. Only reporttype differs. Adding a report type means copying one
                        // block and changing that string.
                        Report = new clsReportData();
                        Report.companycode = CompanyCode;
                        // DateTime.Now.ToString() uses the current culture's format, and every
                        // call is separate, so the two sync times can differ slightly within a
                        // record and between records.
                        Report.desktopsynctime = DateTime.Now.ToString();
                        Report.status =  DeviceStatus;
                        Report.loginDetails =   id;
                        Report.mobilesynctime= DateTime.Now.ToString();
                        Report.newsignup = false;
                        Report.reporttype = "sales";
                        Report.requeststatus = "1";
                       
                        ReportData.Add(Report);

                        #endregion

                        #region Purchase
                        Report = new clsReportData();
                        Report.companycode = CompanyCode;
                        Report.desktopsynctime = DateTime.Now.ToString();
                        Report.status = DeviceStatus;
                        Report.loginDetails = id;
                        Report.mobilesynctime = DateTime.Now.ToString();
                        Report.newsignup = false;
                        Report.reporttype = "purchase";
                        Report.requeststatus = "1";
                      
                        ReportData.Add(Report);

                        #endregion

                        #region SalesReturn
                        Report = new clsReportData();
                        Report.companycode = CompanyCode;
                        Report.desktopsynctime = DateTime.Now.ToString();
                        Report.status = DeviceStatus;
                        Report.loginDetails = id;
                        Report.mobilesynctime = DateTime.Now.ToString();
                        Report.newsignup = false;
                        Report.reporttype = "salesreturn";
                        Report.requeststatus = "1";
                       
                        ReportData.Add(Report);

                        #endregion

                        #region PurchaseReturn
                        Report = new clsReportData();
                        Report.companycode = CompanyCode;
                        Report.desktopsynctime = DateTime.Now.ToString();
                        Report.status = DeviceStatus;
                        Report.loginDetails = id;
                        Report.mobilesynctime = DateTime.Now.ToString();
                        Report.newsignup = false;
                        Report.reporttype = "purchasereturn";
                        Report.requeststatus = "1";
                      
                        ReportData.Add(Report);

                        #endregion

                        #region SalesOrder
                        Report = new clsReportData();
                        Report.companycode = CompanyCode;
                        Report.desktopsynctime = DateTime.Now.ToString();
                        Report.status = DeviceStatus;
                        Report.loginDetails = id;
                        Report.mobilesynctime = DateTime.Now.ToString();
                        Report.newsignup = false;
                        Report.reporttype = "salesorder";
                        Report.requeststatus = "1";
                       
                        ReportData.Add(Report);

                        #endregion

                        #region PurchaseOrder
                        Report = new clsReportData();
                        Report.companycode = CompanyCode;
                        Report.desktopsynctime = DateTime.Now.ToString();
                        Report.status = DeviceStatus;
                        Report.loginDetails = id;
                        Report.mobilesynctime = DateTime.Now.ToString();
                        Report.newsignup = false;
                        Report.reporttype = "purchaseorder";
                        Report.requeststatus = "1";
                        
                        ReportData.Add(Report);

                        #endregion

                        #region DeliveryNote
                        Report = new clsReportData();
                        Report.companycode = CompanyCode;
                        Report.desktopsynctime = DateTime.Now.ToString();
                        Report.status = DeviceStatus;
                        Report.loginDetails = id;
                        Report.mobilesynctime = DateTime.Now.ToString();
                        Report.newsignup = false;
                        Report.reporttype = "deliverynote";
                        Report.requeststatus = "1";
                        
                        ReportData.Add(Report);

                        #endregion

                        #region ReceiptNote
                        Report = new clsReportData();
                        Report.companycode = CompanyCode;
                        Report.desktopsynctime = DateTime.Now.ToString();
                        Report.status = DeviceStatus;
                        Report.loginDetails = id;
                        Report.mobilesynctime = DateTime.Now.ToString();
                        Report.newsignup = false;
                        Report.reporttype = "receiptnote";
                        Report.requeststatus = "1";
                        
                        ReportData.Add(Report);

                        #endregion

                        #region Analysis
                        Report = new clsReportData();
                        Report.companycode = CompanyCode;
                        Report.desktopsynctime = DateTime.Now.ToString();
                        Report.status = DeviceStatus;
                        Report.loginDetails = id;
                        Report.mobilesynctime = DateTime.Now.ToString();
                        Report.newsignup = false;
                        Report.reporttype = "analysis";
                        Report.requeststatus = "1";
                        
                        ReportData.Add(Report);

                        #endregion

                        #region Ledger
                        Report = new clsReportData();
                        Report.companycode = CompanyCode;
                        Report.desktopsynctime = DateTime.Now.ToString();
                        Report.status = DeviceStatus;
                        Report.loginDetails = id;
                        Report.mobilesynctime = DateTime.Now.ToString();
                        Report.newsignup = false;
                        Report.reporttype = "ledger";
                        Report.requeststatus = "1";
                        
                        ReportData.Add(Report);

                        #endregion

                        #region Stock
                        Report = new clsReportData();
                        Report.companycode = CompanyCode;
                        Report.desktopsynctime = DateTime.Now.ToString();
                        Report.status = DeviceStatus;
                        Report.loginDetails = id;
                        Report.mobilesynctime = DateTime.Now.ToString();
                        Report.newsignup = false;
                        Report.reporttype = "stock";
                        Report.requeststatus = "1";
                       
                        ReportData.Add(Report);

                        #endregion

                        // Newtonsoft serializes the public fields under their declared names,
                        // giving an array of eleven objects such as
                        // {"reporttype":"sales","companycode":"C1",...}.
                        string strJSON = Newtonsoft.Json.JsonConvert.SerializeObject(ReportData);

                        content = new StringContent(strJSON, Encoding.UTF8, "application/json");
                        method = new HttpMethod("POST");
                        request = new HttpRequestMessage(method, System.Configuration.ConfigurationManager.AppSettings["ReportApiUrl"] + "/reportdata") { Content = content };
                        // The array is posted in a single request to ReportApiUrl + "/reportdata",
                        // after the PATCH for the same device has already finished.
                        using var response = await client.PostAsync(System.Configuration.ConfigurationManager.AppSettings["ReportApiUrl"] + "/reportdata", content);
                        responseString = await response.Content.ReadAsStringAsync();
                        
                        #endregion
                        
                       
                        // DeviceStatus is cleared after the device's requests have been sent. The
                        // next iteration sets it again from its own piece before using it.
                        DeviceName = "";
                        DeviceStatus = "";
                    }
                    else
                    {
                        // Reached when a device piece's id part is empty. The return ends Main, so
                        // any devices after this one are not processed.
                        Console.WriteLine("Please enter an argument. There is no argument provided!");
                        return;
                    }
                    
                }

            }
            else
            {
                // Reached when the program is started with no arguments at all.
                Console.WriteLine("Please enter an argument. There is no argument provided!");
                return;
            }
        }

        #region Class
        /// <summary>
        /// Serializes to {"paidstatus":true} or {"paidstatus":false}, and this object is the body
        /// of the PATCH request.
        /// </summary>
        public class ClsPaidStatus
        {
            public bool paidstatus;
        }
        /// <summary>
        /// The field names are sent as JSON property names exactly as written, so renaming a field
        /// changes the payload the report API receives.
        /// </summary>
        public class clsReportData
        {
            public string reporttype;
            public string companycode;
            public string status;
            public string desktopsynctime;
            public string mobilesynctime;
            public string requeststatus;
            public bool newsignup;
            /// <summary>
            /// Holds the numeric device id parsed from the first '~' part of the device's piece.
            /// </summary>
            public int loginDetails;
        }
        #endregion

        #region Program
        /// <summary>
        /// Splits the text on commas and counts the parts that contain the substring "true". For
        /// example, "true,false,true" gives 2. The match is case-sensitive, so "True" is not
        /// counted, while "untrue" is. An empty string gives 0, because Split returns one empty
        /// part, and a null argument throws when Split is called.
        /// </summary>
        public int countTrue(string data)
        {

            string[] parts = data.Split(',');
            var matches = parts.Where(p => p.Contains("true"));
            return matches.Count();

        }

        #endregion
    }
}
