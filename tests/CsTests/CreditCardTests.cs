/*
 * Tests of the card model built four ways (typed details, a stored Pcp record, a patient's
 * off-program card, magnetic stripe data) and of CardReader, which builds a card from keystrokes.
 * The tests pin down number cleaning, card-type detection, the Luhn and digit-count checks, expiry
 * parsing and expiry dates, CVN length, and the exact error strings. The Pcp and Patient tests
 * save rows first, then build a card from their IDs, so they need the database running.
 */
using System;
using System.Configuration;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using CreditCard;
using DAL.Models;
using Xunit;
using Card = CreditCard.CreditCard;

// Tests of CreditCard and the rules they rest on. The Pcp tests use the database (scripts/services.sh).
public class CreditCardTests
{
    const string Visa = "4111111111111111";
    const string Stripe = "B4111111111111111^DOE/JOHN.MR^49121010000000000000?;4111111111111111=49121010000000000000?";

    // Stored the way Encryption.TripleDesDecode reads it: base64 of IV + 3DES/CBC ciphertext, key from CardKey.
    static string Encrypt(string text)
    {
        // TripleDES.Create defaults to CBC with PKCS7 padding and a random IV, which is read from
        // des.IV after the encryptor is made and stored in front of the ciphertext.
        using (var des = TripleDES.Create())
        {
            // The CardKey setting must decode to a valid 3DES key length (16 or 24 bytes), or the
            // setter throws.
            des.Key = Convert.FromBase64String(ConfigurationManager.AppSettings["CardKey"]);
            var bytes = Encoding.UTF8.GetBytes(text);
            var cipher = des.CreateEncryptor().TransformFinalBlock(bytes, 0, bytes.Length);
            return Convert.ToBase64String(des.IV.Concat(cipher).ToArray());
        }
    }

    [Fact]
    public void CardFromDetailsIsValid()
    {
        var card = new Card("John Doe", Visa, 12, 49);
        Assert.Empty(card.Errors);
        Assert.Equal(Card.CardTypes.Visa, card.CardType);
        Assert.Equal("1111", card.Last4);
        Assert.Equal("12/2049", card.ExpiryDateString);
        // Spaces typed in the number are expected to be removed, so the spaced form gives the same
        // CardNumber as the plain one.
        Assert.Equal(Visa, new Card("John Doe", "4111 1111 1111 1111", 12, 49).CardNumber);
    }

    [Fact]
    public void CardFromPcpDecodesTheStoredNumber()
    {
        var pcp = new Pcp { CreditCardName = "Jane Roe", CreditCardNumber = Encrypt("5555555555554444"), CreditCardExpiryMonth = "03", CreditCardExpiryYear = 2049 };
        pcp.Save();
        // Guid.Empty is passed as the patient ID, so the card has to come from the saved Pcp row
        // alone.
        var card = new Card(pcp.PatientsCareProgramID, Guid.Empty);
        Assert.Empty(card.Errors);
        Assert.Equal("5555555555554444", card.CardNumber);
        Assert.Equal(Card.CardTypes.MasterCard, card.CardType);
        // The stored month text "03" is expected to parse to 3.
        Assert.Equal(3, card.ExpiryMonth);
    }

    [Fact]
    public void EmptyPcpIdTakesThePatientsOffProgramCard()
    {
        // The expiry is given in another form here: the month as a name ("Nov") and the year as
        // two digits (49). The test expects these to become 11/2049.
        var patient = new Patient { FirstName = "Ann", LastName = "Lee", OffProgramCreditCardName = "Ann Lee", OffProgramCreditCardNumber = "378282246310005", OffProgramCreditCardExpiryMonth = "Nov", OffProgramCreditCardExpiryYear = 49 };
        patient.Save();
        var card = new Card(Guid.Empty, patient.PatientID);
        Assert.Empty(card.Errors);
        Assert.Equal(Card.CardTypes.Amex, card.CardType);
        Assert.Equal("11/2049", card.ExpiryDateString);
        // A Pcp ID with no saved record is expected to throw, not to fall back to the patient's
        // card.
        Assert.Throws<Exception>(() => new Card(Guid.NewGuid(), patient.PatientID));
    }

    [Fact]
    public void CardFromStripeData()
    {
        // Track 1 holds NUMBER^SURNAME/GIVEN.TITLE^YYMM. The test expects "DOE/JOHN.MR" to become
        // "MR JOHN DOE" and "4912" to become 12/2049.
        var card = new Card(Stripe);
        Assert.Empty(card.Errors);
        Assert.Equal("MR JOHN DOE", card.CardName);
        Assert.Equal(Visa, card.CardNumber);
        Assert.Equal("12/2049", card.ExpiryDateString);
    }

