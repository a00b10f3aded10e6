using System;

namespace Elnerex.Shell
{
    /// <summary>
    /// The shell's string comparison: digits compare as numbers, so "Prop2" comes before "Prop10".
    /// Written in managed code, as shlwapi is not there on every platform the add-in runs on.
    /// </summary>
    internal static class WinShellApi
    {
        internal static int StrCmpLogicalW(string x, string y)
        {
            x = x ?? string.Empty;
            y = y ?? string.Empty;
            int i = 0, j = 0;
            while (i < x.Length && j < y.Length)
            {
                if (char.IsDigit(x[i]) && char.IsDigit(y[j]))
                {
                    int si = i, sj = j;
                    while (i < x.Length && char.IsDigit(x[i])) ++i;
                    while (j < y.Length && char.IsDigit(y[j])) ++j;
                    string nx = x.Substring(si, i - si).TrimStart('0'), ny = y.Substring(sj, j - sj).TrimStart('0');
                    int res = nx.Length != ny.Length ? nx.Length - ny.Length : string.CompareOrdinal(nx, ny);
                    if (res != 0)
                        return Math.Sign(res);
                }
                else
                {
                    int res = string.Compare(x[i].ToString(), y[j].ToString(), StringComparison.CurrentCultureIgnoreCase);
                    if (res != 0)
                        return res;
                    ++i;
                    ++j;
                }
            }
            return Math.Sign((x.Length - i) - (y.Length - j));
        }
    }
}
