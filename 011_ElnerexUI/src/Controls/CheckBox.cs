/*
 * A Windows Forms check box that can grow taller instead of wider. With AutoSize on and
 * AutoSizeMode set to WrapText, GetPreferredSize word-wraps the text into the width the layout
 * offers. Text and font changes re-measure the text on one line and clear a cache of wrapped
 * sizes. GetPreferredSize subtracts that measurement from the base size to find the part that is
 * not text, then measures and caches the wrapped text for each available size.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Elnerex.UI.Controls
{
    public class CheckBox : System.Windows.Forms.CheckBox
    {
        #region Enumerations

        /// <summary>
        /// Standard keeps the base sizing; WrapText turns on the wrapping branch in
        /// GetPreferredSize.
        /// </summary>
        [Browsable(true)]
        public enum ButtonAutoSizeMode
        {
            Standard,
            WrapText
        }

        #endregion //Enumerations

        #region Variables

        /// <summary>
        /// Text measured with unlimited width and height, so it breaks only at explicit line
        /// breaks; Size.Empty when the text is empty.
        /// </summary>
        private Size                m_cachedSizeOfSingleLineText = Size.Empty;
        /// <summary>
        /// Wrapped preferred sizes keyed by the available text area; emptied whenever the text or
        /// font changes, since every entry depends on both.
        /// </summary>
        private Dictionary<Size, Size>   m_preferredSizesCache = new Dictionary<Size, Size>(3);
                
        #endregion //Variables

        #region Constructors

        public CheckBox()
        {
            // On by default so the wrapping branch of GetPreferredSize can apply without further
            // setup.
            this.AutoSize = true;
        }

        #endregion //Constructors

        #region Properties

        [Browsable(true)]
        [DefaultValue(ButtonAutoSizeMode.Standard)]
        public ButtonAutoSizeMode AutoSizeMode { get; set; }

        #endregion //Properties

        #region Event Handling

        protected override void OnTextChanged(EventArgs e)
        {
	        base.OnTextChanged(e);
	        CalculateCachedTextSize();
        }

        protected override void OnFontChanged(EventArgs e)
        {
            base.OnFontChanged(e);
            CalculateCachedTextSize();
        }

        #endregion //Event Handling

        #region Public Functions

        public override Size GetPreferredSize(Size proposedSize)
        {
	        Size size = proposedSize;

            if(this.AutoSize 
				&& this.AutoSizeMode == ButtonAutoSizeMode.WrapText 
				&& !string.IsNullOrEmpty(this.Text) 
				&& proposedSize.Width > 1 
				&& proposedSize.Width != int.MaxValue)
	        {
		        // Calculate the size of the check box without text
		        Size checkBoxSize = base.GetPreferredSize(Size.Empty);
		        // Base size minus text size leaves the room taken by the check glyph and padding;
		        // e.g. a base size of 120x17 with text of 100x13 gives 20x4.
		        Size textPadding = checkBoxSize - m_cachedSizeOfSingleLineText;
		        
		        if (checkBoxSize.Width > proposedSize.Width)
		        {
			        // Not enough room to show even a single word on its own line,
			        // return a calculated size based on single line text wrapped with available space
			        Size availableSize = new Size(proposedSize.Width - textPadding.Width, int.MaxValue);
			        
			        if(!m_preferredSizesCache.ContainsKey(availableSize))
			        {
				        using(Graphics graphics = this.CreateGraphics())
				        {
					        // Continuing the example with a proposed width of 80, the available
					        // area is 60 wide; if measuring returns 55x26, the result is 20+55 by
					        // 4+26+4, i.e. 75x34, the final 4 adding height beyond the measured
					        // text.
					        size = textPadding + TextRenderer.MeasureText(graphics, this.Text, this.Font, availableSize, TextFormatFlags.WordBreak) + new Size(0, 4);
					        m_preferredSizesCache[availableSize] = size;
				        }
			        }
			        else
			        {
				        size = m_preferredSizesCache[availableSize];
			        }
		        }
		        else
		        {
			        // Sufficient room to display at least a single word alongside check box,
			        // defer to base size calculation
			        size = base.GetPreferredSize(proposedSize);
		        }	
	        }
	        else
	        {
		        // Not wrapping text, defer to base size calculation
		        size = base.GetPreferredSize(proposedSize);
	        }

	        return size;
        }

        #endregion //Public Functions

        #region Private Functions

        private void CalculateCachedTextSize()
        {
            m_preferredSizesCache.Clear();

            // Measuring runs only while AutoSize is on; otherwise the previous single-line size is
            // kept, though the cache is still emptied.
            if (AutoSize)
            {
                if (string.IsNullOrEmpty(Text))
                {
                    m_cachedSizeOfSingleLineText = Size.Empty;
                }
                else
                {
                    using (Graphics graphics = CreateGraphics())
                    {
                        m_cachedSizeOfSingleLineText = TextRenderer.MeasureText(graphics, Text, Font, new Size(int.MaxValue, int.MaxValue), TextFormatFlags.WordBreak);
                    }
                }
            }
        }

        #endregion //Private Functions
    }
}
