using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;

namespace Program.Tests.TrueBOE
{
    /// <summary>
    /// A test's TruePlanning 16.2 object: any interop interface, each member answered by the
    /// handler of its name (a property by "get_Name" or "set_Name").
    /// </summary>
    internal sealed class FakeTruePlanning : RealProxy, IRemotingTypeInfo
    {
        private readonly Dictionary<string, Func<object[], object>> _members;

        private FakeTruePlanning(Type type, Dictionary<string, Func<object[], object>> members) : base(type)
        {
            _members = members;
        }

        public string TypeName { get; set; }

        public bool CanCastTo(Type fromType, object o)
        {
            return true;
        }

        public static T Make<T>(Dictionary<string, Func<object[], object>> members)
        {
            return (T)new FakeTruePlanning(typeof(T), members).GetTransparentProxy();
        }

        public override IMessage Invoke(IMessage msg)
        {
            var call = (IMethodCallMessage)msg;
            if (!_members.TryGetValue(call.MethodName, out Func<object[], object> member))
            {
                return new ReturnMessage(new NotImplementedException(call.MethodName), call);
            }
            object result = member(call.Args);
            return new ReturnMessage(((MethodInfo)call.MethodBase).ReturnType == typeof(void) ? null : result, null, 0, call.LogicalCallContext, call);
        }
    }
}
