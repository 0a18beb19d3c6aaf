/*
 * Recognises and evaluates typed arithmetic such as 123+456. IsExpression decides whether text
 * should be calculated, and TryEval normalises separators and operator symbols before running a
 * recursive-descent parser: Expr handles + and -, Term handles * and /, and Factor handles
 * numbers, unary minus and brackets, all advancing one shared position p.
 */
using System;
using System.Globalization;

namespace Zenretra.Core
{
    /// <summary>Calculator helpers (the easy calc window + the “123+456” tricks).</summary>
    public static class Calc
    {
        /// <summary>True when the text should be answered as an expression ("123+456", "(12+3)*4").</summary>
        public static bool IsExpression(string s)
        {
            if (string.IsNullOrEmpty(s)) return false;
            s = s.Trim();
            for (int i = 1; i < s.Length; i++)            // a leading sign alone is not an expression
                if ("+-*/xX×÷(".IndexOf(s[i]) >= 0) return true;
            // Otherwise only a leading bracket counts, so "(5" is an expression and "-5" or "12"
            // is not.
            return s.StartsWith("(");
        }

        /// <summary>Evaluate + - * / ( ) on plain numbers.  Returns false on anything unsafe
        /// (no identifiers, no letters - this is for typed "123+456", NOT matrix/variables).</summary>
        public static bool TryEval(string text, out double value)
        {
            value = 0;
            if (text == null) return false;
            // Commas are dropped as thousands separators, so "1,234+1" gives 1235; x and X become
            // multiplication.
            string s = text.Replace(",", "").Replace(" ", "")
                .Replace("×", "*").Replace("x", "*").Replace("X", "*").Replace("÷", "/");
            // The 120-character cap and the depth check in Expr bound the recursion.
            if (s.Length == 0 || s.Length > 120) return false;
            foreach (char c in s) if ("0123456789.+-*/()".IndexOf(c) < 0) return false;
            int p = 0;
            try
            {
                double v = Expr(s, ref p, 0);
                // Text left unconsumed, as in "2)", rejects the whole input.
                if (p != s.Length || double.IsNaN(v) || double.IsInfinity(v)) return false;
                // Rounded to 6 decimals, so 0.1+0.2 returns 0.3.
                value = Math.Round(v, 6);
                return true;
            }
            catch { return false; }
        }

        private static double Expr(string s, ref int p, int depth)
        {
            // More than 20 nested brackets throws, which TryEval turns into false.
            if (depth > 20) throw new FormatException();
            double v = Term(s, ref p, depth);
            while (p < s.Length && (s[p] == '+' || s[p] == '-'))
            {
                char op = s[p++];
                double t = Term(s, ref p, depth);
                v = op == '+' ? v + t : v - t;
            }
            return v;
        }
        private static double Term(string s, ref int p, int depth)
        {
            double v = Factor(s, ref p, depth);
            while (p < s.Length && (s[p] == '*' || s[p] == '/'))
            {
                char op = s[p++];
                double t = Factor(s, ref p, depth);
                // Division by zero throws instead of yielding infinity; TryEval catches it.
                if (op == '/' && t == 0) throw new DivideByZeroException();
                v = op == '*' ? v * t : v / t;
            }
            return v;
        }
        private static double Factor(string s, ref int p, int depth)
        {
            if (p >= s.Length) throw new FormatException();
            // Unary minus recurses, so "--5" evaluates to 5.
            if (s[p] == '-') { p++; return -Factor(s, ref p, depth); }
            if (s[p] == '(')
            {
                p++;
                double v = Expr(s, ref p, depth + 1);
                if (p >= s.Length || s[p] != ')') throw new FormatException();
                p++;
                return v;
            }
            int start = p;
            while (p < s.Length && (char.IsDigit(s[p]) || s[p] == '.')) p++;
            if (start == p) throw new FormatException();
            // A malformed number such as "1.2.3" throws here and TryEval returns false.
            return double.Parse(s.Substring(start, p - start), NumberStyles.Float, CultureInfo.InvariantCulture);
        }
    }

}
