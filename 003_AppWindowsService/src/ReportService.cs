/*
 * Collects report data from one or more SQL Server company databases and posts it as JSON to a
 * report backend, once for each device login registered under the configured CDKey. RunService
 * drives the flow. It reads settings from a fixed local file and fetches the logins from the
 * backend. It sets each device's paid status from a central tblReportAMC table. Then, for each
 * device and company, it asks the backend which report types are requested, reads the matching
 * rows from database views and uploads them. The instance fields carry state between these calls:
 * settings, the UniqueIDs lists that each reader records for marking rows as synced, and a flag
 * that gates the stock and analysis uploads. Failures are returned as strings starting with
 * "ERROR" rather than thrown, and callers test that five-character prefix.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;

namespace App.WindowsService;

/// <summary>
/// Business logic to generate and upload the reports.
/// </summary>
public class ReportService
{
    private readonly HttpClient _httpClient;
    /// <summary>
    /// Configuration source read by the request builders: ReportBackendUrl is the base of every
    /// backend URL, and DcsOnlineServer is the server of the central database that
    /// checkPaidOrFreeAsync queries.
    /// </summary>
    private readonly IConfiguration _settings;
    /// <summary>
    /// Set to false by RunService before each company's pass and set to true by
    /// UploadReportDataAsync after any accepted post. It decides whether the stock and analysis
    /// uploads run for that company.
    /// </summary>
    private bool blnUploadedSomething = false;
    /// <summary>
    /// GetNetworkDetails fills these four from the settings file. SqlServerName is the data source
    /// for the company databases, Network must equal SERVER for RunService to do anything, CDKey
    /// selects the logins, and PRODUCT picks the voucher type lists and the tblMobileSyncStatus
    /// row.
    /// </summary>
    public string SqlServerName = "";
    public string Network = "";
    public string CDKey = "";
    public string PRODUCT = "";
    /// <summary>
    /// Comma-separated UniqueID lists, one per voucher type. SetUniqueID writes them after a reader
    /// finishes, and RunService passes them to UploadReportDataAsync so that only the rows actually
    /// sent get marked as synced. RunService clears all of them at the start of each company pass.
    /// </summary>
    private string SalesUniqueIDs = "";
    private string SalesReturnUniqueIDs = "";
    private string PurchaseUniqueIDs = "";
    private string PurchaseReturnUniqueIDs = "";
    private string DeliveryNoteUniqueIDs = "";
    private string ReceiptNoteUniqueIDs = "";
    private string PurchaseOrderUniqueIDs = "";
    private string SalesOrderUniqueIDs = "";
    private string QuotationUniqueIDs = "";
    private string RepackingUniqueIDs = "";
    private string LedgerUniqueIDs = "";
    private string StockUniqueIDs = "";
    public StringBuilder sb = new StringBuilder();
    /// <summary>
    /// Up to three company database names, taken in file order from REPORTUPLOAD lines. An empty
    /// string marks an unused slot, and RunService skips it.
    /// </summary>
    public string[] CompanyName = new string[3];
    public string filePath = "";

    /// <summary>
    /// Instantiate.
    /// </summary>
    /// <param name="httpClient">HttpClient for API client.</param>
    /// <param name="settings">appsettings.json: ReportBackendUrl, DcsOnlineServer.</param>
    public ReportService(HttpClient httpClient, IConfiguration settings) => (_httpClient, _settings) = (httpClient, settings);
    /// <summary>
    /// Entry point for the caller. It runs one full sync and returns RunService's log with a
    /// trailing newline. If RunService throws anyway, the exception text comes back as the result
    /// instead of propagating.
    /// </summary>
    public async Task<string> GetReportLogAsync()
    {
        try
        {
            return await RunService() + Environment.NewLine;
        }
        catch (Exception ex)
        {
            return $"That's not funny! {ex}";
        }

    }
    /// <summary>
    /// Parses the settings file line by line. Each line is KEY^^^VALUE; for example,
    /// NETWORK^^^SERVER sets Network to SERVER. Only the first two parts are used, and lines
    /// without the separator are ignored. If the file does not exist, nothing changes and every
    /// field keeps the value it already had.
    /// </summary>
    public void GetNetworkDetails()
    {
        try
        {
            // Counts REPORTUPLOAD lines so that each one lands in the next CompanyName slot.
            int i = 0;
            if (File.Exists(@"C:\RALNEZOData\Settings\cloudSettings.ini") == true)
            {
                using (var reader = File.OpenText(@"C:\RALNEZOData\Settings\cloudSettings.ini"))
                {
                    while (reader.EndOfStream == false)
                    {
                        var line = reader.ReadLine();
                        if (line == null)
                        {
                            line = "";
                        }

                        if (line != "")
                        {
                            var sline = line;
                            if (sline.Trim() != "")
                            {
                                // A line with no separator yields a single element, so
                                // GetUpperBound is 0 and the next check skips the line.
                                var ssarr = sline.Split("^^^");
                                if (ssarr.GetUpperBound(0) >= 1)
                                {
                                    if (ssarr[1] == null)
                                    {
                                        ssarr[1] = "";
                                    }
                                    if (ssarr[0] == "NETWORK")
                                    {
                                        Network = ssarr[1];
                                    }
                                    if (ssarr[0] == "SERVERNAME")
                                    {
                                        SqlServerName = ssarr[1];
                                    }
                                    if (ssarr[0] == "CDKEY")
                                    {
                                        CDKey = ssarr[1];
                                    }
                                    if (ssarr[0] == "PRODUCT")
                                    {
                                        PRODUCT = ssarr[1];
                                    }
                                    // REPORTUPLOAD lines beyond the third are dropped because
                                    // CompanyName has only three slots. Each later one still
                                    // passes the key test but fails i < 3.
                                    if (ssarr[0] == "REPORTUPLOAD")
                                    {
                                        if (i < 3)
                                        {
                                            CompanyName[i] = ssarr[1];
                                            i = i + 1;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }

            }
        }
        catch (Exception)
        {
            // On any read error, the connection and company fields are blanked so that RunService
            // stops at its SERVER check. CDKey and PRODUCT keep whatever they held.
            Network = "";
            SqlServerName = "";
            CompanyName[0] = "";
            CompanyName[1] = "";
            CompanyName[2] = "";
        }
    }
    /// <summary>
    /// Performs one complete sync pass and returns a text log. It loops over each login, then each
    /// of that login's devices, then each non-empty company name. For every such combination it
    /// runs the same request, read and upload sequence for nine report types, followed by stock and
    /// analysis. Early returns replace the accumulated log with a single message. Otherwise, errors
    /// from individual steps are appended and processing continues.
    /// </summary>
    public async Task<string> RunService()
    {
        int i = 0;
        var Result = "";
        var ReturnString = "Sync At " + Microsoft.VisualBasic.DateAndTime.Now.ToString() + Environment.NewLine;
        try
        {
            // The names are cleared before rereading so that a company removed from the file since
            // the last run is not processed again.
            CompanyName[0] = "";
            CompanyName[1] = "";
            CompanyName[2] = "";
            GetNetworkDetails();
            // Returning an empty string here makes a non-server machine, or a failed settings
            // read, a silent no-op.
            if (Network != "SERVER")
            {
                return "";
            }

            // Built once per run from PRODUCT. Its properties provide the voucher type id lists
            // passed to the readers, and SetUniqueID compares against the same values.
            var product = new Transactions.clsObjects(PRODUCT);
            // The body is a JSON array of logins. A null body, or one shorter than five
            // characters, leaves AllLogins as the empty list, which is reported below as a zero
            // count.
            var responseString = GetAllLogins().Result;
            var AllLogins = new List<Transactions.clsLogin>();
            if (responseString != null)
            {
                if (responseString.Length >= 5)
                {
                    if (responseString.Substring(0, 5) == "ERROR")
                    {
                        return responseString;
                    }
                    else
                    {
                        AllLogins = Newtonsoft.Json.JsonConvert.DeserializeObject<List<Transactions.clsLogin>>(responseString);
                    }
                }
            }
            // Must run before the upload loop. It sets paidstatus on the same clsLoginDetail
            // objects held in AllLogins, and GetSalesAsync, GetPurchaseAsync and GetAnalysisAsync
            // read that value to choose between full history and the last month.
            responseString = checkPaidOrFreeAsync(AllLogins).Result;
            if (responseString != null)
            {
                if (responseString.Length >= 5)
                {
                    if (responseString.Substring(0, 5) == "ERROR")
                    {
                        return "ERROR fetching paid status from CRM";

                    }
                }
            }
            // AllLogins can be null here only if the backend body deserialized to null, for
            // example when the body is JSON null.
            if (AllLogins != null)
            {
                if (AllLogins.Count == 0)
                {
                    ReturnString += "AllLogins count is zero. " + Environment.NewLine;
                }
                foreach (Transactions.clsLogin log in AllLogins)
                {
                    if (log != null)
                    {
                        if (log.loginDetails.Count == 0)
                        {
                            ReturnString += "Login id  in cdkey " + log.cdkey + " with id " + log.id.ToString() + " has no login details. Count zero. " + Environment.NewLine;

                        }
                        foreach (Transactions.clsLoginDetail logindetail in log.loginDetails)
                        {
                            ReturnString += Environment.NewLine + logindetail.deviceid + Environment.NewLine;

                            ReturnString += Environment.NewLine + "======================================================" + Environment.NewLine;
                            i = 0;
                            // GetUpperBound(0) is 2, so the loop visits indexes 0, 1 and 2, and
                            // empty names are skipped.
                            for (i = 0; i <= CompanyName.GetUpperBound(0); i++)
                            {
                                if (CompanyName[i] != "")
                                {


                                    ReturnString += Environment.NewLine + CompanyName[i] + Environment.NewLine;
                                    ReturnString += Environment.NewLine + "======================================================" + Environment.NewLine;

                                    // Each company name becomes the Initial Catalog on the same
                                    // server. This connection string is also handed to every
                                    // reader and to UploadReportDataAsync for marking rows as
                                    // synced.
                                    var connectionString = "Data Source=" + SqlServerName + ";Initial Catalog=" + CompanyName[i] + ";Persist Security Info=True;User ID=sa;Password=<password>";

                                    using (var connection = new SqlConnection(connectionString))
                                    {
                                        // Gate set by the desktop application: the row whose
                                        // TableName equals PRODUCT must have the status Started.
                                        var command = new SqlCommand("select status from tblMobileSyncStatus where TableName=@TableName", connection);
                                        command.Parameters.AddWithValue("@TableName", PRODUCT);

                                        connection.Open();

                                        var reader = await command.ExecuteReaderAsync();

                                        while (reader.Read())
                                        {

                                            // Any row with a different status ends the whole run
                                            // and discards the accumulated log. For example, a
                                            // status of Stopped returns "Upload service Stopped
                                            // from front end application ...". If no row exists,
                                            // the check passes and uploading continues.
                                            if (reader.GetValue("status").ToString() != "Started")
                                            {

                                                return "Upload service " + reader.GetValue("status").ToString() + " from front end application " + PRODUCT + ".";
                                            }

                                        }

                                    }

                                    // The UniqueIDs fields are reset for each company so that ids
                                    // read from one database are never used to mark rows in
                                    // another.
                                    SalesUniqueIDs = "";
                                    SalesReturnUniqueIDs = "";
                                    PurchaseUniqueIDs = "";
                                    PurchaseReturnUniqueIDs = "";
                                    DeliveryNoteUniqueIDs = "";
                                    ReceiptNoteUniqueIDs = "";
                                    PurchaseOrderUniqueIDs = "";
                                    SalesOrderUniqueIDs = "";
                                    QuotationUniqueIDs = "";
                                    RepackingUniqueIDs = "";
                                    LedgerUniqueIDs = "";
                                    StockUniqueIDs = "";
                                    var CurrentTransaction = "sales";
                                    var CurrentStatus = "";
                                    var blnContinueUpload = false;
                                    // blnNewSignUp is set once per company and is not cleared
                                    // between report types. After one type's request has newsignup
                                    // set, every later type in this company, including stock,
                                    // reads without the already-synced filter.
                                    var blnNewSignUp = false;
                                    blnUploadedSomething = false;


                                    blnContinueUpload = false;
                                    CurrentStatus = "";
                                    responseString = "";
                                    // The first of nine request checks, in this order: sales,
                                    // salesreturn, deliverynote, salesorder, purchase,
                                    // purchasereturn, receiptnote, purchaseorder and ledger. Each
                                    // block follows the same pattern and differs only in the
                                    // reader, the voucher type list, the view and the UniqueIDs
                                    // field it passes.
                                    responseString = GetReportRequest(logindetail, CompanyName[i], CurrentTransaction).Result;

                                    // A body shorter than five characters means there is no
                                    // request. For example, an empty body or an empty array "[]"
                                    // logs "No request for sales" and skips the upload.
                                    if (responseString.Length >= 5)
                                    {
                                        if (responseString.Substring(0, 5) == "ERROR")
                                        {
                                            // A backend error for one report type is logged, but
                                            // the sequence continues with the next type.
                                            // blnContinueUpload stays false, so nothing is
                                            // uploaded for this type.
                                            ReturnString += responseString;
                                        }
                                        else
                                        {
                                            var reportdata = Newtonsoft.Json.JsonConvert.DeserializeObject<List<Transactions.clsReportData>>(responseString);
                                            if (reportdata != null)
                                            {
                                                foreach (var rpd in reportdata)
                                                {
                                                    if (rpd != null)
                                                    {
                                                        // Only entries whose reporttype matches the current
                                                        // type count. When several match, the status of the
                                                        // last matching entry is the one sent with the
                                                        // upload.
                                                        if (rpd.reporttype == CurrentTransaction)
                                                        {
                                                            if (rpd.requeststatus == 1)
                                                            {
                                                                blnContinueUpload = true;
                                                                CurrentStatus = rpd.status;
                                                            }
                                                            // A new sign-up forces an upload even when
                                                            // requeststatus is not 1, and it switches the reader
                                                            // to include rows already marked as synced for this
                                                            // device.
                                                            if (rpd.newsignup)
                                                            {
                                                                blnNewSignUp = true;
                                                                blnContinueUpload = true;
                                                                CurrentStatus = rpd.status;
                                                            }
                                                        }
                                                    }
                                                }
                                            }

                                        }
                                        if (blnContinueUpload == true)
                                        {
                                            Result = "";
                                            // The await finishes before the next line evaluates
                                            // SalesUniqueIDs, so the upload receives the ids that
                                            // GetSalesAsync has just stored through SetUniqueID.
                                            Result = await GetSalesAsync(connectionString, logindetail, product.Sales, "VwMSSales", blnNewSignUp);
                                            ReturnString += await UploadReportDataAsync(connectionString, Result, CompanyName[i], CurrentTransaction, logindetail, SalesUniqueIDs, CurrentStatus);
                                        }
                                    }
                                    else
                                    {
                                        ReturnString = ReturnString + "No request for " + CurrentTransaction + Environment.NewLine;
                                    }
                                    blnContinueUpload = false;
                                    CurrentStatus = "";
                                    CurrentTransaction = "salesreturn";
                                    responseString = "";
                                    responseString = GetReportRequest(logindetail, CompanyName[i], CurrentTransaction).Result;

                                    if (responseString.Length >= 5)
                                    {
                                        if (responseString.Substring(0, 5) == "ERROR")
                                        {
                                            ReturnString += responseString;
                                        }
                                        else
                                        {
                                            var reportdata = Newtonsoft.Json.JsonConvert.DeserializeObject<List<Transactions.clsReportData>>(responseString);
                                            if (reportdata != null)
                                            {
                                                foreach (var rpd in reportdata)
                                                {
                                                    if (rpd != null)
                                                    {
                                                        if (rpd.reporttype == CurrentTransaction)
                                                        {
                                                            if (rpd.requeststatus == 1)
                                                            {
                                                                blnContinueUpload = true;
                                                                CurrentStatus = rpd.status;
                                                            }
                                                            if (rpd.newsignup)
                                                            {
                                                                blnNewSignUp = true;
                                                                blnContinueUpload = true;
                                                                CurrentStatus = rpd.status;
                                                            }
                                                        }
                                                    }
                                                }
                                            }

                                        }
                                        if (blnContinueUpload == true)
                                        {
                                            Result = "";
                                            // Sales returns use the same view as sales but a
                                            // different voucher type list. SetUniqueID therefore
                                            // stores their ids in SalesReturnUniqueIDs instead of
                                            // SalesUniqueIDs.
                                            Result = await GetSalesAsync(connectionString, logindetail, product.SalesReturn, "VwMSSales", blnNewSignUp);
                                            ReturnString += await UploadReportDataAsync(connectionString, Result, CompanyName[i], CurrentTransaction, logindetail, SalesReturnUniqueIDs, CurrentStatus);
                                        }
                                    }
                                    else
                                    {
                                        ReturnString = ReturnString + "No request for " + CurrentTransaction + Environment.NewLine;
                                    }
                                    blnContinueUpload = false;
                                    CurrentStatus = "";
                                    CurrentTransaction = "deliverynote";
                                    responseString = "";
                                    responseString = GetReportRequest(logindetail, CompanyName[i], CurrentTransaction).Result;

                                    if (responseString.Length >= 5)
                                    {
                                        if (responseString.Substring(0, 5) == "ERROR")
                                        {
                                            ReturnString += responseString;
                                        }
                                        else
                                        {
                                            var reportdata = Newtonsoft.Json.JsonConvert.DeserializeObject<List<Transactions.clsReportData>>(responseString);
                                            if (reportdata != null)
                                            {
                                                foreach (var rpd in reportdata)
                                                {
                                                    if (rpd != null)
                                                    {
                                                        if (rpd.reporttype == CurrentTransaction)
                                                        {
                                                            if (rpd.requeststatus == 1)
                                                            {
                                                                blnContinueUpload = true;
                                                                CurrentStatus = rpd.status;
                                                            }
                                                            if (rpd.newsignup)
                                                            {
                                                                blnNewSignUp = true;
                                                                blnContinueUpload = true;
                                                                CurrentStatus = rpd.status;
                                                            }
                                                        }
                                                    }
                                                }
                                            }

                                        }
                                        if (blnContinueUpload == true)
                                        {
                                            Result = "";
                                            // Delivery notes go through the sales reader but read
                                            // from the stock journal view.
                                            Result = await GetSalesAsync(connectionString, logindetail, product.DeliveryNote, "VwMSStockJournal", blnNewSignUp);
                                            ReturnString += await UploadReportDataAsync(connectionString, Result, CompanyName[i], CurrentTransaction, logindetail, DeliveryNoteUniqueIDs, CurrentStatus);
                                        }
                                    }
                                    else
                                    {
                                        ReturnString = ReturnString + "No request for " + CurrentTransaction + Environment.NewLine;
                                    }
                                    blnContinueUpload = false;
                                    CurrentStatus = "";
                                    CurrentTransaction = "salesorder";
                                    responseString = "";
                                    responseString = GetReportRequest(logindetail, CompanyName[i], CurrentTransaction).Result;

                                    if (responseString.Length >= 5)
                                    {
                                        if (responseString.Substring(0, 5) == "ERROR")
                                        {
                                            ReturnString += responseString;
                                        }
                                        else
                                        {
                                            var reportdata = Newtonsoft.Json.JsonConvert.DeserializeObject<List<Transactions.clsReportData>>(responseString);
                                            if (reportdata != null)
                                            {
                                                foreach (var rpd in reportdata)
                                                {
                                                    if (rpd != null)
                                                    {
                                                        if (rpd.reporttype == CurrentTransaction)
                                                        {
                                                            if (rpd.requeststatus == 1)
                                                            {
                                                                blnContinueUpload = true;
                                                                CurrentStatus = rpd.status;
                                                            }
                                                            if (rpd.newsignup)
                                                            {
                                                                blnNewSignUp = true;
                                                                blnContinueUpload = true;
                                                                CurrentStatus = rpd.status;
                                                            }
                                                        }
                                                    }
                                                }
                                            }

                                        }
                                        if (blnContinueUpload == true)
                                        {
                                            Result = "";
                                            // Sales orders also use the sales reader, applied to
                                            // the order view with the sales order voucher types.
                                            Result = await GetSalesAsync(connectionString, logindetail, product.SalesOrder, "VwMSOrder", blnNewSignUp);
                                            ReturnString += await UploadReportDataAsync(connectionString, Result, CompanyName[i], CurrentTransaction, logindetail, SalesOrderUniqueIDs, CurrentStatus);
                                        }
                                    }
                                    else
                                    {
                                        ReturnString = ReturnString + "No request for " + CurrentTransaction + Environment.NewLine;
                                    }
                                    blnContinueUpload = false;
                                    CurrentStatus = "";
                                    CurrentTransaction = "purchase";
                                    responseString = "";
                                    responseString = GetReportRequest(logindetail, CompanyName[i], CurrentTransaction).Result;

                                    if (responseString.Length >= 5)
                                    {
                                        if (responseString.Substring(0, 5) == "ERROR")
                                        {
                                            ReturnString += responseString;
                                        }
                                        else
                                        {
                                            var reportdata = Newtonsoft.Json.JsonConvert.DeserializeObject<List<Transactions.clsReportData>>(responseString);
                                            if (reportdata != null)
                                            {
                                                foreach (var rpd in reportdata)
                                                {
                                                    if (rpd != null)
                                                    {
                                                        if (rpd.reporttype == CurrentTransaction)
                                                        {
                                                            if (rpd.requeststatus == 1)
                                                            {
                                                                blnContinueUpload = true;
                                                                CurrentStatus = rpd.status;
                                                            }
                                                            if (rpd.newsignup)
                                                            {
                                                                blnNewSignUp = true;
                                                                blnContinueUpload = true;
                                                                CurrentStatus = rpd.status;
                                                            }
                                                        }
                                                    }
                                                }
                                            }

                                        }
                                        if (blnContinueUpload == true)
                                        {
                                            Result = "";
                                            // From here on, the purchase reader is used. Its rows
                                            // omit the salesman and coupon fields of the sales
                                            // shape.
                                            Result = await GetPurchaseAsync(connectionString, logindetail, product.Purchase, "VwMSPurchase", blnNewSignUp);
                                            ReturnString += await UploadReportDataAsync(connectionString, Result, CompanyName[i], CurrentTransaction, logindetail, PurchaseUniqueIDs, CurrentStatus);
                                        }
                                    }
                                    else
                                    {
                                        ReturnString = ReturnString + "No request for " + CurrentTransaction + Environment.NewLine;
                                    }
                                    blnContinueUpload = false;
                                    CurrentStatus = "";
                                    CurrentTransaction = "purchasereturn";
                                    responseString = "";
                                    responseString = GetReportRequest(logindetail, CompanyName[i], CurrentTransaction).Result;

                                    if (responseString.Length >= 5)
                                    {
                                        if (responseString.Substring(0, 5) == "ERROR")
                                        {
                                            ReturnString += responseString;
                                        }
                                        else
                                        {
                                            var reportdata = Newtonsoft.Json.JsonConvert.DeserializeObject<List<Transactions.clsReportData>>(responseString);
                                            if (reportdata != null)
                                            {
                                                foreach (var rpd in reportdata)
                                                {
                                                    if (rpd != null)
                                                    {
                                                        if (rpd.reporttype == CurrentTransaction)
                                                        {
                                                            if (rpd.requeststatus == 1)
                                                            {
                                                                blnContinueUpload = true;
                                                                CurrentStatus = rpd.status;
                                                            }
                                                            if (rpd.newsignup)
                                                            {
                                                                blnNewSignUp = true;
                                                                blnContinueUpload = true;
                                                                CurrentStatus = rpd.status;
                                                            }
                                                        }
                                                    }
                                                }
                                            }

                                        }
                                        if (blnContinueUpload == true)
                                        {
                                            Result = "";
                                            Result = await GetPurchaseAsync(connectionString, logindetail, product.PurchaseReturn, "VwMSPurchase", blnNewSignUp);
                                            ReturnString += await UploadReportDataAsync(connectionString, Result, CompanyName[i], CurrentTransaction, logindetail, PurchaseReturnUniqueIDs, CurrentStatus);
                                        }
                                    }
                                    else
                                    {
                                        ReturnString = ReturnString + "No request for " + CurrentTransaction + Environment.NewLine;
                                    }
                                    blnContinueUpload = false;
                                    CurrentStatus = "";
                                    CurrentTransaction = "receiptnote";
                                    responseString = "";
                                    responseString = GetReportRequest(logindetail, CompanyName[i], CurrentTransaction).Result;

                                    if (responseString.Length >= 5)
                                    {
                                        if (responseString.Substring(0, 5) == "ERROR")
                                        {
                                            ReturnString += responseString;
                                        }
                                        else
                                        {
                                            var reportdata = Newtonsoft.Json.JsonConvert.DeserializeObject<List<Transactions.clsReportData>>(responseString);
                                            if (reportdata != null)
                                            {
                                                foreach (var rpd in reportdata)
                                                {
                                                    if (rpd != null)
                                                    {
                                                        if (rpd.reporttype == CurrentTransaction)
                                                        {
                                                            if (rpd.requeststatus == 1)
                                                            {
                                                                blnContinueUpload = true;
                                                                CurrentStatus = rpd.status;
                                                            }
                                                            if (rpd.newsignup)
                                                            {
                                                                blnNewSignUp = true;
                                                                blnContinueUpload = true;
                                                                CurrentStatus = rpd.status;
                                                            }
                                                        }
                                                    }
                                                }
                                            }

                                        }
                                        if (blnContinueUpload == true)
                                        {
                                            Result = "";
                                            // Receipt notes use the purchase reader against the
                                            // stock journal view, mirroring how delivery notes use
                                            // the sales reader.
                                            Result = await GetPurchaseAsync(connectionString, logindetail, product.ReceiptNote, "VwMSStockJournal", blnNewSignUp);
                                            ReturnString += await UploadReportDataAsync(connectionString, Result, CompanyName[i], CurrentTransaction, logindetail, ReceiptNoteUniqueIDs, CurrentStatus);
                                        }
                                    }
                                    else
                                    {
                                        ReturnString = ReturnString + "No request for " + CurrentTransaction + Environment.NewLine;
                                    }
                                    blnContinueUpload = false;
                                    CurrentStatus = "";
                                    CurrentTransaction = "purchaseorder";
                                    responseString = "";
                                    responseString = GetReportRequest(logindetail, CompanyName[i], CurrentTransaction).Result;

                                    if (responseString.Length >= 5)
                                    {
                                        if (responseString.Substring(0, 5) == "ERROR")
                                        {
                                            ReturnString += responseString;
                                        }
                                        else
                                        {
                                            var reportdata = Newtonsoft.Json.JsonConvert.DeserializeObject<List<Transactions.clsReportData>>(responseString);
                                            if (reportdata != null)
                                            {
                                                foreach (var rpd in reportdata)
                                                {
                                                    if (rpd != null)
                                                    {
                                                        if (rpd.reporttype == CurrentTransaction)
                                                        {
                                                            if (rpd.requeststatus == 1)
                                                            {
                                                                blnContinueUpload = true;
                                                                CurrentStatus = rpd.status;
                                                            }
                                                            if (rpd.newsignup)
                                                            {
                                                                blnNewSignUp = true;
                                                                blnContinueUpload = true;
                                                                CurrentStatus = rpd.status;
                                                            }
                                                        }
                                                    }
                                                }
                                            }

                                        }
                                        if (blnContinueUpload == true)
                                        {
                                            Result = "";
                                            // Purchase orders share the order view with sales
                                            // orders and are told apart by the voucher type list.
                                            Result = await GetPurchaseAsync(connectionString, logindetail, product.PurchaseOrder, "VwMSOrder", blnNewSignUp);
                                            ReturnString += await UploadReportDataAsync(connectionString, Result, CompanyName[i], CurrentTransaction, logindetail, PurchaseOrderUniqueIDs, CurrentStatus);
                                        }
                                    }
                                    else
                                    {
                                        ReturnString = ReturnString + "No request for " + CurrentTransaction + Environment.NewLine;
                                    }
                                    blnContinueUpload = false;
                                    CurrentStatus = "";
                                    CurrentTransaction = "ledger";
                                    responseString = "";
                                    responseString = GetReportRequest(logindetail, CompanyName[i], CurrentTransaction).Result;

                                    if (responseString.Length >= 5)
                                    {
                                        if (responseString.Substring(0, 5) == "ERROR")
                                        {
                                            ReturnString += responseString;
                                        }
                                        else
                                        {
                                            var reportdata = Newtonsoft.Json.JsonConvert.DeserializeObject<List<Transactions.clsReportData>>(responseString);
                                            if (reportdata != null)
                                            {
                                                foreach (var rpd in reportdata)
                                                {
                                                    if (rpd != null)
                                                    {
                                                        if (rpd.reporttype == CurrentTransaction)
                                                        {
                                                            if (rpd.requeststatus == 1)
                                                            {
                                                                blnContinueUpload = true;
                                                                CurrentStatus = rpd.status;
                                                            }
                                                            if (rpd.newsignup)
                                                            {
                                                                blnNewSignUp = true;
                                                                blnContinueUpload = true;
                                                                CurrentStatus = rpd.status;
                                                            }
                                                        }
                                                    }
                                                }
                                            }

                                        }
                                        if (blnContinueUpload == true)
                                        {
                                            Result = "";
                                            // The ledger reader never calls SetUniqueID, so
                                            // LedgerUniqueIDs stays empty and no
                                            // tblMobileSyncStatus rows are marked after a ledger
                                            // upload.
                                            Result = await GetLedgerAsync(connectionString, logindetail, product.Ledger, "VwLedgerBalance");
                                            ReturnString += await UploadReportDataAsync(connectionString, Result, CompanyName[i], CurrentTransaction, logindetail, LedgerUniqueIDs, CurrentStatus);
                                        }
                                    }
                                    else
                                    {
                                        ReturnString = ReturnString + "No request for " + CurrentTransaction + Environment.NewLine;
                                    }
                                    // Stock and analysis have no request check of their own. They
                                    // run only if an earlier upload for this company succeeded.
                                    // CurrentStatus is not reset after the ledger block, so both
                                    // send the ledger request's status, or an empty string if the
                                    // ledger had no matching request.
                                    CurrentTransaction = "stock";
                                    responseString = "";
                                    if (blnUploadedSomething)
                                    {
                                        Result = "";
                                        Result = await GetStockAsync(connectionString, logindetail, product.Stock, "VwMSStock", blnNewSignUp);
                                        // A successful stock upload also sets
                                        // blnUploadedSomething, but the flag is already true by
                                        // this point because it gated the stock read.
                                        ReturnString += await UploadReportDataAsync(connectionString, Result, CompanyName[i], CurrentTransaction, logindetail, StockUniqueIDs, CurrentStatus);
                                    }


                                    CurrentTransaction = "analysis";
                                    responseString = "";
                                    if (blnUploadedSomething)
                                    {
                                        Result = "";
                                        Result = await GetAnalysisAsync(connectionString, logindetail, product.Analysis, "VwMSAAnalysis");
                                        // No UniqueIDs are passed, so the analysis upload never
                                        // marks rows in tblMobileSyncStatus.
                                        ReturnString += await UploadReportDataAsync(connectionString, Result, CompanyName[i], CurrentTransaction, logindetail, "", CurrentStatus);
                                    }

                                }
                            }
                        }
                    }
                    else
                    {
                        ReturnString = ReturnString + "A login from AllLogins was null. " + Environment.NewLine;
                    }
                }
            }
            else
            {
                ReturnString += "AllLogins is null";
            }

        }
        catch (Exception ex)
        {
            // An exception anywhere in the loop stops all remaining devices and companies. The log
            // gathered so far is kept and the exception message is appended.
            ReturnString += ex.Message;
        }
        return ReturnString;
    }
    /// <summary>
    /// Sets the paid status for each device, both on the backend and on the in-memory
    /// clsLoginDetail objects. Each device is first patched to false. It is then patched to true
    /// only if the central database holds a tblReportAMC row for its cdkey and deviceid with
    /// ReportAMCExpiry on or after today. The result is a status message, and RunService only
    /// inspects its ERROR prefix.
    /// </summary>
    private async Task<string> checkPaidOrFreeAsync(List<Transactions.clsLogin>? Requests)
    {
        try
        {
            // Central database on the DcsOnlineServer host, separate from the per-company
            // databases used elsewhere in this class.
            var connectionString = "Data Source=" + _settings["DcsOnlineServer"] + ";Initial Catalog=DCSONLINE;Persist Security Info=True;User ID=sa;Password=<password>";

            StringContent content = new StringContent("");
            if (Requests != null)
            {
                foreach (var client in Requests)
                {
                    if (client != null)
                    {

                        foreach (var logindetail in client.loginDetails)
                        {
                            // A new HttpClient is created for each device. The injected
                            // _httpClient is not used for these requests.
                            using (var client1 = new HttpClient())
                            {


                                // set paidstatus to false initially

                                logindetail.paidstatus = "false";
                                // The request body is raw JSON text, and the PATCH target is
                                // ReportBackendUrl/logindetails/{id}.
                                var valor = "{\"paidstatus\": false}";

                                content =
                                new StringContent(valor, System.Text.Encoding.UTF8, "application/json");




                                HttpMethod method = new HttpMethod("PATCH");

                                HttpRequestMessage request = new HttpRequestMessage(method, _settings["ReportBackendUrl"] + "/logindetails/" + logindetail.id.ToString())
                                {
                                    Content = content
                                };

                                // The PATCH response is not examined. A device ends up with the
                                // local value false even when the backend rejects the update.
                                HttpResponseMessage response1 = await client1.SendAsync(request);
                                //ends here
                                // start updating actual paidstatus based on expiry date
                                try
                                {
                                    using (var connection = new SqlConnection(connectionString))
                                    {
                                        // The expiry bound is today's date formatted as
                                        // dd-MMM-yyyy and compared inside the query. A licence
                                        // that expires today still counts as paid.
                                        var command = new SqlCommand("Select isnull(id,0) as id from tblReportAMC where cdkey=@cdkey and deviceid=@deviceid and ReportAMCExpiry>='" + DateTime.Today.ToString("dd-MMM-yyyy") + "'", connection);
                                        command.Parameters.AddWithValue("@cdkey", Convert.ToString(client.cdkey) ?? "");
                                        command.Parameters.AddWithValue("@deviceid", Convert.ToString(logindetail.deviceid) ?? "");
                                        connection.Open();
                                        var reader = await command.ExecuteReaderAsync();
                                        while (reader.Read())
                                        {
                                            // isnull(id,0) maps a missing id to 0, so only a
                                            // positive id marks the device as paid. Several
                                            // qualifying rows repeat the same true PATCH.
                                            if (Convert.ToInt32(reader.GetValue("id").ToString()) > 0)
                                            {
                                                using (var client11 = new HttpClient())
                                                {


                                                   // set paidstatus to true for this product and device

                                                    logindetail.paidstatus = "true";
                                                    valor = "{\"paidstatus\": true}";

                                                    content =
                                                    new StringContent(valor, System.Text.Encoding.UTF8, "application/json");




                                                    method = new HttpMethod("PATCH");

                                                    request = new HttpRequestMessage(method, _settings["ReportBackendUrl"] + "/logindetails/" + logindetail.id.ToString())
                                                    {
                                                        Content = content
                                                    };

                                                    response1 = await client11.SendAsync(request);

                                                    //ends here

                                                }
                                            }
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // A database or HTTP failure for one device returns at once.
                                    // Later devices keep whatever paidstatus they had, and
                                    // RunService aborts with its CRM error message.
                                    return "ERROR " + ex.Message + Environment.NewLine;
                                }

                            }

                        }
                    }
                }
            }
            // Also returned when Requests is null or has no devices.
            return "Successfully updated paid status";
        }
        catch (Exception ex)
        {
            return "ERROR " + ex.Message;

        }
    }
    /// <summary>
    /// Fetches every login for CDKey from ReportBackendUrl/login. On status 200 it returns the raw
    /// JSON body. Otherwise it returns an ERROR text naming the non-empty company names. For
    /// example, CompanyName {"A", "", "B"} gives "A, B upload failed".
    /// </summary>
    private async Task<string> GetAllLogins()
    {
        var ReturnString = "";
        try
        {
            //httpclient



            using (var client = new HttpClient())
            {
                // A newly constructed HttpResponseMessage has status OK, so this call does not
                // throw. The real response replaces it on the next line.
                HttpResponseMessage response = new HttpResponseMessage();
                response.EnsureSuccessStatusCode();
                response = await client.GetAsync(_settings["ReportBackendUrl"] + "/login?cdkey=" + CDKey);
                if (response.StatusCode == System.Net.HttpStatusCode.OK)
                {

                    ReturnString = await response.Content.ReadAsStringAsync();

                }
                else
                {
                    // Only status 200 is treated as success. Any other code, including other 2xx
                    // codes, becomes an ERROR string that RunService returns as the whole run's
                    // result.
                    ReturnString = "ERROR on fetching report requests. " + string.Join(", ", CompanyName.Where(c => !string.IsNullOrEmpty(c))) + " upload failed; " + Environment.NewLine + " response StatusCode is " + response.StatusCode.ToString() + Environment.NewLine;
                    return ReturnString;

                }
            }
            return ReturnString;
        }
        catch (Exception ex1)
        {
            ReturnString = "ERROR on report requests. " + string.Join(", ", CompanyName.Where(c => !string.IsNullOrEmpty(c))) + " upload failed; " + Environment.NewLine + ex1.Message + Environment.NewLine;
            return ReturnString;
        }
    }
    /// <summary>
    /// Asks the backend for pending report requests (requeststatus=1) for one company, report type
    /// and device. It returns the body on status 200 and an ERROR text otherwise. The initial
    /// "Getting response " value is always overwritten before it is returned.
    /// </summary>
    private async Task<string> GetReportRequest(Transactions.clsLoginDetail loginDetail, string CompanyName, string transaction)
    {
        var ReturnString = "Getting response ";
        try
        {
            //httpclient



            using (var client = new HttpClient())
            {
                HttpResponseMessage response = new HttpResponseMessage();
                response.EnsureSuccessStatusCode();
                // The company name, report type and device id are appended to the query string
                // unencoded, just as RunService supplies them.
                response = await client.GetAsync(_settings["ReportBackendUrl"] + "/reportdata?requeststatus=1&&companycode=" + CompanyName + "&&reporttype=" + transaction + "&&loginDetails=" + loginDetail.id.ToString());
                if (response.StatusCode == System.Net.HttpStatusCode.OK)
                {

                    ReturnString = await response.Content.ReadAsStringAsync();

                }
                else
                {
                    ReturnString = "ERROR on fetching report requests. " + CompanyName + " upload failed; " + Environment.NewLine + " response StatusCode is " + response.StatusCode.ToString() + Environment.NewLine;
                    return ReturnString;

                }
            }
            return ReturnString;
        }
        catch (Exception ex1)
        {
            ReturnString = "ERROR on report requests. " + CompanyName + " upload failed; " + Environment.NewLine + ex1.Message + Environment.NewLine;
            return ReturnString;
        }
    }
    /// <summary>
    /// Posts one report to ReportBackendUrl/reportdata and, on success, marks the sent rows as
    /// synced for this device in the company database. Result is the reader's output: either a JSON
    /// array or an ERROR text. The return value is a log fragment that RunService appends to its
    /// log.
    /// </summary>
    private async Task<string> UploadReportDataAsync(string connectionString, string Result, string CompanyName, string transaction, Transactions.clsLoginDetail loginDetail, string UniqueIDs, string MyCurrentStatus)
    {
        var ReturnString = "Upload status " + transaction + " " + Environment.NewLine;
        try
        {
            if (Result != null)
            {
                // A Result shorter than five characters is not posted, and only the header line is
                // returned. For example, an empty read serializes to "[]", which is two
                // characters, so nothing is uploaded and blnUploadedSomething is not set.
                if (Result.Length >= 5)
                {
                    // A reader's ERROR text is passed straight through as the log entry, so a
                    // failed read is never posted.
                    if (Result.Substring(0, 5) == "ERROR")
                    {
                        ReturnString = Result;
                    }
                    else
                    {
                        // Result is inserted unquoted as the value of jsonurl, so the payload
                        // carries the reader's array as nested JSON rather than as a string.
                        // requeststatus 0 and newsignup false are sent with each upload.
                        var json = "{\"reporttype\": \"" + transaction + "\"," +
                        "\"jsonurl\": " + Result + "," +
                        "\"status\":\"" + MyCurrentStatus + "\"," +
                        "\"companycode\":\"" + CompanyName + "\"," +
                        "\"desktopsynctime\":\"" + DateTime.Now.ToString("dd-MMM-yyyy hh:mm:ss tt") + "\"," +
                        "\"mobilesynctime\":\"01-Jan-1900\"," +
                        "\"requeststatus\":0,\"newsignup\":false,\"loginDetails\":" + loginDetail.id.ToString() + "}";
                        ReturnString = ReturnString + CompanyName + transaction + " json generated; " + Environment.NewLine;
                        try
                        {
                            using (var client = new HttpClient())
                            {
                                HttpResponseMessage response = new HttpResponseMessage();
                                response.EnsureSuccessStatusCode();
                                response = await client.PostAsync(_settings["ReportBackendUrl"] + "/reportdata",
                                new StringContent(json, System.Text.Encoding.UTF8, "application/json"));
                                // Success is detected from two things together: status 200 and a
                                // body without a "message" key. A 200 reply containing "message"
                                // is logged as a failed upload.
                                if (response.StatusCode == System.Net.HttpStatusCode.OK)
                                {
                                    var responseString = await response.Content.ReadAsStringAsync();
                                    if (responseString.Contains("\"message\":"))
                                    {
                                        ReturnString = "ERROR on uploading " + transaction + ". " + CompanyName + " " + transaction + " upload failed; " + responseString + Environment.NewLine + Environment.NewLine;
                                    }
                                    else
                                    {
                                        ReturnString = ReturnString + CompanyName + " " + transaction + " uploaded; " + Environment.NewLine;
                                        // Set before the local status update, so stock and
                                        // analysis still run even if marking rows below fails.
                                        blnUploadedSomething = true;

                                        try
                                        {
                                            // An empty UniqueIDs list, as for ledger and analysis,
                                            // skips the update entirely. The list is dropped into
                                            // an IN clause, so it must be comma-separated integers
                                            // as the readers build it.
                                            if (UniqueIDs != null)
                                            {
                                                if (UniqueIDs != "")
                                                {
                                                    using (var connection = new SqlConnection(connectionString))
                                                    {


                                                        connection.Open();

                                                        // Appends ",id," to logindetailsid_sync_done. For
                                                        // device 42, a value of ",7," becomes ",7,,42,". The
                                                        // readers' charindex filter then finds ",42," and
                                                        // skips those rows on later runs unless a new
                                                        // sign-up is requested.
                                                        var command1 = new SqlCommand("Update tblMobileSyncStatus Set logindetailsid_sync_done = isnull(logindetailsid_sync_done,'') + '," + loginDetail.id.ToString() + ",' Where UniqueID in ("
                                                                                          + UniqueIDs + ")", connection);
                                                        var rows1 = await command1.ExecuteNonQueryAsync();
                                                    }
                                                }
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            // This replaces the log text for the whole upload,
                                            // including the "uploaded" note, even though the
                                            // backend has already accepted the data.
                                            ReturnString = "ERROR on updating status to local database " + transaction + ". " + CompanyName + " " + transaction + " status update failed; " + responseString + Environment.NewLine + ex.Message + Environment.NewLine;
                                        }
                                    }
                                }
                                else
                                { ReturnString = "ERROR on uploading " + transaction + ". " + CompanyName + " " + transaction + " upload failed; " + Environment.NewLine + " response StatusCode is " + response.StatusCode.ToString() + Environment.NewLine; }
                            }
                        }
                        catch (Exception ex1)
                        {
                            ReturnString = "ERROR on uploading " + transaction + ". " + CompanyName + " " + transaction + " upload failed; " + Environment.NewLine + ex1.Message + Environment.NewLine;
                        }
                    }
                }
            }
            return ReturnString;
        }
        catch (Exception ex)
        {
            return "ERROR" + ReturnString + ex.Message + Environment.NewLine;
        }
    }
    /// <summary>
    /// Stores a reader's comma-separated UniqueIDs in the field for the voucher type whose list
    /// equals vchtypeids. The match is exact string equality against a fresh clsObjects built from
    /// PRODUCT. A list matching no property stores nothing, and one equal to several properties
    /// fills each of them. Readers call this only after a successful read.
    /// </summary>
    private void SetUniqueID(string UniqueIDs, string vchtypeids)
    {
        var product = new Transactions.clsObjects(PRODUCT);
        if (vchtypeids != null)
        {
            if (vchtypeids == product.Sales)
            {
                SalesUniqueIDs = UniqueIDs;
            }
            if (vchtypeids == product.SalesReturn)
            {
                SalesReturnUniqueIDs = UniqueIDs;
            }
            if (vchtypeids == product.SalesOrder)
            {
                SalesOrderUniqueIDs = UniqueIDs;
            }
            if (vchtypeids == product.Purchase)
            {
                PurchaseUniqueIDs = UniqueIDs;
            }
            if (vchtypeids == product.PurchaseReturn)
            {
                PurchaseReturnUniqueIDs = UniqueIDs;
            }
            if (vchtypeids == product.PurchaseOrder)
            {
                PurchaseOrderUniqueIDs = UniqueIDs;
            }
            if (vchtypeids == product.DeliveryNote)
            {
                DeliveryNoteUniqueIDs = UniqueIDs;
            }
            if (vchtypeids == product.ReceiptNote)
            {
                ReceiptNoteUniqueIDs = UniqueIDs;
            }
            if (vchtypeids == product.Quotation)
            {
                QuotationUniqueIDs = UniqueIDs;
            }
            if (vchtypeids == product.Repacking)
            {
                RepackingUniqueIDs = UniqueIDs;
            }
            if (vchtypeids == product.Ledger)
            {
                LedgerUniqueIDs = UniqueIDs;
            }
            if (vchtypeids == product.Stock)
            {
                StockUniqueIDs = UniqueIDs;
            }
        }
    }
    /// <summary>
    /// Reads sales-shaped rows from ViewName for the given voucher types and returns them as a JSON
    /// array, recording their UniqueIDs through SetUniqueID. Paid devices get all rows and unpaid
    /// ones only the last month. Unless blnNewSignUp is set, rows already marked for this device
    /// are excluded. RunService also uses this reader for delivery notes and sales orders.
    /// </summary>
    private async Task<string> GetSalesAsync(string connectionString, Transactions.clsLoginDetail logindetail, string vchtypeids, string ViewName, bool blnNewSignUp)
    {
        var UniqueIDs = "";
        var json = "";
        var returnstring = "Json Generation : ";
        var queryString = "";
        // This writes back to the shared clsLoginDetail, so a null paid status becomes "false" for
        // every later reader of this device.
        if (logindetail.paidstatus == null)
        {
            logindetail.paidstatus = "false";
        }
        string strOldSignUp = "";
        // For device 42, the filter is charindex(',42,', ...) <= 0. The surrounding commas stop
        // device 4 from matching the 42 in ",42,". A new sign-up omits the filter so that the
        // device receives the full set again.
        if (!(blnNewSignUp))
        {
            strOldSignUp = " charindex('," + logindetail.id.ToString() + ",',isnull(logindetailsid_sync_done,''))<=0 and ";
        }
        // Only the exact string "true", as set by checkPaidOrFreeAsync, selects the unrestricted
        // query. Any other value gets the one-month window.
        if (logindetail.paidstatus == "true")
        {
            queryString =
            @"SELECT " +
                             " isnull(UniqueID,0) as UniqueID, " +
                             " isnull(action,'') as action, " +
                             " isnull(tablename,'') as tablename, " +
                             " isnull(refid,0) as refid, " +
                             " isnull(vchtypeid,0) as vchtypeid, " +
                             " isnull(invid,0) as invid ," +
                             " isnull(invno ,0) as invno ," +
                             " isnull(invdate,getdate()) as invdate ," +
                             " isnull(ParentID,0) AS parentVchTypeID, " +
                             " isnull(parentVchTYpe,'') as parentVchTYpe, " +
                             " isnull(vchtypeid ,0) as vchtypeid ,   " +
                             " isnull(vchtype ,'') as vchtype ,   " +
                             " isnull(mop ,'') as mop," +
                             " isnull(ccid ,0) as ccid," +
                             " isnull(ccname ,'') as ccname ," +
                             " isnull(salesmanid ,0) as salesmanid ," +
                             " isnull(salesman ,'') as salesman ," +
                             " isnull(discount ,0) as discount ," +
                             " isnull(billamt ,0) as billamount ," +
                             " isnull(bankname,'') as bankname  ," +
                             " isnull(CouponsNotes,'') as couponnumber ," +
                             " isnull(cardpaid,0)  as cardamount ," +
                             " isnull(cashpaid,0)  as cashamount ," +
                             " isnull(CreditAmount,0) as CreditAmount, " +
                             " isnull(WalletsAmount,0) as WalletsAmount, " +
                             " isnull(CouponsAmount,0) as CouponsAmount, " +
                             " isnull(ChequeAmount,0) as ChequeAmount, " +
                             " isnull(BankTransferAmount,0) as BankTransferAmount " +
                             " FROM " +
                             ViewName +

                             " Where " + strOldSignUp + " parentvchtypeid in (" + vchtypeids + ") ";



        }
        else
        {
            // The start date is one calendar month back from today, written as dd-MMM-yyyy in the
            // invariant culture for the actiondate comparison. On the 31st of a month,
            // AddMonths-style clamping lands on the last day of the previous month.
            DateTime StartDate = Microsoft.VisualBasic.DateAndTime.DateAdd(Microsoft.VisualBasic.DateInterval.Month, -1, DateTime.Today);
            queryString =
@"SELECT " +
                             " isnull(UniqueID,0) as UniqueID, " +
                             " isnull(action,'') as action, " +
                             " isnull(tablename,'') as tablename, " +
                             " isnull(refid,0) as refid, " +
                             " isnull(vchtypeid,0) as vchtypeid, " +
                             " isnull(invid,0) as invid ," +
                             " isnull(invno ,0) as invno ," +
                             " isnull(invdate,getdate()) as invdate ," +
                             " isnull(ParentID,0) AS parentVchTypeID, " +
                             " isnull(parentVchTYpe,'') as parentVchTYpe, " +
                             " isnull(vchtypeid ,0) as vchtypeid ,   " +
                             " isnull(vchtype ,'') as vchtype ,   " +
                             " isnull(mop ,'') as mop," +
                             " isnull(ccid ,0) as ccid," +
                             " isnull(ccname ,'') as ccname ," +
                             " isnull(salesmanid ,0) as salesmanid ," +
                             " isnull(salesman ,'') as salesman ," +
                             " isnull(discount ,0) as discount ," +
                             " isnull(billamt ,0) as billamount ," +
                             " isnull(bankname,'') as bankname  ," +
                             " isnull(CouponsNotes,'') as couponnumber ," +
                             " isnull(cardpaid,0)  as cardamount ," +
                             " isnull(cashpaid,0)  as cashamount ," +
                             " isnull(CreditAmount,0) as CreditAmount, " +
                             " isnull(WalletsAmount,0) as WalletsAmount, " +
                             " isnull(CouponsAmount,0) as CouponsAmount, " +
                             " isnull(ChequeAmount,0) as ChequeAmount, " +
                             " isnull(BankTransferAmount,0) as BankTransferAmount " +
                             " FROM " +
                             ViewName +

                             " Where " + strOldSignUp + " parentvchtypeid in (" + vchtypeids + ") and actiondate >= '" + StartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) + "'  ";
        }
        try
        {
            using (var connection = new SqlConnection(connectionString))
            {
                var command = new SqlCommand(queryString, connection);
                connection.Open();
                var reader = await command.ExecuteReaderAsync();
                var SalesList = new List<Transactions.Sales>();
                var Sales = new Transactions.Sales();


                returnstring = "  sales ";
                while (reader.Read())
                {

                    Sales = new Transactions.Sales();


                    // concatenate unique ids

                    Sales.action = reader.GetValue("action").ToString();
                    Sales.tablename = reader.GetValue("tablename").ToString();

                    Sales.refid = Convert.ToInt64(reader.GetValue("refid").ToString());
                    // Builds the list as it reads. For rows with UniqueID 5, 9 and 12, the result
                    // is "5,9,12", the form UploadReportDataAsync inserts into its IN clause.
                    if (UniqueIDs != "")
                    {
                        UniqueIDs += ",";
                    }
                    UniqueIDs += Convert.ToInt64(reader.GetValue("UniqueID").ToString()).ToString();

                    Sales.invid = Convert.ToInt64(reader.GetValue("invid").ToString());
                    Sales.invno = reader.GetValue("invno").ToString();
                    // invdate is parsed back from its string form and reformatted as yyyy-MM-dd,
                    // so the uploaded dates do not depend on the server culture.
                    var dd = DateTime.Parse(reader.GetValue("invdate").ToString());
                    Sales.invdate = dd.ToString("yyyy-MM-dd");
                    // returnstring is overwritten after each field so that, if a conversion
                    // throws, the ERROR text names the invoice and the last field read
                    // successfully.
                    returnstring = "Sales InvNo : " + Sales.invno + "  invdate : " + Sales.invdate;
                    Sales.parentvchtypeid = Convert.ToInt32(reader.GetValue("parentVchTypeID").ToString());
                    Sales.parentvchtype = reader.GetValue("parentVchTYpe").ToString();
                    returnstring = "Sales InvNo : " + Sales.invno + "  parentvchtype : " + Sales.parentvchtype;
                    Sales.vchtypeid = Convert.ToInt32(reader.GetValue("vchtypeid").ToString());
                    returnstring = "Sales InvNo : " + Sales.invno + "  vchtypeid : " + Sales.vchtypeid.ToString();
                    Sales.vchtype = reader.GetValue("vchtype").ToString();
                    returnstring = "Sales InvNo : " + Sales.invno + "  vchtype : " + Sales.vchtype;
                    Sales.mop = reader.GetValue("mop").ToString();
                    returnstring = "Sales InvNo : " + Sales.invno + "  mop : " + Sales.mop;
                    Sales.ccid = Convert.ToInt32(reader.GetValue("ccid").ToString());
                    returnstring = "Sales InvNo : " + Sales.invno + "  ccid : " + Sales.ccid.ToString();
                    Sales.ccname = reader.GetValue("ccname").ToString();
                    returnstring = "Sales InvNo : " + Sales.invno + "  ccname : " + Sales.ccname;
                    Sales.salesmanid = Convert.ToInt32(reader.GetValue("salesmanid").ToString());
                    returnstring = "Sales InvNo : " + Sales.invno + "  salesmanid : " + Sales.salesmanid.ToString();
                    Sales.salesmanname = reader.GetValue("salesman").ToString();
                    returnstring = "Sales InvNo : " + Sales.invno + "  salesmanname : " + Sales.salesmanname;
                    Sales.discount = Convert.ToDouble(reader.GetValue("discount").ToString());
                    returnstring = "Sales InvNo : " + Sales.invno + "  discount : " + Sales.discount.ToString();
                    Sales.billamount = Convert.ToDouble(reader.GetValue("billamount").ToString());
                    returnstring = "Sales InvNo : " + Sales.invno + "  billamount : " + Sales.billamount.ToString();
                    Sales.bankname = reader.GetValue("bankname").ToString();
                    returnstring = "Sales InvNo : " + Sales.invno + "  bankname : " + Sales.bankname;
                    Sales.couponnumber = reader.GetValue("couponnumber").ToString();
                    returnstring = "Sales InvNo : " + Sales.invno + "  couponnumber : " + Sales.couponnumber;
                    Sales.cardamount = Convert.ToDouble(reader.GetValue("cardamount").ToString());
                    returnstring = "Sales InvNo : " + Sales.invno + "  cardamount : " + Sales.cardamount.ToString();
                    Sales.cashamount = Convert.ToDouble(reader.GetValue("cashamount").ToString());
                    returnstring = "Sales InvNo : " + Sales.invno + "  cashamount : " + Sales.cashamount.ToString();
                    Sales.creditamount = Convert.ToDouble(reader.GetValue("CreditAmount").ToString());
                    returnstring = "Sales InvNo : " + Sales.invno + "  creditamount : " + Sales.creditamount.ToString();
                    Sales.WalletsAmount = Convert.ToDouble(reader.GetValue("WalletsAmount").ToString());
                    returnstring = "Sales InvNo : " + Sales.invno + "  WalletsAmount : " + Sales.WalletsAmount.ToString();
                    Sales.CouponsAmount = Convert.ToDouble(reader.GetValue("CouponsAmount").ToString());
                    returnstring = "Sales InvNo : " + Sales.invno + "  CouponsAmount : " + Sales.CouponsAmount.ToString();
                    Sales.ChequeAmount = Convert.ToDouble(reader.GetValue("ChequeAmount").ToString());
                    returnstring = "Sales InvNo : " + Sales.invno + "  ChequeAmount : " + Sales.ChequeAmount.ToString();
                    Sales.BankTransferAmount = Convert.ToDouble(reader.GetValue("BankTransferAmount").ToString());
                    returnstring = "Sales InvNo : " + Sales.invno + "  BankTransferAmount : " + Sales.BankTransferAmount.ToString();

                    SalesList.Add(Sales);
                    returnstring = "Sales InvNo : " + Sales.invno + "  added to list : ";
                }
                reader.Close();


                returnstring = "  json converting : ";
                // An empty read serializes to "[]", which UploadReportDataAsync treats as nothing
                // to send.
                json =
                    Newtonsoft.Json.JsonConvert.SerializeObject
                    (SalesList);
                returnstring = "  json converted : ";



            }

            // set unique ids
            SetUniqueID(UniqueIDs, vchtypeids);
            // Reached only after a complete read. On an exception, SetUniqueID is skipped and the
            // matching field keeps the empty value RunService set.
            return json;
        }
        catch (Exception ex)
        {
            // The ERROR prefix lets UploadReportDataAsync log this text instead of posting it.
            return "ERROR " + ex.Message + Environment.NewLine + "Error occured here : " + returnstring + Environment.NewLine + Environment.NewLine;
        }
    }
    /// <summary>
    /// Same flow as GetSalesAsync, including the paid-status window and the already-synced filter,
    /// but it produces purchase-shaped rows without the salesman and coupon fields. RunService uses
    /// it for purchases, purchase returns, receipt notes and purchase orders.
    /// </summary>
    private async Task<string> GetPurchaseAsync(string connectionString, Transactions.clsLoginDetail logindetail, string vchtypeids, string ViewName, bool blnNewSignUp)
    {
        var UniqueIDs = "";
        var json = "";
        var returnstring = "Json Generation : ";
        var queryString = "";
        if (logindetail.paidstatus == null)
        {
            logindetail.paidstatus = "false";
        }
        string strOldSignUp = "";
        if (!(blnNewSignUp))
        {
            strOldSignUp = " charindex('," + logindetail.id.ToString() + ",',isnull(logindetailsid_sync_done,''))<=0 and ";
        }
        // Paid devices read every matching row. Others fall through to the month-bounded query
        // below.
        if (logindetail.paidstatus == "true")
        {
            queryString =
@"SELECT " +
                             " isnull(UniqueID,0) as UniqueID, " +
                             " isnull(action,'') as action, " +
                             " isnull(tablename,'') as tablename, " +
                             " isnull(refid,0) as refid, " +
                             " isnull(vchtypeid,0) as vchtypeid, " +
                             " isnull(invid,0) as invid ," +
                             " isnull(invno ,0) as invno ," +
                             " isnull(invdate,getdate()) as invdate ," +
                             " isnull(ParentID,0) AS parentVchTypeID, " +
                             " isnull(parentVchTYpe,'') as parentVchTYpe, " +
                             " isnull(vchtypeid ,0) as vchtypeid ,   " +
                             " isnull(vchtype ,'') as vchtype ,   " +
                             " isnull(mop ,'') as mop," +
                             " isnull(ccid ,0) as ccid," +
                             " isnull(ccname ,'') as ccname ," +
                             " isnull(discount ,0) as discount ," +
                             " isnull(billamt ,0) as billamount ," +
                             " isnull(bankname,'') as bankname  ," +
                             " isnull(cardpaid,0)  as cardamount ," +
                             " isnull(cashpaid,0)  as cashamount ," +
                             " isnull(CreditAmount,0) as CreditAmount, " +
                             " isnull(WalletsAmount,0) as WalletsAmount, " +
                             " isnull(CouponsAmount,0) as CouponsAmount, " +
                             " isnull(ChequeAmount,0) as ChequeAmount, " +
                             " isnull(BankTransferAmount,0) as BankTransferAmount " +
                             " FROM " +
                             ViewName +

                             " Where " + strOldSignUp + " parentvchtypeid in (" + vchtypeids + ") ";



        }
        else
        {
            // Same one-month window as the sales reader, compared against actiondate.
            DateTime StartDate = Microsoft.VisualBasic.DateAndTime.DateAdd(Microsoft.VisualBasic.DateInterval.Month, -1, DateTime.Today);
            queryString =
@"SELECT " +
                             " isnull(UniqueID,0) as UniqueID, " +
                             " isnull(action,'') as action, " +
                             " isnull(tablename,'') as tablename, " +
                             " isnull(refid,0) as refid, " +
                             " isnull(vchtypeid,0) as vchtypeid, " +
                             " isnull(invid,0) as invid ," +
                             " isnull(invno ,0) as invno ," +
                             " isnull(invdate,getdate()) as invdate ," +
                             " isnull(ParentID,0) AS parentVchTypeID, " +
                             " isnull(parentVchTYpe,'') as parentVchTYpe, " +
                             " isnull(vchtypeid ,0) as vchtypeid ,   " +
                             " isnull(vchtype ,'') as vchtype ,   " +
                             " isnull(mop ,'') as mop," +
                             " isnull(ccid ,0) as ccid," +
                             " isnull(ccname ,'') as ccname ," +
                             " isnull(discount ,0) as discount ," +
                             " isnull(billamt ,0) as billamount ," +
                             " isnull(bankname,'') as bankname  ," +
                             " isnull(cardpaid,0)  as cardamount ," +
                             " isnull(cashpaid,0)  as cashamount ," +
                             " isnull(CreditAmount,0) as CreditAmount, " +
                             " isnull(WalletsAmount,0) as WalletsAmount, " +
                             " isnull(CouponsAmount,0) as CouponsAmount, " +
                             " isnull(ChequeAmount,0) as ChequeAmount, " +
                             " isnull(BankTransferAmount,0) as BankTransferAmount " +
                             " FROM " +
                             ViewName +

                             " Where " + strOldSignUp + " parentvchtypeid in (" + vchtypeids + ") and actiondate >= '" + StartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) + "'  ";
        }
        try
        {
            using (var connection = new SqlConnection(connectionString))
            {
                var command = new SqlCommand(queryString, connection);
                connection.Open();
                var reader = await command.ExecuteReaderAsync();
                var PurchaseList = new List<Transactions.Purchase>();
                var Purchase = new Transactions.Purchase();


                returnstring = "  purchase ";
                while (reader.Read())
                {

                    Purchase = new Transactions.Purchase();


                    // concatenate unique ids

                    Purchase.action = reader.GetValue("action").ToString();
                    Purchase.tablename = reader.GetValue("tablename").ToString();

                    Purchase.refid = Convert.ToInt64(reader.GetValue("refid").ToString());
                    if (UniqueIDs != "")
                    {
                        UniqueIDs += ",";
                    }
                    // UniqueIDs are collected in read order, exactly as in the sales reader, and
                    // stored through SetUniqueID after the loop.
                    UniqueIDs += Convert.ToInt64(reader.GetValue("UniqueID").ToString()).ToString();

                    Purchase.invid = Convert.ToInt64(reader.GetValue("invid").ToString());
                    Purchase.invno = reader.GetValue("invno").ToString();
                    var dd = DateTime.Parse(reader.GetValue("invdate").ToString());
                    Purchase.invdate = dd.ToString("yyyy-MM-dd");
                    returnstring = "Purchase InvNo : " + Purchase.invno + "  invdate : " + Purchase.invdate;
                    Purchase.parentvchtypeid = Convert.ToInt32(reader.GetValue("parentVchTypeID").ToString());
                    Purchase.parentvchtype = reader.GetValue("parentVchTYpe").ToString();
                    returnstring = "Purchase InvNo : " + Purchase.invno + "  parentvchtype : " + Purchase.parentvchtype;
                    Purchase.vchtypeid = Convert.ToInt32(reader.GetValue("vchtypeid").ToString());
                    returnstring = "Purchase InvNo : " + Purchase.invno + "  vchtypeid : " + Purchase.vchtypeid.ToString();
                    Purchase.vchtype = reader.GetValue("vchtype").ToString();
                    returnstring = "Purchase InvNo : " + Purchase.invno + "  vchtype : " + Purchase.vchtype;
                    Purchase.mop = reader.GetValue("mop").ToString();
                    returnstring = "Purchase InvNo : " + Purchase.invno + "  mop : " + Purchase.mop;
                    Purchase.ccid = Convert.ToInt32(reader.GetValue("ccid").ToString());
                    returnstring = "Purchase InvNo : " + Purchase.invno + "  ccid : " + Purchase.ccid.ToString();
                    Purchase.ccname = reader.GetValue("ccname").ToString();
                    returnstring = "Purchase InvNo : " + Purchase.invno + "  ccname : " + Purchase.ccname;
                    Purchase.discount = Convert.ToDouble(reader.GetValue("discount").ToString());
                    returnstring = "Purchase InvNo : " + Purchase.invno + "  discount : " + Purchase.discount.ToString();
                    Purchase.billamount = Convert.ToDouble(reader.GetValue("billamount").ToString());
                    returnstring = "Purchase InvNo : " + Purchase.invno + "  billamount : " + Purchase.billamount.ToString();
                    Purchase.bankname = reader.GetValue("bankname").ToString();
                    returnstring = "Purchase InvNo : " + Purchase.invno + "  bankname : " + Purchase.bankname;
                    Purchase.cardamount = Convert.ToDouble("0");
                    returnstring = "Purchase InvNo : " + Purchase.invno + "  cardamount : " + Purchase.cardamount.ToString();
                    Purchase.cashamount = Convert.ToDouble(reader.GetValue("cashamount").ToString());
                    returnstring = "Purchase InvNo : " + Purchase.invno + "  cashamount : " + Purchase.cashamount.ToString();
                    Purchase.creditamount = Convert.ToDouble(reader.GetValue("CreditAmount").ToString());
                    returnstring = "Purchase InvNo : " + Purchase.invno + "  creditamount : " + Purchase.creditamount.ToString();
                    Purchase.WalletsAmount = Convert.ToDouble(reader.GetValue("WalletsAmount").ToString());
                    returnstring = "Purchase InvNo : " + Purchase.invno + "  WalletsAmount : " + Purchase.WalletsAmount.ToString();
                    Purchase.CouponsAmount = Convert.ToDouble(reader.GetValue("CouponsAmount").ToString());
                    returnstring = "Purchase InvNo : " + Purchase.invno + "  CouponsAmount : " + Purchase.CouponsAmount.ToString();
                    Purchase.ChequeAmount = Convert.ToDouble(reader.GetValue("ChequeAmount").ToString());
                    returnstring = "Purchase InvNo : " + Purchase.invno + "  ChequeAmount : " + Purchase.ChequeAmount.ToString();
                    Purchase.BankTransferAmount = Convert.ToDouble(reader.GetValue("BankTransferAmount").ToString());
                    returnstring = "Purchase InvNo : " + Purchase.invno + "  BankTransferAmount : " + Purchase.BankTransferAmount.ToString();

                    PurchaseList.Add(Purchase);
                    returnstring = "Purchase InvNo : " + Purchase.invno + "  added to list : ";
                }
                reader.Close();


                returnstring = "  json converting : ";
                json =
                    Newtonsoft.Json.JsonConvert.SerializeObject
                    (PurchaseList);
                returnstring = "  json converted : ";



            }

            // set unique ids
            SetUniqueID(UniqueIDs, vchtypeids);
            // The stored ids go into the purchase-side field selected by SetUniqueID, for example
            // PurchaseReturnUniqueIDs when vchtypeids equals the purchase return list.
            return json;
        }
        catch (Exception ex)
        {
            return "ERROR " + ex.Message + Environment.NewLine + "Error occured here : " + returnstring + Environment.NewLine + Environment.NewLine;
        }
    }
    /// <summary>
    /// Returns per-voucher-type totals of CASH, CREDIT, MIXED and TotalInv from ViewName as a JSON
    /// array. It collects no UniqueIDs and applies no already-synced filter, so each run sends
    /// freshly computed totals.
    /// </summary>
    private async Task<string> GetAnalysisAsync(string connectionString, Transactions.clsLoginDetail logindetail, string vchtypeids, string ViewName)
    {
        var json = "";
        var returnstring = "Json Generation : ";


        var queryString = "";
        if (logindetail.paidstatus == null)
        {
            logindetail.paidstatus = "false";
        }



        // Paid devices get totals over the whole view. Others get totals limited to invdate within
        // the last month.
        if (logindetail.paidstatus == "true")
        {
            queryString =
                  @"SELECT " +
                             " VchType, " +
                             " sum(CASH ) as CASH," +
                             " sum(CREDIT) as CREDIT,  " +
                             " sum(MIXED) as MIXED,  " +
                             " sum(TotalInv) as TotalInv  " +
                             " FROM " +
                             "  " + ViewName + "  " +

                             " Group by VchType ";
        }
        else
        {
            // The window is applied to invdate here, while the sales and purchase readers filter
            // on actiondate.
            DateTime StartDate = Microsoft.VisualBasic.DateAndTime.DateAdd(Microsoft.VisualBasic.DateInterval.Month, -1, DateTime.Today);
            queryString =
@"SELECT " +
                             " VchType, " +
                             " sum(CASH ) as CASH," +
                             " sum(CREDIT) as CREDIT,  " +
                             " sum(MIXED) as MIXED,  " +
                             " sum(TotalInv) as TotalInv  " +
                             " FROM " +
                             ViewName +

                             " Where invdate >= '" + StartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) + "'  Group by VchType ";
        }
        try
        {
            using (var connection = new SqlConnection(connectionString))
            {
                var command = new SqlCommand(queryString, connection);
                connection.Open();
                var reader = await command.ExecuteReaderAsync();
                var AnalysisList = new List<Transactions.Analysis>();
                var analysis = new Transactions.Analysis();


                returnstring = "  analysis ";
                while (reader.Read())
                {
                    analysis = new Transactions.Analysis();
                    analysis.vchtype = reader.GetValue("VchType").ToString();
                    returnstring = "analysis     vchtype : " + analysis.vchtype;
                    analysis.cash = Convert.ToDouble(reader.GetValue("CASH").ToString());
                    returnstring = "analysis     CASH : " + analysis.cash.ToString();
                    analysis.credit = Convert.ToDouble(reader.GetValue("CREDIT").ToString());
                    returnstring = "analysis     CREDIT : " + analysis.credit.ToString();
                    analysis.mixed = Convert.ToDouble(reader.GetValue("MIXED").ToString());
                    returnstring = "analysis     MIXED : " + analysis.mixed.ToString();
                    analysis.totalinvoices = Convert.ToDouble(reader.GetValue("TotalInv").ToString());
                    returnstring = "analysis     TotalInv : " + analysis.totalinvoices.ToString();



                    AnalysisList.Add(analysis);
                    returnstring = "analysis     added to list : ";
                }
                reader.Close();


                returnstring = "  json converting : ";
                json =
                    Newtonsoft.Json.JsonConvert.SerializeObject
                    (AnalysisList);
                returnstring = "  json converted : ";



            }
            // No SetUniqueID call is made, matching RunService passing an empty id list for
            // analysis.
            return json;
        }
        catch (Exception ex)
        {
            return "ERROR " + ex.Message + Environment.NewLine + "Error occured here : " + returnstring + Environment.NewLine + Environment.NewLine;
        }
    }
    /// <summary>
    /// Returns stock balances per UniqueID, item and cost centre from ViewName as a JSON array,
    /// restricted to StockItem rows with a non-zero TotalQty. The paid status does not narrow this
    /// query. Unless blnNewSignUp is set, rows already marked for this device are excluded, and the
    /// UniqueIDs read are stored through SetUniqueID.
    /// </summary>
    private async Task<string> GetStockAsync(string connectionString, Transactions.clsLoginDetail logindetail, string vchtypeids, string ViewName, bool blnNewSignUp)
    {
        var UniqueIDs = "";
        var json = "";
        var returnstring = "Json Generation : ";


        var queryString = "";
        if (logindetail.paidstatus == null)
        {
            logindetail.paidstatus = "false";
        }
        string strOldSignUp = "";
        // This string supplies the whole WHERE clause, so both branches carry the TotalQty and
        // ProductType conditions, and only the synced-row filter differs.
        if (!(blnNewSignUp))
        {
            strOldSignUp = "  Where  TotalQty <> 0  and ProductType in ('StockItem') "
            + " and charindex('," + logindetail.id.ToString() + ",',isnull(logindetailsid_sync_done,''))<=0  ";
        }
        else
        {
            strOldSignUp = "  Where TotalQty <> 0  and ProductType in ('StockItem')  ";
        }


        // The quantity sum is rounded to two decimals before the zero test. A total of 0.004
        // rounds to 0, so quantity, value and rate are all reported as 0. Otherwise the rate is
        // value divided by quantity: 4 units worth 10 give 2.5.
        queryString = @"SELECT  UniqueID, CID, MNFID, Manufacturer, Category, ItemId, ItemCode, Itemname, ccid, CostCentre, CASE round(ISNULL(sum(TotalQty),0),2) WHEN 0 THEN 0 ELSE round(ISNULL(sum(TotalQty),0),2) END as TotalQty, CASE round(ISNULL(sum(TotalQty),0),2) WHEN 0 THEN 0 ELSE round(ISNULL(sum(Value),0),2) END as Value, CASE round(ISNULL(sum(TotalQty),0),2) WHEN 0 THEN 0 ELSE round(ISNULL(sum(Value),0),2) END / CASE round(ISNULL(sum(TotalQty),0),2) WHEN 0 THEN 1 ELSE round(ISNULL(sum(TotalQty),1),2) END as WeightedAverageCostRate, rol " +
                   @"FROM  " + ViewName + strOldSignUp + "  GROUP BY " +
                    " UniqueID, " +
                    " CID, " +
                    " MNFID, " +
                    " Manufacturer, " +
                    " Category, " +
                    " ItemId, " +
                    " ItemCode, " +
                    " Itemname, " +
                    " ccid, " +
                    " CostCentre," +
                    " rol  ";
        try
        {
            using (var connection = new SqlConnection(connectionString))
            {

                var command = new SqlCommand(queryString, connection);

                connection.Open();
                // A CommandTimeout of 0 lets the grouped stock query run without the default time
                // limit.
                command.CommandTimeout = 0;
                var reader = await command.ExecuteReaderAsync();
                var StockList = new List<Transactions.Stock>();
                var stock = new Transactions.Stock();


                returnstring = "  Stock ";
                while (reader.Read())
                {
                    stock = new Transactions.Stock();

                    // concatenate unique ids

                    if (UniqueIDs != "")
                    {
                        UniqueIDs += ",";
                    }
                    // UniqueID is part of the GROUP BY, so each output row has one id, and the
                    // list marks exactly the rows sent.
                    UniqueIDs += Convert.ToInt64(reader.GetValue("UniqueID").ToString()).ToString();

                    stock.itemid = Convert.ToInt64(reader.GetValue("ItemId").ToString());
                    returnstring = "stock   itemid : " + stock.itemid.ToString();
                    stock.itemname = reader.GetValue("Itemname").ToString();
                    returnstring = "stock   itemname : " + stock.itemname + "  itemname : " + stock.itemname;
                    stock.categoryid = Convert.ToInt64(reader.GetValue("CID").ToString());
                    returnstring = "stock   itemname : " + stock.itemname + "  categoryid : " + stock.categoryid.ToString();
                    stock.categoryname = reader.GetValue("Category").ToString();
                    returnstring = "stock   itemname : " + stock.itemname + "  categoryname : " + stock.categoryname;
                    stock.manufactureid = Convert.ToInt64(reader.GetValue("MNFID").ToString());
                    returnstring = "stock   itemname : " + stock.itemname + "  manufactureid : " + stock.manufactureid.ToString();
                    stock.manufacturename = reader.GetValue("Manufacturer").ToString();
                    returnstring = "stock   itemname : " + stock.itemname + "  manufacturename : " + stock.manufacturename;
                    stock.ccid = Convert.ToInt32(reader.GetValue("ccid").ToString());
                    returnstring = "stock   itemname : " + stock.itemname + "  ccid : " + stock.ccid.ToString();
                    stock.ccname = reader.GetValue("CostCentre").ToString();
                    returnstring = "stock   itemname : " + stock.itemname + "  ccname : " + stock.ccname;
                    stock.totalstock = Convert.ToDouble(reader.GetValue("TotalQty").ToString());
                    returnstring = "stock   itemname : " + stock.itemname + "  totalstock : " + stock.totalstock.ToString();
                    stock.rate = Convert.ToDouble(reader.GetValue("WeightedAverageCostRate").ToString());
                    returnstring = "stock   itemname : " + stock.itemname + "  rate : " + stock.rate.ToString();
                    stock.value = Convert.ToDouble(reader.GetValue("Value").ToString());
                    returnstring = "stock   itemname : " + stock.itemname + "  value : " + stock.value.ToString();
                    stock.rol = Convert.ToDouble(reader.GetValue("rol").ToString());
                    returnstring = "stock   itemname : " + stock.itemname + "  rol : " + stock.rol.ToString();

                    StockList.Add(stock);
                    returnstring = "stock   itemname : " + stock.itemname + "  added to list : ";

                }
                reader.Close();


                returnstring = "  json converting : ";
                json =
                    Newtonsoft.Json.JsonConvert.SerializeObject
                    (StockList);
                returnstring = "  json converted : ";



            }

            // set unique ids
            SetUniqueID(UniqueIDs, vchtypeids);
            // RunService passes product.Stock as vchtypeids, so these ids normally land in
            // StockUniqueIDs for marking after upload.
            return json;
        }
        catch (Exception ex)
        {
            return "ERROR " + ex.Message + Environment.NewLine + "Error occured here : " + returnstring + Environment.NewLine + Environment.NewLine;
        }
    }
    /// <summary>
    /// Returns non-zero current balances for ledgers in account groups 10 and 11 as a JSON array.
    /// It ignores paid status, new sign-up and sync markers, so it returns the full matching set on
    /// every call.
    /// </summary>
    private async Task<string> GetLedgerAsync(string connectionString, Transactions.clsLoginDetail logindetail, string vchtypeids, string ViewName)
    {
        var json = "";
        var returnstring = "Json Generation : ";


        var queryString = "";
        if (logindetail.paidstatus == null)
        {
            logindetail.paidstatus = "false";
        }

        // The view name is appended directly, and the group filter 10 and 11 matches the two cases
        // mapped to dr and cr below.
        queryString =
        " SELECT " +
                             " isnull(LedgerID,0) as LedgerID," +
                             " isnull(LedgerName,'') as LedgerName," +
                             " isnull(AccountGroupID,0) as AccountGroupID," +
                             "  isnull(CurrentBalance,0) as CurrentBalance  From  " +
                             ViewName +
                             "  Where accountgroupid in (10,11) and isnull(CurrentBalance,0) <> 0 ";
        try
        {
            using (var connection = new SqlConnection(connectionString))
            {
                var command = new SqlCommand(queryString, connection);
                connection.Open();
                var reader = await command.ExecuteReaderAsync();
                var LedgerList = new List<Transactions.Ledger>();
                var ledger = new Transactions.Ledger();


                returnstring = "  ledger ";
                while (reader.Read())
                {

                    ledger = new Transactions.Ledger();

                    ledger.lid = Convert.ToInt64(reader.GetValue("LedgerID").ToString());
                    returnstring = "ledger   ledger id : " + ledger.lid.ToString();
                    ledger.lname = reader.GetValue("LedgerName").ToString();
                    returnstring = "ledger   ledger name : " + ledger.lname;
                    // Group 10 becomes "dr" and group 11 becomes "cr". The amount is copied as
                    // stored, with its sign unchanged.
                    if (Convert.ToInt64(reader.GetValue("AccountGroupID").ToString()) == 10)
                    {
                        ledger.type = "dr";
                        returnstring = "ledger   ledger type : " + ledger.type;
                    }
                    else if (Convert.ToInt64(reader.GetValue("AccountGroupID").ToString()) == 11)
                    {
                        ledger.type = "cr";
                        returnstring = "ledger   ledger type : " + ledger.type;
                    }
                    ledger.amount = Convert.ToDouble(reader.GetValue("CurrentBalance").ToString());
                    returnstring = "ledger   ledger name : " + ledger.lname;
                    LedgerList.Add(ledger);
                    returnstring = "ledger   ledger name : " + ledger.lname + "  added to list : ";
                }
                reader.Close();


                returnstring = "  json converting : ";
                json =
                    Newtonsoft.Json.JsonConvert.SerializeObject
                    (LedgerList);
                returnstring = "  json converted : ";



            }
            // No ids are recorded here, so LedgerUniqueIDs stays empty and the later upload skips
            // marking rows.
            return json;
        }
        catch (Exception ex)
        {
            return "ERROR " + ex.Message + Environment.NewLine + "Error occured here : " + returnstring + Environment.NewLine + Environment.NewLine;
        }
    }
}
