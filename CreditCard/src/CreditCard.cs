/*
 * Holds one payment card's name, number and expiry, and optionally a CVN. A card can be filled
 * from explicit values, from a stored Pcp record (passed in or looked up by id), or from raw
 * magnetic stripe text. Validation problems are collected as text in Errors instead of being
 * thrown. Each constructor normalizes its input through the Set methods or ProcessCardData and
 * then calls ValidateAllCardDetails. That checks the number against a prefix-and-length regex and
 * the Luhn checksum, the expiry against the current month, and the name's length. CardType, Last4
 * and ExpiryDateString are filled as side effects of validation, while the month, year and number
 * setters can still throw on malformed input.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;
using DAL;
using DAL.Models;
using Encryption;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace CreditCard
{
    public class CreditCard
    {
        public enum CardTypes
        {
            Unknown,
            Visa,
            MasterCard,
            Discover,
            Amex,
            Switch,
            Solo
        }
        /*
         * Full Private/Public declaration
         */

        // Properties
        private string _CardName;
        private string _RawCardNumber;
        private string _CardNumber;
        private int _ExpiryMonth;
        private int _ExpiryYear;
        private string _Cvn;
        /// <summary>
        /// Created lazily by AddError if null; validation never clears it, so validating again
        /// appends duplicate messages.
        /// </summary>
        private List<string> _Errors;
        /// <summary>
        /// Unknown also means "not yet computed", so the CardType getter recomputes for as long as
        /// the type stays Unknown.
        /// </summary>
        private CardTypes _cardType;
        private string _Last4;
        private string _ExpiryDateString;
        private Pcp _Pcp;
        private Patient _Patient;

        // Constructors

        public CreditCard(string cardName, string cardNumber, int expiryMonth, int expiryYear)
        {
            Errors = new List<string>();

            SetCardName(cardName);
            SetCardNumber(cardNumber);
            SetExpiryMonth(expiryMonth);
            SetExpiryYear(expiryYear);

            ValidateAllCardDetails();
        }

        public CreditCard(Pcp pcp)
        {
            Pcp = pcp;
            InitFromPcp(pcp);
        }

        public CreditCard(Guid pcpId, Guid patientId)
        { // PCP ID will be zero if card is for off program payments
            Patient = Patient.GetOneById(patientId);
            if (pcpId == Guid.Empty)
                Pcp = Patient.OffProgramPcp();
            else
            {
                Pcp pcp = Pcp.GetOneById(pcpId);
                if (pcp == null)
                    throw new Exception("Invalid PatientsCareProgramID");

                Pcp = pcp;
            }

            InitFromPcp(Pcp);
        }

        /// <summary>
        /// Shared by both Pcp constructors; starts a fresh Errors list, then runs the Pcp's stored
        /// values through the same setters as the explicit constructor.
        /// </summary>
        private void InitFromPcp(Pcp pcp)
        {
            Errors = new List<string>();
            SetCardName(pcp.CreditCardName);
            SetCardNumber(pcp.CreditCardNumber);
            SetExpiryMonth(pcp.CreditCardExpiryMonth);
            SetExpiryYear(pcp.CreditCardExpiryYear);

            ValidateAllCardDetails();
        }

        public CreditCard(string stripeData)
        {
            Errors = new List<string>();

            ProcessCardData(stripeData);

            // Validation runs only when the stripe parsed cleanly, so a bad read reports just the
            // parse error.
            if (Errors == null || Errors.Count == 0)
                ValidateAllCardDetails();
        }

        public CardTypes CardType
        {
            get
            {
                // Computed from CardNumber on first read; a value other than Unknown that was set
                // directly is returned unchanged.
                if (_cardType == CardTypes.Unknown)
                    GetCardType();

                return _cardType;
            }
            set
            {
                _cardType = value;
            }
        }

        public string CardName
        {
            get => _CardName;
            set => _CardName = value;
        }

        public string RawCardNumber
        {
            get => _RawCardNumber;
            set => _RawCardNumber = value;
        }

        public string CardNumber
        {
            get => _CardNumber;
            set => _CardNumber = value;
        }

        public int ExpiryMonth
        {
            get => _ExpiryMonth;
            set => _ExpiryMonth = value;
        }

        public int ExpiryYear
        {
            get => _ExpiryYear;
            set => _ExpiryYear = value;
        }

        public string Cvn
        {
            get => _Cvn;
            set => _Cvn = value;
        }

        public List<string> Errors
        {
            get => _Errors;
            set => _Errors = value;
        }

        public string Last4
        {
            get => _Last4;
            set => _Last4 = value;
        }

        public string ExpiryDateString
        {
            get => _ExpiryDateString;
            set => _ExpiryDateString = value;
        }

        public Pcp Pcp
        {
            get => _Pcp;
            set => _Pcp = value;
        }

        public Patient Patient
        {
            get => _Patient;
            set => _Patient = value;
        }

        public void SetCardName(string cn)
        {
            CardName = StringProcessing.ToLettersAndNumbers(cn, true);
        }

        public void SetCardNumber(string cn)
        {
            RawCardNumber = cn;

            if (cn is null)
            {
                CardNumber = null;
                return;
            }

            // A value longer than 16 characters that contains anything other than digits,
            // whitespace or hyphens is treated as ciphertext and decoded; a plain "4111 1111 1111
            // 1111" is 19 characters but holds only digits and spaces, so it skips decoding.
            string s = RawCardNumber.Length > 16 && Regex.IsMatch(RawCardNumber, @"[^\d\s-]") ? Encryption.Encryption.TripleDesDecode(RawCardNumber) : RawCardNumber;
            CardNumber = StringProcessing.ToDigitsOnly(s);
        }

        public void SetExpiryMonth(object month)
        {
            // Null stores 0 without throwing; ValidateCardExpiry later reports it as an invalid
            // month.
            if (month == null)
            {
                ExpiryMonth = 0;
                return;
            }

            if (month is int)
            {
                ExpiryMonth = (int)month;
            }
            else
            {
                // Values that are not int are parsed as text: "3", "03", "Mar" and "March" all
                // give 3, and text matching none of these formats makes ParseExact throw
                // FormatException.
                string monStr = month.ToString();
                string[] formats = { "M", "MM", "MMM", "MMMM" };
                DateTime t = DateTime.ParseExact(s: monStr, formats: formats, provider: CultureInfo.InvariantCulture, style: DateTimeStyles.None);
                ExpiryMonth = t.Month;
            }

            // Only an int outside 1-12 can reach this throw, since a parsed month is always in
            // range.
            if (ExpiryMonth < 1 || ExpiryMonth > 12)
            {
                throw new Exception("Expiry month must be between 1 and 12.");
            }
        }

        public void SetExpiryYear(object year)
        {
            if (year == null)
            {
                ExpiryYear = 0;
                return;
            }

            if (year is int)
            {
                ExpiryYear = (int)year;
            }
            else
            {
                string yearStr = year.ToString();
                string[] formats = { "yy", "yyyy" };
                DateTime t = DateTime.ParseExact(s: yearStr, formats: formats, provider: CultureInfo.InvariantCulture, style: DateTimeStyles.None);
                // Two-digit text keeps only the last two digits of the parsed year, so "25" is
                // stored as 25 until the step below; four-digit text keeps the full year.
                ExpiryYear = yearStr.Length > 2 ? t.Year : t.Year % 100;
            }


            // Any year from 1 to 99, whether int or parsed, is read as 20xx, so 25 becomes 2025; 0
            // and four-digit years are left unchanged.
            if (ExpiryYear < 100 && ExpiryYear > 0)
                ExpiryYear += 2000;
        }

        private void ProcessCardData(string stripeData)
        {
            try
            {
                // Track 1 is the text before the first ';' and track 2 the text after it; anything
                // after a second ';' is ignored.
                var parts = stripeData.Split(';');
                if (parts.Length < 2)
                {
                    AddError("Stripe data incomplete");
                    return;
                }

                // Track 1 needs at least three '^' fields, and the second of them is the
                // cardholder name.
                var track1 = GetTrackPartsFromTrack(parts[0], "^");
                if (track1.Length < 3)
                {
                    AddError("Track 1 missing required data");
                    return;
                }

                var track2 = GetTrackPartsFromTrack(parts[1], "=");
                if (track2.Length < 2)
                {
                    AddError("Track 2 missing required data");
                    return;
                }

                // The number is stored directly, bypassing SetCardNumber, so RawCardNumber stays
                // unset; ValidateCardNumber strips non-digits later.
                CardNumber = track2[0];
                CardName = NameFieldToName(track1[1]);
                // The track 2 field after '=' starts with the year and then the month, so
                // "2512..." gives ExpiryYear 2025 and ExpiryMonth 12.
                ExpiryYear = Conversions.ToInteger(track2[1].Substring(0, 2)) + 2000;
                ExpiryMonth = Conversions.ToInteger(track2[1].Substring(2, 2));
            }
            catch (Exception ex)
            {
                // Any failure in parsing, such as a field after '=' shorter than four characters
                // or a non-numeric year or month, becomes the single error "Invalid card read";
                // the ProjectData calls set and then clear the Visual Basic runtime error state.
                ProjectData.SetProjectError(ex);

                AddError("Invalid card read");

                ProjectData.ClearProjectError();
            }
        }

        private string[] GetTrackPartsFromTrack(string track, string separator)
        {
            var parts = track.Split(Conversions.ToChar(separator));

            for (int i = 0; i <= parts.Length - 1; i++)
            {
                parts[i] = parts[i].Trim();
                if (parts[i].Contains("?"))
                {
                    parts[i] = parts[i].Remove(parts[i].IndexOf("?", StringComparison.Ordinal), 1);
                }
            }

            return parts;
        }

        private string NameFieldToName(string nameField)
        {
            // Both builders prepend, so order is reversed at both levels: "DOE/JOHN" gives "JOHN
            // DOE", and "DOE/JOHN.MR" gives "MR JOHN DOE" because the '.' parts are reversed as
            // well.
            var nameBuilder = new System.Text.StringBuilder(" ");
            string[] nameParts = nameField.Split(new[]{'.'});
            foreach (string part in nameParts)
            {
                var nestedNameBuilder = new System.Text.StringBuilder(" ");
                string[] nestedNameParts = part.Split('/');
                foreach (string nestedPart in nestedNameParts)
                    nestedNameBuilder.Insert(0, $"{nestedPart.Trim()} ");

                nameBuilder.Insert(0, $"{nestedNameBuilder.ToString().Trim()} ");
            }

            return nameBuilder.ToString().Trim();
        }



        /// <summary>
        /// Runs the number, expiry and name checks in that order, each appending to Errors; the CVN
        /// check runs only on request, and no constructor sets Cvn.
        /// </summary>
        public void ValidateAllCardDetails(bool validateCvn = false)
        {
            ValidateCardNumber();
            ValidateCardExpiry();
            ValidateCardName();
            if (validateCvn)
                ValidateCardCvn();
        }

        public void ValidateCardExpiry()
        {
            // Cleared first, so it stays null whenever the month or year is rejected.
            ExpiryDateString = null;
            bool shouldExit = false;

            if (ExpiryMonth <= 0 || ExpiryMonth > 12)
            {
                AddError("Expiry month invalid");
                shouldExit = true;
            }

            // Catches the 0 stored for a null year; both checks run, so a bad month and a bad year
            // produce two errors.
            if (ExpiryYear < 1980)
            {
                AddError("Expiry year is invalid");
                shouldExit = true;
            }

            if (shouldExit)
                return;

            try
            {
                // The month is padded, so 3 and 2026 give "03/2026"; the string is set even when
                // the card turns out to be expired.
                ExpiryDateString = $"{ExpiryMonth:D2}/{ExpiryYear}";

                // A card stays valid through the last day of its expiry month: 12/2024 gives
                // expiryEnd 1 Jan 2025 and counts as expired from that moment. A year above 9999
                // makes this constructor throw, and the catch reports it as "Invalid expiry date".
                var expiryDate = new DateTime(ExpiryYear, ExpiryMonth, 1);
                DateTime expiryEnd = expiryDate.AddMonths(1);

                if (DateTime.Compare(expiryEnd, DateAndTime.Now) < 0)
                    AddError("Card is expired");
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);

                AddError("Invalid expiry date");

                ProjectData.ClearProjectError();
            }
        }

        public void ValidateCardName()
        {
            if (string.IsNullOrWhiteSpace(CardName) || CardName.Length < 3)
                AddError("Card name is invalid");
        }

        public void ValidateCardCvn()
        {
            // From https://www.regxlib.com/REDetails.aspx?regexp_id=615
            Regex re;
            // Reading CardType can trigger detection from CardNumber; Amex expects four digits,
            // and every other type, including Unknown, expects three.
            switch (CardType)
            {
                case CardTypes.Amex:
                    re = new Regex(@"^[0-9]{4}$");
                    break;
                default:
                    re = new Regex(@"^[0-9]{3}$");
                    break;
            }

            if(!re.IsMatch(Cvn))
                AddError("CVN invalid");
        }

        public void ValidateCardNumber()
        {
            if (string.IsNullOrWhiteSpace(CardNumber))
            {
                AddError("Card number is empty");
                return;
            }

            // Removes any non-digit left over from the Pcp path or the stripe, so the regex's
            // optional separator always matches empty here.
            var r = new Regex(@"[^\d]");
            CardNumber = r.Replace(CardNumber, "");

            GetCardType();

            // The named group for the detected type must have matched. Unknown has no group, and
            // Diners Club numbers match the regex but map to no CardTypes value, so both get the
            // digit-count error and skip the Luhn test.
            if (GetCardRegex().Match(CardNumber).Groups[CardType.ToString()].Success)
            {
                DoLuhnTest();
            }
            else
            {
                AddError("Card number has incorrect number of digits");
            }

            // Last4 is filled even when the number failed validation, but only when there are more
            // than four digits.
            if (CardNumber.Length > 4)
                Last4 = CardNumber.Substring(CardNumber.Length - 4, 4);
        }

        private void DoLuhnTest()
        {
            #region Luhn Algorithm
            // From http://stackoverflow.com/questions/185323/what-is-the-best-way-to-validate-a-credit-card-in-c-sharp

            var digits = new int[CardNumber.Length];

            int i = 0;
            for (; i < CardNumber.Length; i++)
                digits[i] = int.Parse(CardNumber.Substring(i, 1));

            int sum = 0;
            bool alt = false;
            // Walking from the rightmost digit, every second digit is doubled and reduced by 9 if
            // it exceeds 9; 79927398713 sums to 70, a multiple of 10, so it passes.
            for (i = digits.Length - 1; i >= 0; i--)
            {
                int cur = digits[i];
                if (alt)
                {
                    cur *= 2;
                    if (cur > 9)
                        cur -= 9;
                }

                sum += cur;
                alt = !alt;
            }

            if (sum % 10 != 0)
                AddError("Card number invalid (fails Luhn test)");
            #endregion Luhn Algorithm
        }


        // FROM: http://www.regular-expressions.info/creditcard.html
        /*
        Visa Card  ^4[0-9]{12}(?:[0-9]{3})?$ All Visa card numbers start with a 4. New cards have 16 digits. Old cards have 13.
        MasterCard  ^5[1-5][0-9]{14}$ All MasterCard numbers start with the numbers 51 through 55. All have 16 digits.
        Amex  ^3[47][0-9]{13}$ American Express card numbers start with 34 or 37 and have 15 digits.
        Diners Club ^3(?:0[0-5]|[68][0-9])[0-9]{11}$ Diners Club card numbers begin with 300 through 305, 36 or 38. All have 14 digits. There are Diners Club cards that begin with 5 and have 16 digits. These are a joint venture between Diners Club and MasterCard and should be processed like a MasterCard.
        Discover  ^6(?:011|5[0-9]{2})[0-9]{12}$ Discover card numbers begin with 6011 or 65. All have 16 digits.
        */
        // For Australia: https://my.eway.io/s/article/Regular-Card-Number-Validation
        private void GetCardType()
        {
            // The prefixes in the alternation are disjoint, so at most one named group succeeds
            // and the order of these checks does not change the result; a failed match leaves
            // every group unsuccessful, giving Unknown.
            GroupCollection cardTypes = GetCardRegex().Match(CardNumber).Groups;

            if (cardTypes[CardTypes.Amex.ToString()].Success)
            {
                CardType = CardTypes.Amex;
            }
            else if (cardTypes[CardTypes.MasterCard.ToString()].Success)
            {
                CardType = CardTypes.MasterCard;
            }
            else if (cardTypes[CardTypes.Visa.ToString()].Success)
            {
                CardType = CardTypes.Visa;
            }
            else if (cardTypes[CardTypes.Discover.ToString()].Success)
            {
                CardType = CardTypes.Discover;
            }
            else
            {
                CardType = CardTypes.Unknown;
            }
        }

        private Regex GetCardRegex()
        {
            // A four-digit prefix group is followed by an optional space or hyphen captured as
            // group 1, and the conditionals then pick the remaining length: Diners Club 6+4 (14
            // digits), Amex 6+5 (15), all others three blocks of four (16), with each block
            // separated by the same character as group 1. For example, "4111111111111111" matches
            // as Visa.
            return new Regex(@"^(?:(?<Visa>4\d{3})|(?<MasterCard>5[1-5]\d{2})|(?<Discover>6011)|(?<DinersClub>(?:3[68]\d{2})|(?:30[0-5]\d))|(?<Amex>3[47]\d{2}))([ -]?)(?(DinersClub)(?:\d{6}\1\d{4})|(?(Amex)(?:\d{6}\1\d{5})|(?:\d{4}\1\d{4}\1\d{4})))$");
        }

        private void AddError(string description)
        {
            // Recreates the list if the public setter left it null.
            if (Errors == null)
                Errors = new List<string>();

            Errors.Add(description);
        }
    }
}
