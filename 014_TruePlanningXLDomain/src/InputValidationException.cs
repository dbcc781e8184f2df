/*
 * Serializable exception for rejected input. The protected constructor restores it during
 * deserialization, and GetObjectData only forwards to the base class, so the exception stores
 * nothing beyond the base Exception state.
 */
using System;
using System.Runtime.Serialization;
using System.Security.Permissions;

namespace TruePlanningXLDomain{
    [Serializable()]
    public class InputValidationException: Exception
    {

        public InputValidationException(string message) : base(message){
        }
     
        public InputValidationException(string msg, Exception innerE) : base(msg, innerE){
        }

        protected InputValidationException(SerializationInfo info,StreamingContext context): base(info, context){
        }

        public override void GetObjectData(SerializationInfo info, StreamingContext context){
            base.GetObjectData(info, context);
        }
    }
}
