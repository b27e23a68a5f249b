// Stand-in for the eWAY managed-customer SOAP service (managedCreditCardPaymentTestSoap) that
// eWayTokenAPI's WCF client calls. SOAP 1.1 over HTTP on 127.0.0.1 only.
//   Eway.exe PORT CUSTOMERID USERNAME PASSWORD LIMIT
// Every call's eWAYHeader must carry CUSTOMERID/USERNAME/PASSWORD, else a SOAP fault.
// Customers and their payments live in memory. A token payment is approved when the stored card
// number passes the Luhn check, the card has not expired, the amount (cents) is above 0 and at most
// LIMIT, a CVN given is 3 or 4 digits, and (Beagle) the billing country matches the customer's
// Country; otherwise it is declined with the reason. Every payment is kept for QueryPayment.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;

/// <summary>
/// Customers, payments and the counters behind customer IDs and transaction numbers live only in
/// static memory, so they start again from the same values on every launch, whereas the real eWAY
/// service keeps managed customers stored between sessions.
/// </summary>
class Program
{
    static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
    static string merchant, user, password;
    static long limit;
    static readonly Dictionary<long, Dictionary<string, string>> customers = new Dictionary<long, Dictionary<string, string>>();
    static readonly Dictionary<long, List<XElement[]>> payments = new Dictionary<long, List<XElement[]>>();
    static long nextCustomer = 9876543211000, nextTrxn = 1000000;
    static readonly Random rng = new Random();

    class Fault : Exception { public Fault(string m) : base(m) { } }

    static void Main(string[] args)
    {
        if (args.Length < 5) { Console.Error.WriteLine("usage: Eway.exe PORT CUSTOMERID USERNAME PASSWORD LIMIT"); Environment.Exit(2); }
        merchant = args[1]; user = args[2]; password = args[3]; limit = long.Parse(args[4]);
        var listener = new HttpListener();
        listener.Prefixes.Add("http://127.0.0.1:" + int.Parse(args[0]) + "/");
        listener.Start();
        Console.WriteLine("eWAY stand-in listening on 127.0.0.1:" + args[0]);
        while (true)
        {
            var ctx = listener.GetContext();
            string reply; int status = 200;
            try { reply = Handle(new StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd()); }
            catch (Exception ex)
            {
                status = 500;
                string code = ex is Fault ? "soap:Client" : "soap:Server";
                reply = Envelope(new XElement("faultcode", code), new XElement("faultstring", ex.Message)).Replace("<soap:Body>", "<soap:Body><soap:Fault>").Replace("</soap:Body>", "</soap:Fault></soap:Body>");
            }
            var bytes = Encoding.UTF8.GetBytes(reply);
            ctx.Response.StatusCode = status;
            ctx.Response.ContentType = "text/xml; charset=utf-8";
            ctx.Response.ContentLength64 = bytes.Length;
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
            ctx.Response.Close();
        }
    }

    static string Envelope(params XElement[] body)
    {
        var env = new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", Soap), new XElement(Soap + "Body", body));
        return "<?xml version=\"1.0\" encoding=\"utf-8\"?>" + env.ToString(SaveOptions.DisableFormatting);
    }

    static string Get(XElement e, string name)
    {
        var c = e?.Elements().FirstOrDefault(x => x.Name.LocalName == name);
        return c == null ? "" : c.Value.Trim();
    }

    static string Handle(string text)
    {
        var doc = XDocument.Parse(text);
        var op = doc.Root.Element(Soap + "Body")?.Elements().FirstOrDefault() ?? throw new Fault("No SOAP body");
        var header = doc.Root.Element(Soap + "Header")?.Elements().FirstOrDefault(x => x.Name.LocalName == "eWAYHeader");
        if (Get(header, "eWAYCustomerID") != merchant || Get(header, "Username") != user || Get(header, "Password") != password)
            throw new Fault("Login failed: the eWAYHeader credentials are not valid");
        XNamespace ns = op.Name.Namespace;
        string name = op.Name.LocalName;
        object result;
        switch (name)
        {
            case "CreateCustomer":
                var c = new Dictionary<string, string>();
                foreach (var f in op.Elements()) c[f.Name.LocalName] = f.Value.Trim();
                long id = nextCustomer++;
                customers[id] = c;
                payments[id] = new List<XElement[]>();
                result = new XElement(ns + "CreateCustomerResult", id);
                break;
            case "UpdateCustomer":
                var u = Customer(op);
                foreach (var f in op.Elements().Where(f => f.Name.LocalName != "managedCustomerID")) u[f.Name.LocalName] = f.Value.Trim();
                result = new XElement(ns + "UpdateCustomerResult", "true");
                break;
            case "QueryCustomer":
                result = Card(ns, "QueryCustomerResult", Customer(op));
                break;
            case "QueryCustomerByReference":
                var r = Get(op, "CustomerReference");
                var hit = customers.Values.FirstOrDefault(x => r != "" && x.TryGetValue("CustomerRef", out var v) && v == r);
                result = Card(ns, "QueryCustomerByReferenceResult", hit ?? throw new Fault("Invalid customer reference: " + r));
                break;
            case "ProcessPayment":
            case "ProcessPaymentWithCVN":
            case "ProcessPaymentWithBeagle":
                result = Pay(ns, op, name);
                break;
            case "QueryPayment":
                Customer(op);
                result = new XElement(ns + "QueryPaymentResult",
                    payments[long.Parse(Get(op, "managedCustomerID"))].Select(p => new XElement(ns + "ManagedTransaction", p.Select(x => new XElement(ns + x.Name.LocalName, x.Value)))));
                break;
            default:
                throw new Fault("Unknown operation " + name);
        }
        return Envelope(new XElement(ns + name + "Response", result));
    }

