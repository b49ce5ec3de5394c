using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Transactions;

/// <summary>
/// The comma-separated voucher-type ids of each report for a product, from VchTypes.json beside the program.
/// </summary>
public class clsObjects
{
    public string Sales, SalesReturn, DeliveryNote, SalesOrder, Purchase, PurchaseReturn, ReceiptNote, PurchaseOrder, Ledger, Stock, Analysis, Quotation, Repacking;

    public clsObjects(string product) =>
        JsonConvert.PopulateObject(JObject.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "VchTypes.json")))[product]!.ToString(), this);
}

public class clsLogin
{
    public int id;
    public string cdkey;
    public List<clsLoginDetail> loginDetails;
}

public class clsLoginDetail
{
    public int id;
    public string deviceid, paidstatus;
}

public class clsReportData
{
    public string reporttype, status;
    public int requeststatus;
    public bool newsignup;
}

public class Sales
{
    public string action, tablename, invno, invdate, parentvchtype, vchtype, mop, ccname, salesmanname, bankname, couponnumber;
    public long refid, invid;
    public int parentvchtypeid, vchtypeid, ccid, salesmanid;
    public double discount, billamount, cardamount, cashamount, creditamount, WalletsAmount, CouponsAmount, ChequeAmount, BankTransferAmount;
}

public class Purchase
{
    public string action, tablename, invno, invdate, parentvchtype, vchtype, mop, ccname, bankname;
    public long refid, invid;
    public int parentvchtypeid, vchtypeid, ccid;
    public double discount, billamount, cardamount, cashamount, creditamount, WalletsAmount, CouponsAmount, ChequeAmount, BankTransferAmount;
}

public class Analysis
{
    public string vchtype;
    public double cash, credit, mixed, totalinvoices;
}

public class Stock
{
    public long itemid, categoryid, manufactureid;
    public string itemname, categoryname, manufacturename, ccname;
    public int ccid;
    public double totalstock, rate, value, rol;
}

public class Ledger
{
    public long lid;
    public string lname, type;
    public double amount;
}
