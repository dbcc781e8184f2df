/*
 * Holds one filter condition: a field name, its CLR type, an operator, a value and a logic string.
 * Reset, which the constructor calls, sets empty strings, type string, a null value and Logic AND.
 */
using System;
using System.Data.SQLite;
using static ValvoVex.Model.Globals;

namespace ValvoVex.Model
{
    public class QueryCondition
    {
        public string Field { get; set; }
        public Type Type { get; set; }
        public string Operator { get; set; }
        public object Value { get; set; }
        public string Logic { get; set; }
        public QueryCondition()
        {
            this.Reset();
        }

        public void Reset()
        {
            this.Field = string.Empty;
            this.Type = typeof(string);
            this.Operator = string.Empty;
            this.Value = null;
            this.Logic = QUERYCONDITION_LOGIC_AND;
        }

        /// <summary>
        /// Shallow copy: the copy's Value refers to the same object.
        /// </summary>
        public QueryCondition Copy()
        {
            QueryCondition qc = new QueryCondition()
            {
                Field = this.Field,
                Type = this.Type,
                Operator = this.Operator,
                Value = this.Value,
                Logic = this.Logic
            };
            return qc;
        }

        /// <summary>
        /// Values are compared by their Convert.ToString text, so an int 5 equals the string "5",
        /// and a null Value equals an empty string.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }
            QueryCondition qc = obj as QueryCondition;
            if (qc == null)
            {
                return false;
            }
            return (this.Field == qc.Field && this.Type == qc.Type && this.Operator == qc.Operator && Convert.ToString(this.Value) == Convert.ToString(qc.Value) && this.Logic == qc.Logic);
        }

        public override int GetHashCode()
        {
            // XORs the hashes of the members, with a null Value contributing 0.
            return Field.GetHashCode() ^ Type.GetHashCode() ^ Operator.GetHashCode() ^ (Value == null ? 0 : Value.GetHashCode()) ^ Logic.GetHashCode();
        }
    }
}
