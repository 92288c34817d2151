/*
 * Redirects and restricts type lookup while options files are deserialised. BindToType first
 * matches the last segment of the serialised type name against public types of this assembly, then
 * of EcrExplorer's assembly. After that it falls back to the base binder and Type.GetType. A type
 * found by a fallback is accepted only if IsKnownType allows it; otherwise a
 * SerializationException stops the load.
 */
using System;
using Lanvarel.alpha400Net;
using System.Reflection;
using System.Runtime.Serialization;

namespace alpha400NetSO
{
    public class GenericOptionsBinder : OptionsBinder
    {
        private Type BindFromAssembly(Assembly assembly, String className)
        {
            foreach (Type typ in assembly.GetExportedTypes())
            {
                // The first exported type with this simple name wins; namespaces are ignored.
                if (typ.Name == className) 
                    return typ;
            }
            return null;
        }

        private static bool IsKnownType(Type type)
        {
            // Unwraps arrays, pointers and by-ref types, so USER[] is checked as USER.
            while (type.HasElementType)
                type = type.GetElementType();

            return type.Assembly == Assembly.GetExecutingAssembly()
                || type.Assembly == Assembly.GetAssembly(typeof(EcrExplorer))
                || type.IsPrimitive
                || type == typeof(string)
                || type == typeof(decimal)
                || type == typeof(DateTime);
        }

        public override Type BindToType(string assemblyName, string typeName)
        {
            // Splitting on '.' and '+' drops the namespace and the outer class, so
            // alpha400NetSO.alpha400Net_1_0_42+OptionsStorage_1_0_42 gives OptionsStorage_1_0_42.
            String[] splits = typeName.Split(".+".ToCharArray());
            String className = splits[splits.Length - 1];

            Type result = BindFromAssembly(Assembly.GetExecutingAssembly(), className);
            if (result != null) return result;

            result = BindFromAssembly(Assembly.GetAssembly(typeof(EcrExplorer)), className);
            if (result != null) return result;

            result = base.BindToType(assemblyName, typeName);
            if (result == null)
                result = Type.GetType(String.Format("{0}, {1}", typeName, assemblyName), false);

            if (result == null || !IsKnownType(result))
                throw new SerializationException(String.Format("Type '{0}' is not supported in options files.", typeName));

            return result;
        }
    }
}
