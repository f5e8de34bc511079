using System;
using System.Collections.Generic;
using System.Text;

/// <summary>
/// Compares strings in natural order, so that numbers inside them sort by value.
/// </summary>
public class NaturalOrder : System.Collections.IComparer
{
    #region IComparer Members

    #region IComparer Members

    enum ChunkType
    {
        Alphanumeric = 0,
        Numeric = 1,
    }

    /// <summary>
    /// Tells whether a character belongs to the same kind of chunk (digits or non-digits) as another character.
    /// </summary>
    /// <param name="ch">Character being tested</param>
    /// <param name="otherCh">First character of the current chunk</param>
    bool InChunk(char ch, char otherCh)
    {
        ChunkType type = NaturalOrder.ChunkType.Alphanumeric;

        if (char.IsDigit(otherCh))
            type = NaturalOrder.ChunkType.Numeric;

        if ((type == NaturalOrder.ChunkType.Alphanumeric && char.IsDigit(ch)) ||
            (type == NaturalOrder.ChunkType.Numeric && !char.IsDigit(ch)))
        {
            return false;
        }

        return true;
    }

    public int Compare(object x, object y)
    {
        // Upper-casing makes the order case-insensitive, so "com2" equals "COM2". A null argument
        // throws NullReferenceException here.
        string s1 = x.ToString().ToUpper(); // toUpper will produce better results.
        string s2 = y.ToString().ToUpper();

        if (s1 == s2)
        {
            return 0;
        }
        // Empty strings sort before any non-empty string.
        if ((string.IsNullOrEmpty(s1)))
        {
            return -1;
        }
        if ((string.IsNullOrEmpty(s2)))
        {
            return 1;
        }

        // Each pass cuts one run of digits or non-digits from each string and compares the two
        // runs.
        int thisMarker = 0;
        int thatMarker = 0;

        while ((thisMarker < s1.Length) && (thatMarker < s2.Length))
        {
            char thisCh = s1[thisMarker];
            char thatCh = s2[thatMarker];

            System.Text.StringBuilder thisChunk = new System.Text.StringBuilder();
            System.Text.StringBuilder thatChunk = new System.Text.StringBuilder();

            while ((thisMarker < s1.Length) && (thisChunk.Length == 0 || InChunk(thisCh, thisChunk[0])))
            {
                thisChunk.Append(thisCh);
                thisMarker++;

                if (thisMarker < s1.Length)
                {
                    thisCh = s1[thisMarker];
                }
            }

            while ((thatMarker < s2.Length) && (thatChunk.Length == 0 || InChunk(thatCh, thatChunk[0])))
            {
                thatChunk.Append(thatCh);
                thatMarker++;

                if (thatMarker < s2.Length)
                {
                    thatCh = s2[thatMarker];
                }
            }

            int result = 0;
            // If both chunks contain numeric characters, sort them numerically 
            if (char.IsDigit(thisChunk[0]) && char.IsDigit(thatChunk[0]))
            {
                // Digit runs compare by length without leading zeros, then digit by digit.
                string thisDigits = thisChunk.ToString().TrimStart('0');
                string thatDigits = thatChunk.ToString().TrimStart('0');
                result = thisDigits.Length != thatDigits.Length
                    ? thisDigits.Length.CompareTo(thatDigits.Length)
                    : Math.Sign(string.CompareOrdinal(thisDigits, thatDigits));
            }
            else
            {
                // String.CompareTo compares by the current culture.
                result = thisChunk.ToString().CompareTo(thatChunk.ToString());
            }

            if (result != 0)
            {
                return result;
            }
        }

        // When all shared runs are equal, the string with fewer runs sorts first, so "COM" sorts
        // before "COM1".
        if(thisMarker >= s1.Length)
        {
            return thatMarker >= s2.Length ? 0 : -1;
        }
        if(thatMarker >= s2.Length)
        {
            return 1;
        }
        return 0;

        


    }

    

    #endregion

    /// <summary>
    /// Test the sorter.
    /// </summary>
    public static void test()
    {
        NaturalOrder test = new NaturalOrder();
        string[] strArray = { "COM1", "COM3", "COM2", "COM5", "COM10", "COM6", "COM4" };
        Array.Sort(strArray, test);
    }


    /// <summary>
    /// Sort the items in the combobox cbo.
    /// </summary>
    public static void SortComboBox(System.Windows.Forms.ListBox cbo)
    {
        // Loop trough the comboBox fill an array list then 
        // call sort on the lis.  Finally write out the items.
        System.Collections.ArrayList al = new System.Collections.ArrayList();
        foreach (Object o in cbo.Items)
        {
            al.Add(o.ToString());
        }
        al.Sort(new NaturalOrder());
        cbo.Items.Clear();

        foreach (string strPortName in al)
        {
            cbo.Items.Add(strPortName);
        }
    }

    #endregion
}
