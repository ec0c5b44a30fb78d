// Stand-in for the SIX.TimApi card terminal SDK, which no registry serves: only the types and
// members that CYDENEX calls, plus what Terminal.cs needs to compute its answers.
using System;
using SIX.TimApi.Constants;

namespace SIX.TimApi.Constants
{
    public enum TransactionType { Purchase, Reversal, Credit }

    public enum Cvm { None, Pin, Signature, PinSignature }

    public enum ResultCode { Ok, ApiNotLoggedIn, ApiNotActivated, ApiNoTransactionToCommit, SixmlUnknownReferenceNumber }

    public enum SettingType { Language }
}

namespace SIX.TimApi
{
    public class TerminalSettings
    {
        public bool AutoCommit { get; set; }
        public bool AutoLogin { get; set; }
        public bool AutoConnect { get; set; }
    }

    public class Amount
    {
        public Amount(int value, string currency)
        {
            Value = value;
            Currency = currency;
        }

        /// <summary>In minor units: 1250 is 12.50.</summary>
        public int Value { get; }
        public string Currency { get; }

        public override string ToString()
        {
            return (Value / 100m).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture) + " " + Currency;
        }
    }

    public class Setting
    {
        public Setting(SettingType type, string value)
        {
            Type = type;
            Value = value;
        }

        public SettingType Type { get; }
        public string Value { get; }
    }

    /// <summary>
    /// Brand is empty in this stub, unlike the TimApi class, which carries the brand's data.
    /// </summary>
    public class Brand
    {
    }

    /// <summary>
    /// ConfigData is empty in this stub, unlike the TimApi class, which carries the terminal's
    /// configuration.
    /// </summary>
    public class ConfigData
    {
    }

    public class PrintData
    {
        public string MerchantReceipt { get; set; }
        public string CardholderReceipt { get; set; }
    }

    public class ActivateResponse
    {
        public PrintData PrintData { get; set; }
    }

    public class DeactivateResponse
    {
        public PrintData PrintData { get; set; }
    }

    public class BalanceResponse
    {
        public PrintData PrintData { get; set; }
    }

    public class TransactionResponse
    {
        public PrintData PrintData { get; set; }
        public TransactionInformation TransactionInformation { get; set; }
        public CardData CardData { get; set; }
    }

    public class TransactionInformation
    {
        public string TransRef { get; set; }
        public string TransSeq { get; set; }
        public string SixTrxRefNum { get; set; }
        public Cvm Cvm { get; set; }
    }

    public class CardData
    {
        public string BrandName { get; set; }
        public string TenderName { get; set; }
        public string Aid { get; set; }
        /// <summary>Stand-in only: a credit card is verified by signature, a debit card by PIN.</summary>
        public bool Credit { get; set; }
    }

    public class TransactionData
    {
        public string TransSeq { get; set; }
    }

    public class TimException : Exception
    {
        public TimException(ResultCode resultCode, string errorMessage) : base(errorMessage)
        {
            ResultCode = resultCode;
            ErrorMessage = errorMessage;
        }

        public ResultCode ResultCode { get; }
        public string ErrorMessage { get; }
        public object AdditionalErrorInfo { get; set; } = "";
    }
}
