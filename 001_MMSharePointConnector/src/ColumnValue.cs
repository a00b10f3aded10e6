/*
 * Holds one column, the value for it and the topic field it belongs to; all three are set together
 * by the constructor and read internally.
 */
using Elnerex;
using Newtonsoft.Json;
using O365Comm.Columns;
using Elnerex.RemoteData;

namespace MMSharePointConnector
{
    class ColumnValue
    {
        internal BaseColumn Column { get; set; }
        internal object Value { get; set; }
        internal TopicField TopicField { get; set; }
        internal ColumnValue(BaseColumn column, object value, TopicField topicField)
        {
            this.Column = column;
            this.Value = value;
            this.TopicField = topicField;
        }
    }
}
