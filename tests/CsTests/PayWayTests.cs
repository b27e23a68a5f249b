using System;
using System.Collections;
using System.IO;
using Fendador.PayWay;
using Xunit;

// Tests of Fendador.PayWay: the PayWay stand-in (stubs/PayWay) is started by scripts/services.sh and writes $RUN/payway.cer.
public class PayWayTests
{
    static readonly string Run = Environment.GetEnvironmentVariable("RUN") ?? "run";
    const string Card = "customer.username=clinic&customer.password=secret&customer.merchant=TEST&customer.orderNumber=O1"
        + "&card.PAN=4111111111111111&card.CVN=123&card.expiryYear=2099&card.expiryMonth=11&card.currency=AUD"
        + "&order.amount=1500&order.type=capture&order.ECI=SSL";

    /// <summary>
    /// The GUID makes a new directory name on every call, so each api's log files are kept apart.
    /// </summary>
    static string LogDir() { return Path.Combine(Run, "payway-" + Guid.NewGuid().ToString("N")); }

    static string Params(string log, string url = "http://127.0.0.1:8401/payway/ccapi")
    {
        return "logDirectory=" + log + "&certificateFile=" + Path.Combine(Run, "payway.cer") + "&url=" + url;
    }

    static IDictionary Process(PayWayAPI api, string request)
    {
        // ProcessCreditCard returns the raw response string, which is then split into a key/value
        // dictionary.
        return api.ParseResponseParameters(api.ProcessCreditCard(request));
    }

    [Fact]
    public void InitialiseLoadsTheCertificate()
    {
        var api = new PayWayAPI();
        Assert.False(api.IsInitialised());
        api.Initialise(Params(LogDir()));
        Assert.True(api.IsInitialised());
    }

    [Fact]
    public void InitialiseRefusesIncompleteParameters()
    {
        var api = new PayWayAPI();
        var cert = "certificateFile=" + Path.Combine(Run, "payway.cer");
        // A missing required parameter is named in parentheses in the exception message.
        Assert.Contains("(logDirectory)", Assert.Throws<Exception>(() => api.Initialise(cert)).Message);
        Assert.Contains("(certificateFile)", Assert.Throws<Exception>(() => api.Initialise("logDirectory=" + LogDir())).Message);
        var timeout = Params(LogDir()) + "&socketTimeout=soon";
        Assert.Contains("'soon' is not a number", Assert.Throws<Exception>(() => api.Initialise(timeout)).Message);
        // The failed calls above are expected to leave the api uninitialised.
        Assert.False(api.IsInitialised());
    }

    [Fact]
    public void InitialiseTwiceThrows()
    {
        var api = new PayWayAPI();
        api.Initialise(Params(LogDir()));
        Assert.Contains("already been initialised", Assert.Throws<Exception>(() => api.Initialise(Params(LogDir()))).Message);
    }

    [Fact]
    public void FormatAndParseRoundTripCharactersThatNeedEncoding()
    {
        var api = new PayWayAPI();
        var request = new Hashtable { { "customer.orderNumber", "A&B=C" }, { "card.holder", "Zoë 50% + 中 /?" } };
        var formatted = api.FormatRequestParameters(request);
        // The '&' and '=' inside values must be encoded, so exactly one separator remains between
        // the two pairs.
        Assert.Equal(1, formatted.Split('&').Length - 1);
        var parsed = api.ParseResponseParameters(formatted);
        Assert.Equal(2, parsed.Count);
        foreach (DictionaryEntry e in request)
            Assert.Equal(e.Value, parsed[e.Key]);
    }

    [Fact]
    public void ProcessCreditCardApprovedByTheGateway()
    {
        var api = new PayWayAPI();
        api.Initialise(Params(LogDir()));
        var res = Process(api, Card);
        Assert.Equal("0", res["response.summaryCode"]);
        Assert.Equal("08", res["response.responseCode"]);
        Assert.False(string.IsNullOrEmpty((string)res["response.receiptNo"]));
    }

    [Fact]
    public void ProcessCreditCardBeforeInitialiseAnswersQA()
    {
        var api = new PayWayAPI();
        // Without Initialise, the call does not throw. It is expected to answer with response code
        // QA.
        var res = api.ParseResponseParameters(api.ProcessCreditCard("customer.orderNumber=1"));
        Assert.Equal("QA", res["response.responseCode"]);
    }

    [Fact]
    public void ProcessCreditCardWithTheGatewayUnreachableAnswersQI()
    {
        var api = new PayWayAPI();
        // Nothing listens on loopback port 1, so the connection fails. The expected result is
        // summary code 2 and response code QI.
        api.Initialise(Params(LogDir(), "http://127.0.0.1:1/"));
        var res = Process(api, Card);
        Assert.Equal("2", res["response.summaryCode"]);
        Assert.Equal("QI", res["response.responseCode"]);
    }

    [Fact]
    public void LogMasksCardDetailsAndPassword()
    {
        var log = LogDir();
        var api = new PayWayAPI();
        api.Initialise(Params(log));
        Process(api, Card);
        // A second, 13-digit card number shows that masking is not tied to a 16-digit length.
        Process(api, Card.Replace("4111111111111111", "4222222222222"));
        var text = File.ReadAllText(Directory.GetFiles(log, "ccapi*.log")[0]);
        // The expected masking keeps the first six and last three digits of the PAN. Other secret
        // values become one '*' per character: three for the CVN, two for the month "11", four for
        // the year, six for "secret". Each pair ends with ';'.
        foreach (var masked in new[] { "card.PAN=411111...111;", "card.CVN=***;", "card.expiryMonth=**;", "card.expiryYear=****;", "customer.password=******;" })
            Assert.Contains(masked, text);
        Assert.DoesNotContain("secret", text);
        Assert.DoesNotContain("4111111111111111", text);
        Assert.DoesNotContain("4222222222222", text);
    }
}
