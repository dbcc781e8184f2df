/*
 * Defines a serializable exception carrying only a message and an optional inner exception; the
 * SerializationInfo constructor and the GetObjectData override defer to Exception, so
 * serialization keeps just what the base class stores.
 */
using System;
using System.Runtime.Serialization;

namespace TruePlanningXLDomain
{
    /// <summary>
    /// A general class that holds error messages from the .Net assembly.
    /// </summary>
    [Serializable]
    public class TPXLException : Exception
    {
        public TPXLException(string message) : base(message)
        {
        }

        public TPXLException(string message, Exception innerE) : base(message, innerE)
        {
        }

        public TPXLException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }

        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);

        }


    }
}
