using Fendador.PayWay;
using Xunit;

public class PayWayTests
{
    [Fact]
    public void ProcessCreditCardBeforeInitialiseAnswersQA()
    {
        var api = new PayWayAPI();
        var res = api.ParseResponseParameters(api.ProcessCreditCard("customer.orderNumber=1"));
        Assert.Equal("QA", res["response.responseCode"]);
    }
}
