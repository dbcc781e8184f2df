// Stand-in for the TruePlanning application's COM objects: hands out the interop interfaces of
// part 025 (TruePlanningApi_14_2, _16_0, _16_1, _16_2) over the stand-in's own objects.
using System;
using System.Collections;
using System.Linq;
using System.Reflection;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;

namespace TruePlanningStandIn
{
    /// <summary>
    /// Makes one stand-in object look like any interop interface: each call goes to the member of
    /// the same name on the object, and what comes back is handed on as the interface the caller
    /// declared (objects), the enum it declared, or the plain value. Every version's interfaces
    /// are served by the same objects this way.
    /// </summary>
    public class StandInProxy : RealProxy, IRemotingTypeInfo
    {
        private readonly object target;
        private readonly Type type;

        private StandInProxy(Type type, object target) : base(type)
        {
            this.target = target;
            this.type = type;
        }

        public string TypeName { get; set; }

        /// <summary>
        /// Returns value as the interface type, or value itself when it is no stand-in object.
        /// </summary>
        public static object Wrap(object value, Type type)
        {
            if (value == null || type == null)
            {
                return value;
            }
            if (IsInterop(type) && type.IsInterface)
            {
                if (RemotingServices.IsTransparentProxy(value))
                {
                    return value;
                }
                return new StandInProxy(type, value).GetTransparentProxy();
            }
            return Convert(value, type);
        }

        public static T Wrap<T>(object value)
        {
            return (T)Wrap(value, typeof(T));
        }

        /// <summary>
        /// The stand-in object behind an interop interface handed out here.
        /// </summary>
        public static object Unwrap(object value)
        {
            if (value != null && RemotingServices.IsTransparentProxy(value))
            {
                StandInProxy proxy = RemotingServices.GetRealProxy(value) as StandInProxy;
                if (proxy != null)
                {
                    return proxy.target;
                }
            }
            if (value is IStandInApplication)
            {
                return ((IStandInApplication)value).Inner;
            }
            return value;
        }

        private static bool IsInterop(Type type)
        {
            return type.Namespace != null && type.Namespace.StartsWith("TruePlanningApi_");
        }

        public bool CanCastTo(Type fromType, object o)
        {
            return IsInterop(fromType) || fromType.IsInstanceOfType(target);
        }

        public override IMessage Invoke(IMessage msg)
        {
            IMethodCallMessage call = (IMethodCallMessage)msg;
            MethodInfo method = (MethodInfo)call.MethodBase;
            try
            {
                object[] args = call.Args.Select(Unwrap).ToArray();
                object result = Call(target, call.MethodName, args, method.DeclaringType);
                if (method.ReturnType == typeof(IEnumerator))
                {
                    result = WrapItems((IEnumerator)result, ItemType(method.DeclaringType == typeof(IEnumerable) ? type : method.DeclaringType));
                }
                else
                {
                    result = Wrap(result, method.ReturnType);
                }
                return new ReturnMessage(result, null, 0, call.LogicalCallContext, call);
            }
            catch (TargetInvocationException e)
            {
                return new ReturnMessage(e.InnerException, call);
            }
            catch (Exception e)
            {
                return new ReturnMessage(e, call);
            }
        }

        /// <summary>
        /// Calls the member of that name: get_X and set_X reach property X, get_Item reaches the
        /// method Item, anything else the method of that name taking that many arguments (missing
        /// optional arguments are passed as Type.Missing, extra ones dropped).
        /// </summary>
        public static object Call(object target, string name, object[] args, Type asked)
        {
            Type type = target.GetType();
            if (name == "GetType") return asked;
            if ((name.StartsWith("get_") || name.StartsWith("set_")) && name != "get_Item" && name != "set_Item")
            {
                PropertyInfo property = type.GetProperty(name.Substring(4));
                if (property != null && args.Length == (name[0] == 'g' ? 0 : 1))
                {
                    if (name[0] == 'g')
                    {
                        return property.GetValue(target, null);
                    }
                    property.SetValue(target, Convert(args[0], property.PropertyType), null);
                    return null;
                }
            }
            if (name == "get_Item" || (name.StartsWith("get_") && args.Length > 0)) name = name.Substring(4);
            MethodInfo[] candidates = type.GetMethods().Where(m => m.Name == name).OrderByDescending(m => m.GetParameters().Length == args.Length).ToArray();
            if (candidates.Length == 0)
            {
                throw new NotImplementedException(string.Format("The TruePlanning stand-in has no {0}.{1}", asked.Name, name));
            }
            MethodInfo chosen = candidates[0];
            ParameterInfo[] parameters = chosen.GetParameters();
            object[] passed = new object[parameters.Length];
            for (int i = 0; i < parameters.Length; i++)
            {
                passed[i] = i < args.Length ? Convert(args[i], parameters[i].ParameterType) : Type.Missing;
            }
            return chosen.Invoke(target, passed);
        }

        private static object Convert(object value, Type type)
        {
            if (value == null || value == Type.Missing || type == typeof(object) || type.IsInstanceOfType(value))
            {
                return value;
            }
            if (type.IsEnum)
            {
                return Enum.ToObject(type, System.Convert.ToInt32(value));
            }
            if (value is IConvertible && typeof(IConvertible).IsAssignableFrom(type))
            {
                return System.Convert.ChangeType(value, type);
            }
            return value;
        }

        /// <summary>
        /// The interface of a collection's items: what its indexer or ItemByName hands out, or
        /// failing those the collection's name less its plural ending.
        /// </summary>
        private static Type ItemType(Type collection)
        {
            MethodInfo item = collection.GetMethods().FirstOrDefault(m => m.Name == "get_Item" || m.Name.StartsWith("ItemBy"));
            if (item != null)
            {
                return item.ReturnType;
            }
            string name = collection.FullName;
            Type type = collection.Assembly.GetType(name.EndsWith("ies") ? name.Substring(0, name.Length - 3) + "y" : name.TrimEnd('s'), false, true);
            return type ?? typeof(object);
        }

        private static IEnumerator WrapItems(IEnumerator items, Type type)
        {
            while (items.MoveNext())
            {
                yield return Wrap(items.Current, type);
            }
        }
    }

    /// <summary>
    /// The application classes (one per version) hand their calls to one StandInApplication.
    /// </summary>
    public interface IStandInApplication
    {
        StandInApplication Inner { get; }
    }
}
