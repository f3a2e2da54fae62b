// Stand-in for YodaDocExpression of the Yoda.Documentation library, which is not available here.
// It keeps the tooltip text as it is: one Run per line, with LineBreaks between the lines.
using System;
using System.Xml.Linq;

namespace Yoda.Documentation
{
    /// <summary>
    /// A documentation text that evaluates to TextBlock inline content (elements without a namespace).
    /// </summary>
    public class YodaDocExpression
    {
        private readonly string _text;

        public YodaDocExpression(string text)
        {
            _text = text ?? string.Empty;
        }

        /// <summary>
        /// Returns a Span element holding the text.
        /// </summary>
        public object Evaluate()
        {
            XElement span = new XElement("Span");
            string[] lines = _text.Trim().Split('\n');
            for (int i = 0; i < lines.Length; i++)
            {
                if (i > 0)
                    span.Add(new XElement("LineBreak"));
                span.Add(new XElement("Run", lines[i].Trim()));
            }
            return span;
        }
    }
}
