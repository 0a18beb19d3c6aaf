/*
 * Enumerates report column kinds, drawing operation types and row kinds.
 */
using System.Windows.Forms;

namespace Zenretra.Reports
{
    public enum ColKind { Text, Number, Qty, Date, Money = Number }
    public enum OpType { Text, Line, Fill, Rect }
    public enum RowKind { Normal, Subtotal, Total, Heading, Alert }

}
