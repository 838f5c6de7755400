/*
 * Declares a repeatable assembly-level attribute that keeps the single string passed to its
 * constructor as BuildInfo.
 */
using System;

namespace Zenvitor.LightEditorPro.Extensions
{
    [AttributeUsage(AttributeTargets.Assembly, AllowMultiple = true)]
    public sealed class AssemblyBuildInfoAttribute:Attribute
    {
        public string BuildInfo { get; }
        public AssemblyBuildInfoAttribute(string relativeContentFilePath)
        {
            BuildInfo = relativeContentFilePath;
        }
    }
}
