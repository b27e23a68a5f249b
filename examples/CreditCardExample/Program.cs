using System;
using Card = CreditCard.CreditCard;

// Validates the card given on the command line, then parses a magnetic-stripe string (as a reader sends it).
// Usage: CreditCardExample NAME NUMBER MONTH YEAR [CVN] [STRIPE]
class Program
{
    static void Show(string what, Func<Card> make, string cvn = null)
    {
        try
        {
            var card = make();
            if (cvn != null) { card.Cvn = cvn; card.ValidateCardCvn(); }
            Console.WriteLine($"{what}: {(card.CardNumber == null ? "no number" : card.CardType + " ending " + card.Last4)}, name '{card.CardName}', expires {card.ExpiryDateString}");
            Console.WriteLine(card.Errors.Count == 0 ? "  valid" : "  errors: " + string.Join("; ", card.Errors));
        }
        catch (Exception ex)
        {
            Console.WriteLine($"{what}: refused: {ex.Message}");
        }
    }

    static int Main(string[] args)
    {
        if (args.Length < 4)
        {
            Console.WriteLine("usage: CreditCardExample NAME NUMBER MONTH YEAR [CVN] [STRIPE]");
            return 1;
        }
        Show("card", () => new Card(args[0], args[1], int.Parse(args[2]), int.Parse(args[3])), args.Length > 4 ? args[4] : null);
        var stripe = args.Length > 5 ? args[5] : "%B4111111111111111^DOE/JOHN^49121010000000000000?;4111111111111111=49121010000000000000?";
        Show("stripe", () => new Card(stripe));
        return 0;
    }
}
