/*
 * Holds one cheque's number, date, bank name and optional deposit bank id.
 */
using System;

namespace Zenretra.Core
{
    public class ChequeDetail
    {
        public string No = "";
        public DateTime Date = DateTime.Today;
        public string BankName = "";
        public long? DepositBankId;
    }

}
