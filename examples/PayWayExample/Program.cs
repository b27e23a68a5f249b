// Sends one card request through the PayWay client and prints the parsed response.
// Usage: PayWayExample.exe "<init parameters>" "<request parameters>" (both form-encoded)
using System;
using System.Collections;
using Fendador.PayWay;

class Program
{
    static void Main(string[] args)
    {
        var api = new PayWayAPI();
        api.Initialise(args[0]);
        var response = api.ParseResponseParameters(api.ProcessCreditCard(args[1]));
        foreach (DictionaryEntry e in response)
            Console.WriteLine(e.Key + " = " + e.Value);
    }
}