    static Dictionary<string, string> Customer(XElement op)
    {
        long.TryParse(Get(op, "managedCustomerID"), out long id);
        if (!customers.TryGetValue(id, out var c)) throw new Fault("Invalid managedCustomerID: " + Get(op, "managedCustomerID"));
        return c;
    }

    static string Field(Dictionary<string, string> c, string k) => c.TryGetValue(k, out var v) ? v : "";

    static XElement Card(XNamespace ns, string element, Dictionary<string, string> c)
    {
        string number = Field(c, "CCNumber");
        string masked = number.Length > 10 ? number.Substring(0, 6) + new string('X', number.Length - 10) + number.Substring(number.Length - 4) : number;
        return new XElement(ns + element,
            new XElement(ns + "CustomerRef", Field(c, "CustomerRef")),
            new XElement(ns + "CustomerTitle", Field(c, "Title")),
            new XElement(ns + "CustomerFirstName", Field(c, "FirstName")),
            new XElement(ns + "CustomerLastName", Field(c, "LastName")),
            new XElement(ns + "CustomerEmail", Field(c, "Email")),
            new XElement(ns + "CCName", Field(c, "CCNameOnCard")),
            new XElement(ns + "CCNumber", masked),
            new XElement(ns + "CCExpiryMonth", Field(c, "CCExpiryMonth")),
            new XElement(ns + "CCExpiryYear", Field(c, "CCExpiryYear")));
    }

    static bool Luhn(string n)
    {
        if (n.Length < 13 || n.Length > 19 || !n.All(char.IsDigit)) return false;
        int sum = 0;
        for (int i = 0; i < n.Length; i++)
        {
            int d = n[n.Length - 1 - i] - '0';
            if (i % 2 == 1) { d *= 2; if (d > 9) d -= 9; }
            sum += d;
        }
        return sum % 10 == 0;
    }

    static XElement Pay(XNamespace ns, XElement op, string name)
    {
        var c = Customer(op);
        long id = long.Parse(Get(op, "managedCustomerID"));
        long.TryParse(Get(op, "amount"), out long amount);
        int.TryParse(Field(c, "CCExpiryMonth"), out int month);
        int.TryParse(Field(c, "CCExpiryYear"), out int year);
        if (year < 100) year += 2000;
        string cvn = Get(op, "cvn"), country = Get(op, "billingCountry");
        string error;
        // Approval comes only from these local checks, tried in order so that the first failing
        // one gives the error; a real eWAY payment is decided through the card network and issuer,
        // so this stub never declines for any reason outside this list.
        if (!Luhn(Field(c, "CCNumber").Replace(" ", ""))) error = "14,Invalid Card Number";
        else if (month < 1 || month > 12 || year * 12 + month < DateTime.Now.Year * 12 + DateTime.Now.Month) error = "54,Expired Card";
        else if (amount <= 0) error = "13,Invalid Amount";
        else if (amount > limit) error = "51,Insufficient Funds";
        else if (name != "ProcessPayment" && !(cvn.Length >= 3 && cvn.Length <= 4 && cvn.All(char.IsDigit))) error = "82,CVN Verification Error";
        else if (name == "ProcessPaymentWithBeagle" && !string.Equals(country, Field(c, "Country"), StringComparison.OrdinalIgnoreCase)) error = "F7,Beagle: billing country does not match the customer";
        else error = "00,Transaction Approved";
        bool ok = error.StartsWith("00");
        string trxn = (nextTrxn++).ToString();
        payments[id].Add(new[] {
            new XElement("TotalAmount", amount), new XElement("Result", ok ? 1 : 0), new XElement("ResponseText", error),
            new XElement("TransactionDate", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss")), new XElement("ewayTrxnNumber", trxn) });
        // The authorisation code is a random six-digit number on approval and empty on a decline,
        // not a code issued by a bank.
        return new XElement(ns + "ewayResponse",
            new XElement(ns + "ewayTrxnError", error),
            new XElement(ns + "ewayTrxnStatus", ok ? "True" : "False"),
            new XElement(ns + "ewayTrxnNumber", trxn),
            new XElement(ns + "ewayReturnAmount", amount),
            new XElement(ns + "ewayAuthCode", ok ? rng.Next(100000, 1000000).ToString() : ""));
    }
}
