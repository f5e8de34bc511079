using System;
using System.Drawing;
using System.ComponentModel;
using NLog;
using NLog.Layouts;
using NLog.Conditions;
using NLog.Config;

namespace MelbeLia{
    /// <summary>
    /// A row-coloring rule for use with <see cref="DataGridViewTarget"/>.
    /// </summary>
    /// <remarks>
    /// Font and background colors may be specified either by name (e.g. <c>"White"</c> or <c>"Black"</c>)
    /// or in HTML style (e.g. <c>"#FFFFFF"</c> or <c>"#000000"</c>). A missing color indicates that
    /// its value should not be changed. For example you may specify only the <see cref="FontColor"/> and leave <see cref="BackgroundColor"/> missing
    /// if you don't want to change the background color.
    /// </remarks>
    public class DataGridViewRowColoringRule
    {
        /// <summary>
        /// Default rule.
        /// </summary>
        /// <remarks>
        /// Doesn't change foreground or background color for any row.
        /// </remarks>
        public static readonly DataGridViewRowColoringRule Default = new DataGridViewRowColoringRule(null, "Empty", "Empty");

        /// <summary>
        /// A null condition matches every event. Default relies on this to color any row that no
        /// other rule matched.
        /// </summary>
        private ConditionExpression _condition = null;
        /// <summary>
        /// "Empty" means keep the grid's current color. GetColorFromString passes the default
        /// through when it sees it.
        /// </summary>
        private string _fontColor = "Empty";
        private string _backColor = "Empty";
        private FontStyle _style;
        
        /// <summary>
        /// Initializes a new instance of the <see cref="DataGridViewRowColoringRule"/> class.
        /// </summary>
        public DataGridViewRowColoringRule(){
        }
        
        /// <summary>
        /// Initializes a new instance of the <see cref="DataGridViewRowColoringRule"/> class.
        /// </summary>
        /// <param name="condition">The condition under which to apply the rule.</param>
        /// <param name="fontColor">Font color.</param>
        /// <param name="backColor">Background color.</param>
        /// <param name="fontStyle">The font style.</param>
        public DataGridViewRowColoringRule(string condition, string fontColor, string backColor, FontStyle fontStyle){
            Condition = condition;
            FontColor = fontColor;
            BackgroundColor = backColor;
            Style = fontStyle;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="DataGridViewRowColoringRule"/> class.
        /// </summary>
        /// <param name="condition">The condition under which to apply the rule.</param>
        /// <param name="fontColor">Font color.</param>
        /// <param name="backColor">Background color.</param>
        public DataGridViewRowColoringRule(string condition, string fontColor, string backColor){
            Condition = condition;
            FontColor = fontColor;
            BackgroundColor = backColor;
            // The three-argument form always uses a regular font style.
            Style = FontStyle.Regular;
        }

        /// <summary>
        /// Gets or sets the condition that must be met in order to set the specified foreground and background color.
        /// </summary>
        /// <docgen category='Rule Matching Options' order='10.1' />
        [RequiredParameter]
        public string Condition{
            // This returns the text of the parsed expression, so it may be formatted differently
            // from the string that was assigned.
            get { return (_condition != null) ? _condition.ToString() : null; }
            // The expression is parsed on assignment. A malformed condition therefore throws here,
            // in the constructor or when the configuration loads, not while logging.
            set { _condition = (value != null) ? ConditionParser.ParseExpression(value) : null; }
        }
        
        /// <summary>
        /// Gets or sets the font color.
        /// </summary>
        /// <docgen category='Formatting Options' order='10' />
        [DefaultValue("Empty")]
        public string FontColor{
            get { return _fontColor; }
            set { _fontColor = value; }
        }
        
        /// <summary>
        /// Gets or sets the background color.
        /// </summary>
        /// <docgen category='Formatting Options' order='10' />
        [DefaultValue("Empty")]
        public string BackgroundColor{
            get { return _backColor; }
            set { _backColor = value; }
        }
        
        /// <summary>
        /// Gets or sets the font style.
        /// </summary>
        /// <docgen category='Formatting Options' order='10' />
        public FontStyle Style{
            get { return _style; }
            set { _style = value; }
        }

        public bool CheckCondition(LogEventInfo logEvent){
            if (_condition == null) {
                return true;
            }
            
            // Evaluate returns object. Comparing with true.Equals treats false, null or any
            // non-boolean result as no match, with no cast that could throw.
            return true.Equals(_condition.Evaluate(logEvent));
        }
    }
}