    [Fact]
    public void CardReaderTurnsASwipeIntoACard()
    {
        var reader = new CardReader(null);
        bool started = false;
        var done = new ManualResetEventSlim();
        reader.CardReadingStarted += () => started = true;
        reader.CardReadingComplete += done.Set;
        // A key pressed before the '%' start sentinel is not part of a swipe, so it is refused.
        // Every character from '%' through the closing carriage return is expected to be accepted.
        Assert.False(reader.ParseKeyPress('x'));
        foreach (var c in "%" + Stripe + "\r")
            Assert.True(reader.ParseKeyPress(c));
        Assert.True(started);
        // Completion may be signalled after ParseKeyPress returns, so the test waits up to five
        // seconds instead of checking at once.
        Assert.True(done.Wait(5000));
        Assert.Equal(Visa, reader.CreditCard.CardNumber);
        Assert.Empty(reader.CreditCard.Errors);
    }

    [Theory]
    [InlineData("5105105105105100", Card.CardTypes.MasterCard)]
    [InlineData("371449635398431", Card.CardTypes.Amex)]
    [InlineData("6011111111111117", Card.CardTypes.Discover)]
    [InlineData("30569309025904", Card.CardTypes.Unknown)]
    public void CardTypeComesFromTheNumber(string number, Card.CardTypes type)
    {
        Assert.Equal(type, new Card("John Doe", number, 1, 2049).CardType);
    }

    [Fact]
    public void NumberFailingLuhnIsRefused()
    {
        Assert.Equal(new[] { "Card number invalid (fails Luhn test)" }, new Card("John Doe", "4111111111111112", 1, 2049).Errors);
    }

    [Theory]
    [InlineData("411111111111111")]
    [InlineData("")]
    public void WrongDigitCountsAreRefused(string number)
    {
        var errors = new Card("John Doe", number, 1, 2049).Errors;
        // A 15-digit number with a Visa prefix gets exactly one error. An empty number gets only
        // the empty error, not a digit-count error as well.
        Assert.Equal(number == "" ? "Card number is empty" : "Card number has incorrect number of digits", Assert.Single(errors));
    }

    [Fact]
    public void ExpiryRules()
    {
        // A month outside 1–12 is expected to throw, not to be recorded as a validation error.
        Assert.Throws<Exception>(() => new Card("John Doe", Visa, 13, 2049));
        var card = new Card("John Doe", Visa, 1, 2049);
        card.SetExpiryYear("31");
        Assert.Equal(2031, card.ExpiryYear);
        // A card is expired once its month has passed. One that expires this month is still valid,
        // as the next line checks.
        Assert.Contains("Card is expired", new Card("John Doe", Visa, DateTime.Now.AddMonths(-1).Month, DateTime.Now.AddMonths(-1).Year).Errors);
        Assert.Empty(new Card("John Doe", Visa, DateTime.Now.Month, DateTime.Now.Year).Errors);
    }

    [Fact]
    public void ShortNameIsRefused()
    {
        Assert.Equal(new[] { "Card name is invalid" }, new Card("Jo", Visa, 1, 2049).Errors);
    }

    [Theory]
    [InlineData("371449635398431", "1234", true)]
    [InlineData("371449635398431", "123", false)]
    [InlineData(Visa, "123", true)]
    [InlineData(Visa, "1234", false)]
    public void CvnLengthDependsOnCardType(string number, string cvn, bool valid)
    {
        // The CVN is checked only when ValidateCardCvn is called. Amex takes four digits and Visa
        // takes three.
        var card = new Card("John Doe", number, 1, 2049) { Cvn = cvn };
        card.ValidateCardCvn();
        Assert.Equal(valid, card.Errors.Count == 0);
    }

    [Theory]
    [InlineData("B4111111111111111^DOE/JOHN^4912?", "Stripe data incomplete")]
    [InlineData("B4111111111111111?;4111111111111111=4912?", "Track 1 missing required data")]
    [InlineData("B4111111111111111^DOE/JOHN^4912?;4111111111111111?", "Track 2 missing required data")]
    [InlineData("B4111111111111111^DOE/JOHN^4912?;4111111111111111=4?", "Invalid card read")]
    public void StripeDataWithMissingTracksIsRefused(string stripe, string error)
    {
        // Each malformed stripe is expected to give exactly one error, naming the missing track or
        // field.
        Assert.Equal(new[] { error }, new Card(stripe).Errors);
    }
}
