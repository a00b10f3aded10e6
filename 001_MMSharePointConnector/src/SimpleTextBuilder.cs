/*
 * Builds plain text line by line. Each call writes an indent of spaces, the text, then a chosen
 * number of newline strings, using Environment.NewLine unless the constructor supplies another.
 */
using System;
using System.Text;

namespace MMSharePointConnector
{
    public class SimpleTextBuilder
    {
        
        public SimpleTextBuilder()
        {
        }

        public SimpleTextBuilder(string newlineString)
        {
            _newlineString = newlineString;
        }

        public override string ToString()
        {
            return summaryBuilder.ToString();
        }

        public void addTextLine(string text, int newLineCount)
        {
            addTextLine(text, newLineCount, 0);
        }

        public void addTextLine(string text, int newLineCount, int indentCount)
        {
            char[] chars = " ".ToCharArray();

            // For example, addTextLine("Item", 2, 4) yields four spaces, "Item" and two newlines.
            // A negative indent throws, while a negative newline count adds none.
            summaryBuilder.Append(chars[0], indentCount);
            summaryBuilder.Append(text);

            for(int nlCount = 0; nlCount < newLineCount; nlCount++)
            {
                summaryBuilder.Append(_newlineString);
            }
        }

        StringBuilder summaryBuilder = new StringBuilder();
        string _newlineString = System.Environment.NewLine.ToString();
    }
}
