namespace Zenretra.Reports
{
    // Rajzutasítások: Fill = szürke/szín kitöltés, Line = keret (Size=vonalvastagság), Text = szöveg.
    // Texts(Align): 0 = bal, 1 = jobb, 2 = közép.
    public enum OpType { Fill, Line, Text }
}
