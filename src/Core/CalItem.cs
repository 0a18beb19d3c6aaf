/*
 * One entry on the Calendar page: a reminder, a cheque date, the end of a cheque's validity or a
 * batch expiry, on one AD date. RefId is a reminder id only when Kind is one of
 * ReminderService.Kinds; for cheques it is the cheque id and for expiries the product id.
 */
using System;

namespace Zenretra.Core
{
    public class CalItem
    {
        public DateTime Date;
        /// <summary>
        /// "To Receive", "To Pay", "Note", "Cheque In", "Cheque Out", "Cheque Expiry" or "Expiry".
        /// </summary>
        public string Kind;
        public long RefId;
        /// <summary>
        /// A reminder marked done, or a cheque that is no longer Pending.
        /// </summary>
        public bool Done;
        public string Text;
        public double Amount;
    }
}
