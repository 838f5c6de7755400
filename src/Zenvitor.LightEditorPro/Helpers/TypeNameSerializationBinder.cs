/*
 * Writes and resolves serialized types by their full assembly and type names.
 */
using System;
using System.Runtime.Serialization;

namespace Zenvitor.LightEditorPro.Helpers
{
    public class TypeNameSerializationBinder : SerializationBinder
    {
        public string TypeFormat { get; }

        public TypeNameSerializationBinder(string typeFormat = "")
        {
            TypeFormat = typeFormat;
        }

        public override void BindToName(Type serializedType, out string assemblyName, out string typeName)
        {
            assemblyName = serializedType.Assembly.FullName;
            typeName = serializedType.FullName;
        }

        public override Type BindToType(string assemblyName, string typeName)
        {
            // Joins the names into an assembly-qualified name; throwOnError true makes an unknown
            // type throw instead of returning null.
            return Type.GetType(typeName + "," + assemblyName, true);
        }
    }
}
