/*
 * One line of the notification bell: a cheque, expiry, debtor or reminder that needs attention.
 * MainForm.OpenNotice opens a page by Kind; for "Debtor" RefId is the party id.
 */
namespace Zenretra.Core
{
    public class Notice
    {
        /// <summary>
        /// 0 info, 1 warning, 2 danger. Level 1 and above count as urgent.
        /// </summary>
        public int Level;
        public string Title;
        public string Detail;
        /// <summary>
        /// "Cheque", "Expiry", "Debtor" or "Reminder".
        /// </summary>
        public string Kind;
        public long RefId;
    }
}
