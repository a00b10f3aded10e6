/*
 * Accumulates HTML definition-list markup for a summary, and ToString returns everything appended
 * so far. A top-level line is opened as a <dt> term unless it already contains "<d", in which case
 * it is appended as is. An indented line is wrapped in <dd>...</dd>.
 */
using System;
using System.Linq;
using System.Text;

namespace MMSharePointConnector
{
    #region Comments
    #endregion
    public class SummaryTextBuilder
    {
        StringBuilder summaryBuilder = new StringBuilder();
  
        public SummaryTextBuilder()
        {
        }

        public override string ToString()
        {
            return summaryBuilder.ToString();
        }

        #region Add Text Methods
        public void addTextLine(string text, int newLineCount)
        {
            addTextLine(text, newLineCount, 0);
        }

        public void addTextLine(string text, int newLineCount, int indentCount)
        {
            // Empty text appends nothing. Any indent of 1 or more gives the same <dd> output; for
            // example, ("Size", 1, 0) appends <dt>Size.
            if (text.Length > 0)
            {
                if (indentCount < 1)
                {
                    if (text.Contains("<d")) //hack - that empty line gets done in 2 parts
                    {
                        summaryBuilder.Append(text);
                    }
                    else
                    {
                        string format = "";
                        format = format + "<dt>" + text;
                        summaryBuilder.Append(format);
                    }
                }
                else
                {
                    summaryBuilder.Append("<dd>" + text + "</dd>");
                }
            }
        }
        #endregion

        #region Prepend String



        #endregion



  
     
    }
}
